/*
 * Lets the user assign position numbers to selected Revit elements, either automatically from a
 * start number and increment or by hand one element at a time, inside a WPF control hosted by
 * PosNumberSetForm. Each action builds an ExchangeRequest with a RequestId, string fields
 * (DnValue, EnValue, FnValue) and an optional Refresh callback. MakeRequest hands the request to
 * the window's RequestHandler and raises its ExternalEvent, so the model change runs later in
 * Revit's API context rather than in the click handler. Before a number is set, the entered text
 * is normalized and looked up in ManagePosNumbers.PosNumbersDict under the plant and abbreviation
 * chosen in the parent PosNumbers form. A number already in use is passed on only in the cases the
 * overwrite checkboxes allow.
 */
using Autodesk.Revit.DB;
using VelvaTro_Utils;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace AlroZa
{
  /// <summary>
  /// Interaction logic for PosNumberSet.xaml
  /// </summary>
  public partial class PosNumberSet : System.Windows.Controls.UserControl
  {
    private static readonly log4net.ILog
 log = log4net.LogManager.GetLogger(typeof(PosNumberSet));
    /// <summary>
    /// Static, so it is shared by every instance; the constructor resets it to 0, and only the
    /// MouseButtonEventArgs overload of button_nextElement_MouseDown changes it.
    /// </summary>
    private static int SelectedPosElementsIdx { get; set; } = 0;

    public PosNumberSetForm FormsWindow { get; set; }
    /// <summary>
    /// Snapshot of App.SelectedPosElements taken at construction; the manual checks test conflicts
    /// against this copy, while the automatic tab tests the live App.SelectedPosElements list.
    /// </summary>
    private List<App.SelectedElement> selectedPosElements = new List<App.SelectedElement>();
    public PosNumberSet( PosNumberSetForm form)
    {
      // Culture von Info abholen und setzen
      System.Threading.Thread.CurrentThread.CurrentUICulture = Data.Language;
      
      InitializeComponent();

      // sprachabhängige Texte dem Template zuweisen
      Localize();

      FormsWindow = form;

      SelectedPosElementsIdx = 0;
      // Copies the entries into a new list, so later adds, removes or the in-place sort in
      // setItemsSource do not change this snapshot.
      foreach (App.SelectedElement element in App.SelectedPosElements)
      {
        selectedPosElements.Add(element);
      }
    }

    /// <summary>
    /// Passed as the Refresh callback of manual-set requests: it clears the manual entry box and
    /// asks for the next element to be highlighted with the relative step "INC".
    /// </summary>
    public void incrementSelectionIndex()
    {
      this.TextBox_posNumber.Text = string.Empty;

      ExchangeRequest extRequest = new ExchangeRequest();
      extRequest.ReqId = RequestId.HighlightIndexedPosNrElement;
      extRequest.DnValue = "INC";
      MakeRequest(extRequest);
    }

    public void setItemsSource()
    {
      // Sorts the shared list in place by Name and clears the start number box.
      App.SelectedPosElements.Sort((x, y) => x.Name.CompareTo(y.Name));
      this.TextBox_startNummer.Text = string.Empty;
    }

    /// <summary>
    /// Passed as Refresh with AutoSetPosNumber so the parent form can reload its position number
    /// grid.
    /// </summary>
    public void updatePosNumbersDataGrid()
    {
      FormsWindow.PosNumbersForm.updatePosNumbersDataGridData();
    }

    /// <summary>
    /// Passed as Refresh with SelectStartElement so the auto-set button is enabled once that
    /// request is handed over.
    /// </summary>
    public void enableStartbutton()
    {
      this.Button_autoSetPosNumber.IsEnabled = true;
    }

    private void button_SelectStart_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        ExchangeRequest extRequest = new ExchangeRequest();
        extRequest.ReqId = RequestId.SelectStartElement;
        extRequest.DnValue = this.TextBox_startNummer.Text;
        extRequest.EnValue = this.TextBox_increment.Text;
        // Casting IsChecked to bool throws if it is null; any exception here is caught and logged
        // below.
        extRequest.FnValue = (bool)this.CheckBox_overwritePosNr.IsChecked ? "true" : "false";
        extRequest.Refresh = enableStartbutton;

        MakeRequest(extRequest);
      } // try
      catch (System.Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }

    private void button_AutoSetPosNumber_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        // Empty input does nothing. Otherwise ',' is replaced by '.', the text is parsed
        // invariantly and formatted with "00.###": "5,5" becomes 05.5, "3" becomes 03 and
        // "12.3456" becomes 12.346. Unparsable text throws and is logged.
        if (this.TextBox_startNummer.Text != String.Empty)
        {
          //for some reason the start number from startbutton has format: "xx,xxx" instead of: "xx.xxx"
          string formattedStartNumber = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:00.###}", double.Parse(this.TextBox_startNummer.Text.Replace(',', '.'), System.Globalization.CultureInfo.InvariantCulture));
          string kennzeichen = FormsWindow.PosNumbersForm.ComboBox_selectPlant.SelectedItem.ToString();
          string abbkz = FormsWindow.PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem.ToString();
          // The formatted value is the key looked up in the number dictionary for the plant and
          // abbreviation currently selected in the parent form; a missing plant or abbreviation
          // key throws and is logged.
          if (!ManagePosNumbers.PosNumbersDict[kennzeichen][abbkz].ContainsKey(formattedStartNumber))
          {
            ExchangeRequest extRequest = new ExchangeRequest();
            extRequest.ReqId = RequestId.AutoSetPosNumber;
            // Unlike the manual path, the raw text from the box is sent, not the formatted key.
            extRequest.DnValue = this.TextBox_startNummer.Text;
            extRequest.EnValue = this.TextBox_increment.Text;
            extRequest.FnValue = (bool)this.CheckBox_overwritePosNr.IsChecked ? "true" : "false";
            extRequest.Refresh = updatePosNumbersDataGrid;

            MakeRequest(extRequest);

            // Runs right after Raise, before the queued request is processed, so the window closes
            // regardless of how the numbering turns out.
            FormsWindow.PosNumbersForm.restoreFormControls();
            FormsWindow.Close();
          } // if
          else // Startnummer bereits vorhanden
          {            
            // The number is taken: when no element in the current selection has this ActPos, it
            // belongs to an element outside the selection; when one does and overwriting is off,
            // the user is told too. Either message announces that the next free number is used.
            if(
              !App.SelectedPosElements.
                Where(x => x.ActPos.Equals(formattedStartNumber)).
                ToList().
                Any()
              ) // wenn Element nicht in der Liste der markierten Elemente ist
            {
              Util.InfoMsg("StartNummer ist bereits vergeben", "Die StartNummer existiert bereits in der Anlage, jedoch nicht in der Auswahl.\nDie nächste freie Positionsnummer wird als Startnummer gesetzt.");
            }
            else
            {
              if (!(bool)CheckBox_overwritePosNr.IsChecked)
              {
                Util.InfoMsg("StartNummer ist bereits vergeben", "Die StartNummer existiert bereits in der Auswahl, darf aber nicht überschrieben werden.\nDie nächste freie Positionsnummer wird als Startnummer gesetzt.");
              }
            } // else
            
            // Sent in every taken-number case, with the same fields as the free-number branch;
            // this method itself does not pick the next free number.
            ExchangeRequest extRequest = new ExchangeRequest();
            extRequest.ReqId = RequestId.AutoSetPosNumber;
            extRequest.DnValue = this.TextBox_startNummer.Text;
            extRequest.EnValue = this.TextBox_increment.Text;
            extRequest.FnValue = (bool)this.CheckBox_overwritePosNr.IsChecked ? "true" : "false";
            extRequest.Refresh = updatePosNumbersDataGrid;

            MakeRequest(extRequest);

            FormsWindow.PosNumbersForm.restoreFormControls();
            FormsWindow.Close();
          } // else
        } // if
      } // try
      catch (System.Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }

    /// <summary>
    /// Manual entry: a free number is sent as the formatted key; a taken number is sent only when
    /// an element in the snapshot already carries it and the manual overwrite box is ticked,
    /// otherwise only a message is shown.
    /// </summary>
    private void Button_setPosNumber_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        if (this.TextBox_posNumber.Text != String.Empty)
        {
          string formattedStartNumber = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:00.###}", double.Parse(this.TextBox_posNumber.Text.Replace(',', '.'), System.Globalization.CultureInfo.InvariantCulture));
          string kennzeichen = FormsWindow.PosNumbersForm.ComboBox_selectPlant.SelectedItem.ToString();
          string abbkz = FormsWindow.PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem.ToString();
          if (!ManagePosNumbers.PosNumbersDict[kennzeichen][abbkz].ContainsKey(formattedStartNumber))
          {
            ExchangeRequest extRequest = new ExchangeRequest();
            extRequest.ReqId = RequestId.ManuSetPosNumber;
            extRequest.DnValue = formattedStartNumber;
            // This reads the manual tab's own checkbox.
            extRequest.FnValue = (bool)this.CheckBox_overwriteByhand.IsChecked ? "true" : "false";
            // After each manual assignment the highlight advances, so numbers can be typed element
            // after element.
            extRequest.Refresh = incrementSelectionIndex;

            MakeRequest(extRequest);
          } // if
          else // Startnummer bereits vorhanden
          {
            // Checks the constructor snapshot, not the live App.SelectedPosElements list used by
            // the automatic tab.
            if (
              !selectedPosElements.
                Where(x => x.ActPos.Equals(formattedStartNumber)).
                ToList().
                Any()
              ) // wenn Element nicht in der Liste der markierten Elemente ist
            {
              Util.InfoMsg("Fehleingabe", "Die StartNummer existiert bereits in der Anlage,\njedoch nicht in der Auswahl, und darf deshalb nicht überschrieben werden.");
            }
            else
            {
              if (!(bool)CheckBox_overwriteByhand.IsChecked)
              {
                Util.InfoMsg("Fehleingabe", "Die StartNummer existiert zwar auch in der Auswahl, darf aber nicht überschrieben werden.");
              }
              else
              {
                // Overwrite is allowed here, so FnValue is always "true" in this branch.
                ExchangeRequest extRequest = new ExchangeRequest();
                extRequest.ReqId = RequestId.ManuSetPosNumber;
                extRequest.DnValue = formattedStartNumber;
                extRequest.FnValue = (bool)this.CheckBox_overwriteByhand.IsChecked ? "true" : "false";
                extRequest.Refresh = incrementSelectionIndex;

                MakeRequest(extRequest);
              }
            }
          } // else
        } // if
      } // try
      catch (System.Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }

    private void button_Cancel_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        // The tooltip form is requested only when the parent's tooltip checkbox is explicitly
        // ticked; the finally block restores and closes the parent even if this throws.
        if (FormsWindow.PosNumbersForm.CheckBox_showTooltip.IsChecked == true)
        {
          ExchangeRequest extRequest = new ExchangeRequest();
          extRequest.ReqId = RequestId.CreateTooltipForm;

          MakeRequest(extRequest);
        }
      } // try
      catch (System.Exception ex)
      {
        log.Error("Error: ", ex);
      }
      finally
      {
        FormsWindow.PosNumbersForm.restoreFormControls();
        FormsWindow.Close();
      } // finally
    }

    public void MakeRequest(ExchangeRequest request)
    {
      // With no handler the request is dropped without notice.
      if (FormsWindow.Handler != null)
      {
        // The request is stored on the handler before Raise, so it is there when Revit later runs
        // the external event.
        FormsWindow.Handler.Request.MakeXRequest(request);
        FormsWindow.ExEvent.Raise();
      }
    }

    // Alle Texte der aktuell eingestellten Sprache aus dem entsprechenden ResXManager
    // auslesen und dem Template zuweisen
    internal void Localize()
    {
      try
      {
        // An exception on any assignment skips all later ones; the same overwritePosNr text is
        // used for both overwrite checkboxes.
        TabItem_automatic.Header = AlroZa.Resources.VelvaTro.automatic;
        TabItem_byHand.Header = AlroZa.Resources.VelvaTro.byHand;
        Button_cancel.Content = AlroZa.Resources.VelvaTro.buttonCancel;
        Label_startNumber.Content = AlroZa.Resources.VelvaTro.startNumber;
        Label_increment.Content = AlroZa.Resources.VelvaTro.increment;
        CheckBox_overwritePosNr.Content = AlroZa.Resources.VelvaTro.overwritePosNr;
        Button_selectStart.Content = AlroZa.Resources.VelvaTro.selectStart;
        Button_autoSetPosNumber.Content = AlroZa.Resources.VelvaTro.autoSetPosNumber;
        Button_close.Content = AlroZa.Resources.VelvaTro.close;
        Label_posNrManually.Content = AlroZa.Resources.VelvaTro.posNrManually;
        Button_selectStartElement.Content = AlroZa.Resources.VelvaTro.selectStartElementLsec;
        Button_setPosNumber.Content = AlroZa.Resources.VelvaTro.setPosNumber;
        Button_arbitrarySelection.Content = AlroZa.Resources.VelvaTro.arbitrarySelection;
        CheckBox_overwriteByhand.Content = AlroZa.Resources.VelvaTro.overwritePosNr;
      }
      catch (System.Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }

    /// <summary>
    /// Same steps as button_Cancel_Click: optional tooltip request, then the parent is always
    /// restored and this window closed.
    /// </summary>
    private void button_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        if (FormsWindow.PosNumbersForm.CheckBox_showTooltip.IsChecked == true)
        {
          ExchangeRequest extRequest = new ExchangeRequest();
          extRequest.ReqId = RequestId.CreateTooltipForm;

          MakeRequest(extRequest);
        }
      } // try
      catch (System.Exception ex)
      {
        log.Error("Error: ", ex);
      }
      finally
      {
        FormsWindow.PosNumbersForm.restoreFormControls();
        FormsWindow.Close();
      } // finally
    }
    #region Up/Down-Button-Methods
    /// <summary>
    /// Selektiert das nachfolgende Element
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void button_nextElement_MouseDown(object sender, MouseButtonEventArgs e)
    {
      ExchangeRequest extRequest = new ExchangeRequest();
      extRequest.ReqId = RequestId.HighlightIndexedPosNrElement;
      // Pre-increments the shared index and sends its absolute value instead of "INC": the first
      // press after construction sends "1", the next "2".
      extRequest.DnValue = string.Format("{0}", ++SelectedPosElementsIdx);

      MakeRequest(extRequest);
    }

    private void button_previousElement_MouseDown(object sender, MouseButtonEventArgs e)
    {
      
    }

    /// <summary>
    /// Springt zwischen den TabItems umher; löst aktionen aus, die im direkt Zusammenhang stehen
    /// mit den einzelnen Tabs.
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void TabControl_createPosNumbers_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {      
      // Dispatches on the x:Name of the selected tab, so these strings must match the names in the
      // XAML.
      switch ((((TabControl)sender).SelectedItem as TabItem).Name)
      {
        case "TabItem_automatic":
          {
            var request = new ExchangeRequest();
            request.ReqId = AlroZa.RequestId.InitializeSetAutomaticPosNr;
            break;
          }
        case "TabItem_byHand":
          {
            // wenn SelectedPlantElements mehr als ein Element hat
            if (App.SelectedPlantElements.Count > 1)
            {
              this.Button_selectStartElement.IsEnabled = true;
              this.Button_arbitrarySelection.IsEnabled = true;
              this.Button_previousElement.IsEnabled = true;
              this.Button_nextElement.IsEnabled = true;
            }
            else
            {
              this.Button_selectStartElement.IsEnabled = false;
              this.Button_arbitrarySelection.IsEnabled = false;
              this.Button_previousElement.IsEnabled = false;
              this.Button_nextElement.IsEnabled = false;

              ExchangeRequest extRequest = new ExchangeRequest();
              extRequest.ReqId = AlroZa.RequestId.InitializeSetManualPosNr;
              extRequest.DnValue = "loose";

              MakeRequest(extRequest);
            }
            break;
          }
      } // switch      
    }

    /// <summary>
    /// Erstellt und initialisiert die ElementIDList; Diese Methode wird aufgerufen, 
    /// wenn der Button "selectStart" angeklickt wird
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void button_InitElementIdList_Click(object sender, RoutedEventArgs e)
    {
      var request = new ExchangeRequest();
      request.ReqId = AlroZa.RequestId.InitializeSetManualPosNr;
      // Same request as button_loseSelection_Click except for the mode string "strand" instead of
      // "loose".
      request.DnValue = "strand";

      MakeRequest(request);
    }

    /// <summary>
    /// Löst die bisherige Sammelauswahl, falls vorhanden
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void button_loseSelection_Click(object sender, RoutedEventArgs e)
    {
      var request = new ExchangeRequest();
      request.ReqId = AlroZa.RequestId.InitializeSetManualPosNr;
      request.DnValue = "loose";

      MakeRequest(request);
    }

    private void button_previousElement_MouseDown(object sender, RoutedEventArgs e)
    {      
      // These RoutedEventArgs overloads send relative steps ("DEC" or "INC") and leave
      // SelectedPosElementsIdx untouched.
      this.TextBox_posNumber.Text = String.Empty;
      var extRequest = new ExchangeRequest();
      extRequest.ReqId = RequestId.HighlightIndexedPosNrElement;
      extRequest.DnValue = "DEC";      
      MakeRequest(extRequest);
    }

    private void button_nextElement_MouseDown(object sender, RoutedEventArgs e)
    {
      this.TextBox_posNumber.Text = String.Empty;

      var extRequest = new ExchangeRequest();
      extRequest.ReqId = RequestId.HighlightIndexedPosNrElement;
      extRequest.DnValue = "INC";            
      MakeRequest(extRequest);
    }
    #endregion

    private void TextBox_PosNumber_KeyDown(object sender, KeyEventArgs e)
    {
      
    }

    /// <summary>
    /// Fängt KeyUp-Events ab; speziell zum Abfangen der RETURN-Taste gedacht
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void TextBox_PosNumber_KeyUp(object sender, KeyEventArgs e)
    {
      if(sender is TextBox)
      {
        switch (e.Key)
        {
          // Only Return is handled; it repeats the checks and requests of
          // Button_setPosNumber_Click for the typed number.
          case Key.Return:
            {
              if (String.IsNullOrEmpty((sender as TextBox).Text))
              {
                // do Nothing
              }
              else
              {
                try
                {
                  // Marked handled before parsing, so the key counts as handled even when parsing
                  // fails.
                  e.Handled = true;
                  string formattedStartNumber = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:00.###}", double.Parse(this.TextBox_posNumber.Text.Replace(',', '.'), System.Globalization.CultureInfo.InvariantCulture));
                  string kennzeichen = FormsWindow.PosNumbersForm.ComboBox_selectPlant.SelectedItem.ToString();
                  string abbkz = FormsWindow.PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem.ToString();
                  if (!ManagePosNumbers.PosNumbersDict[kennzeichen][abbkz].ContainsKey(formattedStartNumber))
                  {
                    ExchangeRequest extRequest = new ExchangeRequest();
                    extRequest.ReqId = RequestId.ManuSetPosNumber;
                    extRequest.DnValue = formattedStartNumber;
                    extRequest.FnValue = (bool)this.CheckBox_overwriteByhand.IsChecked ? "true" : "false";
                    extRequest.Refresh = incrementSelectionIndex;

                    MakeRequest(extRequest);
                  } // if
                  else // Startnummer bereits vorhanden
                  {
                    if (
                      !selectedPosElements.
                        Where(x => x.ActPos.Equals(formattedStartNumber)).
                        ToList().
                        Any()
                      ) // wenn Element nicht in der Liste der markierten Elemente ist
                    {
                      Util.InfoMsg("Fehleingabe", "Die StartNummer existiert bereits in der Anlage,\njedoch nicht in der Auswahl, und darf deshalb nicht überschrieben werden.");
                    }
                    else
                    {
                      if (!(bool)CheckBox_overwriteByhand.IsChecked)
                      {
                        Util.InfoMsg("Fehleingabe", "Die StartNummer existiert zwar auch in der Auswahl, darf aber nicht überschrieben werden.");
                      }
                      else
                      {
                        ExchangeRequest extRequest = new ExchangeRequest();
                        extRequest.ReqId = RequestId.ManuSetPosNumber;
                        extRequest.DnValue = formattedStartNumber;
                        extRequest.FnValue = (bool)this.CheckBox_overwriteByhand.IsChecked ? "true" : "false";
                        extRequest.Refresh = incrementSelectionIndex;

                        MakeRequest(extRequest);
                      }
                    }
                  } // else
                }
                catch(Exception ex)
                {
                  // This path writes errors to Trace instead of the log4net logger used by the
                  // click handlers.
                  Trace.WriteLine(ex.Message);
                  Trace.WriteLine(ex.StackTrace);
                  Trace.Flush();
                }
              }
              break;
            } // case Key.Return
        }
      }
    }

  } // class
}// namespace
