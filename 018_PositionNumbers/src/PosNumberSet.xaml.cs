/*
 * A WPF dialog for giving position numbers to selected Revit elements, either automatically from a
 * start number and an increment or by hand one element at a time. It does not write to the model
 * itself. Each action builds an ExchangeRequest, and MakeRequest stores it in the shared
 * RequestHandler and raises the ExternalEvent. Revit then runs the request and may call back
 * through its Refresh delegate (enableStartbutton, updatePosNumbersDataGrid or
 * incrementSelectionIndex). Typed numbers are first normalised to invariant "00.###" text and
 * checked against ManagePosNumbers.PosNumbersDict for the plant and abbreviation chosen on the
 * owning PosNumbers form. Instance creates one dialog lazily, and Window_Closing clears it so the
 * next call builds a new one.
 */
using Autodesk.Revit.UI;
using VelvaTro_Utils;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using log4net;
using Application = System.Windows.Application;

namespace PositionNumbers
{
    public partial class PosNumberSet
    {
        /// <summary>
        /// Receives every request in MakeRequest; it is only acted on after ExEvent is raised, so
        /// the two are always used together.
        /// </summary>
        public RequestHandler Handler { get; private set; }
        public ExternalEvent ExEvent { get; private set; }
        /// <summary>
        /// Owning main form: its plant and abbreviation combo boxes pick the dictionary used for
        /// duplicate checks, and its RestoreFormControls runs whenever this dialog closes through
        /// one of its buttons.
        /// </summary>
        public PosNumbers PosNumbersForm { get; private set; }

        #region Member
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(PosNumberSet));
        /// PosNumberSet is a singleton
        private static PosNumberSet instance;
        /// <summary>
        /// Static counter sent as text by the mouse-down overload of the next-element handler; the
        /// constructor resets it to 0 so each new dialog counts from the start.
        /// </summary>
        private static int SelectedPosElementsIdx { get; set; } = 0;

        /// <summary>
        /// Returns the open dialog if there is one, otherwise creates it; while a dialog exists,
        /// the arguments of later calls are ignored. There is no locking, so two threads calling at
        /// once could each create a window.
        /// </summary>
        public static PosNumberSet Instance(PosNumbers posNumbersForm, ExternalEvent exEvent, RequestHandler handler)
        {
            if (instance == null)
            {
                instance = new PosNumberSet(posNumbersForm, exEvent, handler);
            }
            return instance;
        }

        #endregion

        /// <summary>
        /// Copy of App.SelectedPosElements taken in the constructor; the manual checks search this
        /// copy, so elements added to or removed from the App list afterwards are not seen by them,
        /// while the automatic check reads App.SelectedPosElements directly.
        /// </summary>
        private List<App.SelectedElement> selectedPosElements = new List<App.SelectedElement>();

        /// <summary>
        /// The thread's UI culture is set before InitializeComponent and Localize run, so both run
        /// under Data.Language.
        /// </summary>
        private PosNumberSet(PosNumbers posNumbersForm, ExternalEvent exEvent, RequestHandler handler)
        {
            // Eingabesprache (UI)
            Thread.CurrentThread.CurrentUICulture = Data.Language;

            InitializeComponent();
            Localize();
            Handler = handler;
            ExEvent = exEvent;
            PosNumbersForm = posNumbersForm;

            // The counter is static and outlives a closed dialog, so it is reset here for the new
            // instance.
            SelectedPosElementsIdx = 0;
            foreach (App.SelectedElement sEl in App.SelectedPosElements)
            {
                selectedPosElements.Add(sEl);
            }

        }

        /// <summary>
        /// Select the next element in the list of selected elements in the drop down list
        /// </summary>
        public void incrementSelectionIndex()
        {
            // Used as the Refresh callback after a manual number has been sent: the entry box is
            // cleared and "INC" asks the handler to highlight the next element, so the user can
            // type the following number straight away.
            TextBox_posNumber.Text = string.Empty;

            var exRequest = new ExchangeRequest
            {
                ReqId = RequestId.HighlightIndexedPosNrElement,
                DnValue = "INC"
            };

            MakeRequest(exRequest);
        }

        /// <summary>
        /// Sorts App.SelectedPosElements in place by Name with string.CompareTo, e.g. "B2" before
        /// "C1", and clears the start number; the dialog's own copy keeps its original order.
        /// </summary>
        public void setItemsSource()
        {
            // Sort the list of selected elements in ascending order 
            App.SelectedPosElements.Sort((x, y) => x.Name.CompareTo(y.Name));
            TextBox_startNummer.Text = string.Empty;
        }

        /// <summary>
        /// Refresh callback for automatic numbering; reloads the main form's grid once the handler
        /// has written the numbers.
        /// </summary>
        public void updatePosNumbersDataGrid()
        {
            PosNumbersForm.UpdatePosNumbersDataGridData();
        }


        /// <summary>
        /// Refresh callback for the start-element request; enables the auto-set button after the
        /// handler has processed the chosen start element.
        /// </summary>
        public void enableStartbutton()
        {
            Button_autoSetPosNumber.IsEnabled = true;
        }


        private void button_SelectStart_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // All values travel as strings; the overwrite flag is "true" only when IsChecked
                // is true, so an indeterminate checkbox counts as "false".
                var exRequest = new ExchangeRequest
                {
                    ReqId = RequestId.SelectStartElement,
                    DnValue = TextBox_startNummer.Text,
                    EnValue = TextBox_increment.Text,
                    FnValue = CheckBox_overwritePosNr.IsChecked == true ? "true" : "false",
                    Refresh = enableStartbutton
                };

                MakeRequest(exRequest);
            }
            catch (Exception ex)
            {
                // Failures are only logged; the dialog stays open with its inputs unchanged.
                log.Error("Error: ", ex);
            }
        }

        private void button_AutoSetPosNumber_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // An empty start number does nothing; text that is not empty but not numeric makes
                // Double.Parse throw, which ends in the catch below and is logged.
                if (!TextBox_startNummer.Text.Equals(string.Empty))
                {
                    // Startnummer darf nicht bereits existieren, in Anlage nicht und in Auswahl nicht
                    // Wenn in Auswahl, dann nur überschreiben, wenn explizit gewünscht
                    var formattedStartNumber = string.Format(CultureInfo.InvariantCulture, "{0:00.###}", Double.Parse(TextBox_startNummer.Text.Replace(',', '.'), CultureInfo.InvariantCulture));

                    // The key built above accepts comma or dot decimals: "3,5" becomes 3.5 and
                    // formats as "03.5", "12" stays "12", and "7.12345" rounds to "07.123". A
                    // missing plant or abbreviation selection throws here and is logged.
                    var plant = PosNumbersForm.ComboBox_selectPlant.SelectedItem.ToString();
                    var abbreviation = PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem.ToString();
                    // Free number: the request is sent and the dialog closes at once, without
                    // waiting for Revit; updatePosNumbersDataGrid refreshes the main form when the
                    // handler has run.
                    if (!ManagePosNumbers.PosNumbersDict[plant][abbreviation].ContainsKey(formattedStartNumber))
                    {
                        var exRequest = new ExchangeRequest
                        {
                            ReqId = RequestId.AutoSetPosNumber,
                            DnValue = TextBox_startNummer.Text,
                            EnValue = TextBox_increment.Text,
                            FnValue = CheckBox_overwritePosNr.IsChecked == true ? "true" : "false",
                            Refresh = updatePosNumbersDataGrid
                        };

                        MakeRequest(exRequest);

                        PosNumbersForm.RestoreFormControls();
                        Close();
                    }
                    else
                    {
                        // Startnummern, die doppelt in der Anlage vorkommen, sind 
                        // ein no go
                        var alreadyExists = App.SelectedPosElements.
                            Where(x => x.ActPos.Equals(formattedStartNumber)).
                            ToList();
                        // No selected element carries the number, so it belongs to another element
                        // of the plant; the user is only informed.
                        if (!alreadyExists.Any<App.SelectedElement>())
                        {
                        Util.InfoMsg("StartNummer ist bereits vergeben", "Die StartNummer existiert bereits in der Anlage, jedoch nicht in der Auswahl.\nDie nächste freie Positionsnummer wird als Startnummer gesetzt.", System.Windows.Forms.MessageBoxButtons.OK);
                        }
                        else
                        {
                            // Startnummer ist in Anlage schon belegt, wenn diese in der Auswahl verändert werden soll,
                            // muss überschrieben auf true stehen
                            if (CheckBox_overwritePosNr.IsChecked != true)
                            {
                            // The number sits on a selected element and overwriting is off; with
                            // overwriting on, no message is shown.
                            Util.InfoMsg("StartNummer ist bereits vergeben", "Die StartNummer existiert bereits in der Auswahl, darf aber nicht überschrieben werden.\nDie nächste freie Positionsnummer wird als Startnummer gesetzt.", System.Windows.Forms.MessageBoxButtons.OK);
                            }
                        }

                        // In every taken-number case the same request as for a free number is
                        // still sent, with the raw text as DnValue, not formattedStartNumber; the
                        // messages above tell the user that the next free number will be used
                        // instead.
                        var exRequest = new ExchangeRequest
                        {
                            ReqId = RequestId.AutoSetPosNumber,
                            DnValue = TextBox_startNummer.Text,
                            EnValue = TextBox_increment.Text,
                            FnValue = CheckBox_overwritePosNr.IsChecked == true ? "true" : "false",
                            Refresh = updatePosNumbersDataGrid
                        };

                        MakeRequest(exRequest);

                        PosNumbersForm.RestoreFormControls();
                        Close();
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
            }
        }

        /// <summary>
        /// Sets the number of the currently highlighted element. There are four outcomes: a free
        /// number is sent; a number held by a plant element outside the selection copy is refused;
        /// a number held inside the selection is refused while overwrite-by-hand is unchecked and
        /// sent once it is checked. Unlike the automatic path, DnValue carries the formatted
        /// number, e.g. "5" is sent as "05".
        /// </summary>
        private void Button_setPosNumber_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Startnummer hier muss immer geschreiben werden, wenn diese in der Anlage noch
                // nicht existiert darf überschrieben aber unabhängig von den Einstellungen
                // überschrieben werden. Wenn existiert muss überschrieben auf true stehen
                if (!TextBox_posNumber.Text.Equals(string.Empty))
                {
                    // Startnummer darf nicht bereits existieren, in Anlage nicht und in Auswahl nicht
                    // Wenn in Auswahl, dann nur überschreiben, wenn explizit gewünscht
                    var formattedStartNumber = string.Format(CultureInfo.InvariantCulture, "{0:00.###}", Double.Parse(TextBox_posNumber.Text.Replace(',', '.'), CultureInfo.InvariantCulture));
                    var plant = PosNumbersForm.ComboBox_selectPlant.SelectedItem.ToString();
                    var abbreviation = PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem.ToString();
                    if (!ManagePosNumbers.PosNumbersDict[plant][abbreviation].ContainsKey(formattedStartNumber))
                    {
                        var exRequest = new ExchangeRequest
                        {
                            ReqId = RequestId.ManuSetPosNumber,
                            DnValue = formattedStartNumber,
                            FnValue = CheckBox_overwriteByhand.IsChecked == true ? "true" : "false",
                            Refresh = incrementSelectionIndex
                        };

                        MakeRequest(exRequest);
                    }
                    else if (!selectedPosElements.
                            Where(x => x.ActPos.Equals(formattedStartNumber)).
                            ToList<App.SelectedElement>().
                            Any<App.SelectedElement>())
                    {
                        // Refused: the number belongs to a plant element that is not in this
                        // dialog's selection copy, and this path never overwrites such elements.
                        Util.InfoMsg("Fehleingabe","Die StartNummer existiert bereits in der Anlage,\njedoch nicht in der Auswahl, und darf deshalb nicht überschrieben werden.", System.Windows.Forms.MessageBoxButtons.OK);
                    }
                    else if (CheckBox_overwriteByhand.IsChecked != true)
                    {
                        // The number is on a selected element, but overwrite-by-hand is not
                        // checked.
                        Util.InfoMsg("Fehleingabe", "Die StartNummer existiert zwar auch in der Auswahl, darf aber nicht überschrieben werden.", System.Windows.Forms.MessageBoxButtons.OK);
                    }
                    else
                    {
                        // Reached only with overwrite-by-hand checked, so FnValue is always "true"
                        // here.
                        var exRequest = new ExchangeRequest
                        {
                            ReqId = RequestId.ManuSetPosNumber,
                            DnValue = formattedStartNumber,
                            FnValue = CheckBox_overwriteByhand.IsChecked == true ? "true" : "false",
                            Refresh = incrementSelectionIndex
                        };

                        MakeRequest(exRequest);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
            }
            
        }


        private void button_Cancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // A tooltip form is only requested when the main form's tooltip checkbox is
                // checked. The finally block always restores the form and closes, even if the
                // request throws.
                if (PosNumbersForm.CheckBox_showTooltip.IsChecked == true)
                {
                    var exRequest = new ExchangeRequest
                    {
                        ReqId = RequestId.CreateTooltipForm
                    };

                    MakeRequest(exRequest);
                }
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
            }
            finally
            {
                PosNumbersForm.RestoreFormControls();
                Close();
            }
            
        }

        /// <summary>
        /// The request is stored before the event is raised, so it is already in place when Revit
        /// calls the handler. With no Handler, nothing is sent and no error is reported.
        /// </summary>
        public void MakeRequest(ExchangeRequest request)
        {
            if (Handler != null)
            {
                Handler.Request.MakeXRequest(request);
                ExEvent.Raise();
            }
        }

        /// <summary>
        /// Copies resource texts onto tab headers, labels, buttons and both overwrite checkboxes,
        /// which share one text; if an exception occurs, it is logged and the remaining controls
        /// keep their XAML content.
        /// </summary>
        internal void Localize()
        {
            try
            {
                TabItem_automatic.Header = PositionNumbers.Resources.VelvaTro.automatic;
                TabItem_byHand.Header = PositionNumbers.Resources.VelvaTro.byHand;
                Button_cancel.Content = PositionNumbers.Resources.VelvaTro.buttonCancel;
                Label_startNumber.Content = PositionNumbers.Resources.VelvaTro.startNumber;
                Label_increment.Content = PositionNumbers.Resources.VelvaTro.increment;
                CheckBox_overwritePosNr.Content = PositionNumbers.Resources.VelvaTro.overwritePosNr;
                Button_selectStart.Content = PositionNumbers.Resources.VelvaTro.selectStart;
                Button_autoSetPosNumber.Content = PositionNumbers.Resources.VelvaTro.autoSetPosNumber;
                Button_close.Content = PositionNumbers.Resources.VelvaTro.close;

                Label_posNrManually.Content = PositionNumbers.Resources.VelvaTro.posNrManually;
                Button_selectStartElement.Content = PositionNumbers.Resources.VelvaTro.selectStartElementLsec;
                Button_setPosNumber.Content = PositionNumbers.Resources.VelvaTro.setPosNumber;

                Button_arbitrarySelection.Content = PositionNumbers.Resources.VelvaTro.arbitrarySelection;
                CheckBox_overwriteByhand.Content = PositionNumbers.Resources.VelvaTro.overwritePosNr;
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
            }
        }

        /// <summary>
        /// Same close sequence as button_Cancel_Click: it asks for a tooltip form only when the
        /// main form wants one, and always restores the main form and closes.
        /// </summary>
        private void button_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if(PosNumbersForm.CheckBox_showTooltip.IsChecked == true)
                { 
                    var exRequest = new ExchangeRequest
                    {
                        ReqId = RequestId.CreateTooltipForm
                    };

                    MakeRequest(exRequest);
                }
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
            }
            finally
            {
                PosNumbersForm.RestoreFormControls();
                Close();
            }
            
        }

        /// <summary>
        /// Mouse-down overload: increments the static counter before sending it, so the first click
        /// sends "1" and the second "2"; the RoutedEventArgs overload below sends "INC" instead.
        /// </summary>
        private void button_nextElement_MouseDown(object sender, MouseButtonEventArgs e)
        {
            var exRequest = new ExchangeRequest
            {
                ReqId = RequestId.HighlightIndexedPosNrElement,
                DnValue = string.Format("{0}", ++SelectedPosElementsIdx)
            };
            MakeRequest(exRequest);
        }

        private void button_previousElement_MouseDown(object sender, MouseButtonEventArgs e)
        {

        }


        private void TabControl_createPosNumbers_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The tab is picked by its Name, so renaming TabItem_automatic or TabItem_byHand in
            // XAML silently disables these branches.
            switch (((sender as TabControl).SelectedItem as TabItem).Name)
            {
                case "TabItem_automatic":
                    {
                        // Switching to the automatic tab tells the handler to prepare automatic
                        // numbering.
                        var exRequest = new ExchangeRequest();
                        exRequest.ReqId = RequestId.InitializeSetAutomaticPosNr;
                        MakeRequest(exRequest);
                        break;
                    }

                case "TabItem_byHand":
                    {
                        // It not even one element selected, button 'Select Start Element' must deactivated
                        if (App.SelectedPlantElements.Count > 1)
                        {
                            // With more than one plant element selected, the start,
                            // arbitrary-selection and stepping buttons become available.
                            Button_selectStartElement.IsEnabled = true;
                            Button_arbitrarySelection.IsEnabled = true;
                            Button_previousElement.IsEnabled = true;
                            Button_nextElement.IsEnabled = true;
                        }
                        else
                        {
                            // Otherwise the stepping buttons are disabled, and manual numbering is
                            // started directly in "loose" mode.
                            Button_selectStartElement.IsEnabled = false;
                            Button_arbitrarySelection.IsEnabled = false;
                            Button_previousElement.IsEnabled = false;
                            Button_nextElement.IsEnabled = false;
                            var exRequest = new ExchangeRequest
                            {
                                ReqId = RequestId.InitializeSetManualPosNr,
                                DnValue = "loose"
                            };

                            MakeRequest(exRequest);
                        }
                        break;
                    }
            }
        }


        private void button_InitElementIdList_Click(object sender, RoutedEventArgs e)
        {
            // Starts manual numbering with "strand"; button_loseSelection_Click sends "loose"
            // instead, and the handler decides what each value means.
            var exRequest = new ExchangeRequest
            {
                ReqId = RequestId.InitializeSetManualPosNr,
                DnValue = "strand"
            };
            MakeRequest(exRequest);
        }

        private void button_loseSelection_Click(object sender, RoutedEventArgs e)
        {
            var exRequest = new ExchangeRequest
            {
                ReqId = RequestId.InitializeSetManualPosNr,
                DnValue = "loose"
            };
            MakeRequest(exRequest);
        }


        /// <summary>
        /// Clears the entry and asks the handler to highlight the previous element.
        /// </summary>
        private void button_previousElement_MouseDown(object sender, RoutedEventArgs e)
        {
            TextBox_posNumber.Text = string.Empty;

            var exRequest = new ExchangeRequest
            {
                ReqId = RequestId.HighlightIndexedPosNrElement,
                DnValue = "DEC"
            };

            MakeRequest(exRequest);
        }


        private void button_nextElement_MouseDown(object sender, RoutedEventArgs e)
        {
            TextBox_posNumber.Text = string.Empty;

            var exRequest = new ExchangeRequest
            {
                ReqId = RequestId.HighlightIndexedPosNrElement,
                DnValue = "INC"
            };

            MakeRequest(exRequest);
        }


        /// <summary>
        /// Workaround, solange noch eine RequestOverrun-Exception geworfen wird, wenn per
        /// KeyDown-Event ein neuer Request an den Revit EventHandler gesendet wird bevor der alte
        /// noch verarbeitet wurde
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void TextBox_PosNumber_KeyDown(object sender, KeyEventArgs e)
        {
        }

        /// <summary>
        /// Pressing Enter in the number box runs the same four-way check as
        /// Button_setPosNumber_Click; unlike that method, it marks the key as handled and reports
        /// failures to Trace rather than to log4net.
        /// </summary>
        private void TextBox_PosNumber_KeyUp(object sender, KeyEventArgs e)
        {
            if (sender is System.Windows.Controls.TextBox && e.Key == Key.Return)
            {
                // Workaround, because exception is thrown in case of empty textbox
                if (string.IsNullOrEmpty((sender as System.Windows.Controls.TextBox).Text))
                {
                    // Empty box: return before Double.Parse would throw.
                    return;
                }

                try
                {
                    // Marking the event handled first keeps the Return key from reaching other
                    // handlers, even when the parse below fails.
                    e.Handled = true;
                    // Startnummer darf nicht bereits offiziell existieren
                    var formattedStartNumber = string.Format(CultureInfo.InvariantCulture, "{0:00.###}", Double.Parse(TextBox_posNumber.Text.Replace(',', '.'), CultureInfo.InvariantCulture));
                    var plant = PosNumbersForm.ComboBox_selectPlant.SelectedItem.ToString();
                    var abbreviation = PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem.ToString();
                    if (!ManagePosNumbers.PosNumbersDict[plant][abbreviation].ContainsKey(formattedStartNumber))
                    {
                        var exRequest = new ExchangeRequest
                        {
                            ReqId = RequestId.ManuSetPosNumber,
                            DnValue = formattedStartNumber,
                            FnValue = CheckBox_overwriteByhand.IsChecked == true ? "true" : "false",
                            Refresh = incrementSelectionIndex
                        };

                        MakeRequest(exRequest);
                    }
                    else if (!selectedPosElements.
                            Where(x => x.ActPos.Equals(formattedStartNumber)).
                            ToList<App.SelectedElement>().
                            Any<App.SelectedElement>())
                    {
                        Util.InfoMsg("Fehleingabe", "Die StartNummer existiert bereits in der Anlage,\njedoch nicht in der Auswahl, und darf deshalb nicht überschrieben werden.", System.Windows.Forms.MessageBoxButtons.OK);
                    }
                    else if (CheckBox_overwriteByhand.IsChecked != true)
                    {
                        Util.InfoMsg("Fehleingabe", "Die StartNummer existiert zwar auch in der Auswahl, darf aber nicht überschrieben werden.", System.Windows.Forms.MessageBoxButtons.OK);
                    }
                    else
                    {
                        var exRequest = new ExchangeRequest
                        {
                            ReqId = RequestId.ManuSetPosNumber,
                            DnValue = formattedStartNumber,
                            FnValue = CheckBox_overwriteByhand.IsChecked == true ? "true" : "false",
                            Refresh = incrementSelectionIndex
                        };

                        MakeRequest(exRequest);
                    }
                }
                catch (Exception ex)
                {
                    // Errors here, such as non-numeric input or a missing combo-box selection,
                    // only reach Trace listeners, and the dialog stays open.
                    Trace.WriteLine(ex.Message);
                    Trace.WriteLine(ex.StackTrace);
                    Trace.Flush();
                }
            }
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // A closed WPF window cannot be shown again, so clearing the static reference makes
            // the next Instance call build a fresh dialog.
            instance = null;
        }
    }
}
