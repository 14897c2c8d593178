/*
 * Dialog that changes the position number of an element chosen from App.SelectedPosElements. It
 * reaches Revit only through MakeRequest, which queues an ExchangeRequest on the shared handler
 * and raises the external event, so the work runs later in Revit's API context rather than inside
 * the click handler. Opening the dialog closes the main window's tooltip form. Cancel reopens that
 * form if its checkbox is checked, then restores the main form's controls. A change request
 * carries setItemsSource as its Refresh callback.
 */
using System;
using System.Globalization;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.UI;
using EvroTix;
using VelvaTro_Utils;
using MessageBoxButtons = System.Windows.Forms.MessageBoxButtons;

namespace PositionNumbers
{
  /// <summary>
  /// Interaction logic for PosNumbersChange.xaml
  /// </summary>
  public partial class PosNumbersChange : Window
  {
    private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(PosNumbersChange));

    public RequestHandler Handler { get; private set; }
    public ExternalEvent ExEvent { get; private set; }
    public PosNumbers PosNumbersForm { get; private set; }
    public PosNumbersChange(PosNumbers posNumbersForm, ExternalEvent exEvent, RequestHandler handler)
    {
      // The culture is set before InitializeComponent and Localize, so the resource strings are
      // looked up in the chosen language.
      Thread.CurrentThread.CurrentUICulture = Data.Language;
      InitializeComponent();
      Localize();

      Handler = handler;
      ExEvent = exEvent;
      PosNumbersForm = posNumbersForm;
      // Title holds the selected plant name and later serves as the first key into
      // ManagePosNumbers.PosNumbersDict.
      Title = (posNumbersForm.ComboBox_selectPlant.SelectedValue ?? string.Empty) as string;

      // Items show their Name and select by ElId, both members of App.SelectedElement.
      ComboBox_oldNumbers.DisplayMemberPath = "Name";
      ComboBox_oldNumbers.SelectedValuePath = "ElId";
      setItemsSource();

      try
      {
        // Hides the tooltip form while this dialog is open. Cancel recreates it only if the
        // checkbox is checked.
        ExchangeRequest request = new ExchangeRequest { ReqId = RequestId.CloseTooltipForm };
        MakeRequest(request);
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }


    private void button_cancel_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        if (PosNumbersForm.CheckBox_showTooltip.IsChecked == true)
        {
          ExchangeRequest request = new ExchangeRequest { ReqId = RequestId.CreateTooltipForm };
          MakeRequest(request);
        }
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
      PosNumbersForm.RestoreFormControls();
      Close();
    }


    private void button_changeNumber_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        // Empty input or no selection ends the click quietly, with no request sent.
        if (TextBox_newNumber.Text == string.Empty) return;
        var selPosEl = ComboBox_oldNumbers.SelectedItem as App.SelectedElement;
        if (selPosEl == null) return;
        // Normalises input to the dictionary's key form: "3.5" and the German "3,5" give "03.5",
        // and "7.12345" rounds to "07.123". Non-numeric text throws and is only logged.
        var formattedNr = string.Format(CultureInfo.InvariantCulture, "{0:00.###}", double.Parse(TextBox_newNumber.Text.Replace(',', '.'), CultureInfo.InvariantCulture));
        // Compares the formatted value, so "3" and "03" count as the same number, among the
        // numbers of the plant and abbreviation chosen in the main window.
        bool isRendundant = ManagePosNumbers.PosNumbersDict[Title][PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem.ToString()].ContainsKey(formattedNr);
        if (isRendundant)
        {
          Util.InfoMsg("Fehleingabe", "Die Positionsnummer existiert bereits", MessageBoxButtons.OK);
          return;
        }
        selPosEl.NewPos = formattedNr;
        // DnValue carries the plant text, and Refresh hands over setItemsSource so the request can
        // refill the list cleared below.
        ExchangeRequest request = new ExchangeRequest { ReqId = RequestId.ChangePosNumber, Refresh = setItemsSource, DnValue = PosNumbersForm.ComboBox_selectPlant.Text };
        MakeRequest(request);
        ComboBox_oldNumbers.ItemsSource = null;
        PosNumbersForm.ComboBox_selectPlant.ItemsSource = null;
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }


    public void setItemsSource()
    {
      // Sorts the shared list in place by Name and clears the input. It then binds the list and
      // preselects its first entry.
      App.SelectedPosElements.Sort((x, y) => x.Name.CompareTo(y.Name));
      TextBox_newNumber.Text = string.Empty;
      ComboBox_oldNumbers.ItemsSource = App.SelectedPosElements;
      ComboBox_oldNumbers.SelectedIndex = 0;
    }


    public void MakeRequest(ExchangeRequest request)
    {
      // Without a handler, the request is dropped and no event is raised.
      if (Handler != null)
      {
        // The request is stored before Raise, so the handler has it when the event runs.
        Handler.Request.MakeXRequest(request);
        ExEvent.Raise();
      }
    }
    internal void Localize()
    {
      try
      {
        Label_oldNumber.Content = PositionNumbers.Resources.VelvaTro.oldNumber;
        Label_newNumber.Content = PositionNumbers.Resources.VelvaTro.newNumber;
        Button_cancel.Content = PositionNumbers.Resources.VelvaTro.buttonCancel;
        Button_changeNumber.Content = PositionNumbers.Resources.VelvaTro.change;
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }
  }
}
