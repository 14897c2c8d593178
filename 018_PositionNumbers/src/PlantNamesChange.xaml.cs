/*
 * A WPF dialog that lets the user rename a plant name, or create one, for Revit elements. The work
 * itself is handed to Revit through an ExternalEvent. The static Instance method keeps a single
 * window alive until Window_Closing clears it. The constructor fills both name combo boxes from
 * the sorted keys of ManagePosNumbers.ElementIdsMainDict and picks a mode from whether
 * App.SelectedPlantElements holds anything. Button_changeName_Click builds an ExchangeRequest, and
 * MakeRequest queues it on Handler.Request and raises ExEvent. Every click then re-enables the
 * main form's controls and closes the dialog.
 */
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace PositionNumbers
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Linq;
    using System.Resources;
    using System.Threading;
    using System.Windows;
    using System.Windows.Controls;
    using Autodesk.Revit.UI;
    using VelvaTro_Utils;
    using log4net;

    /// <summary>
    /// Interaction logic for PlantNamesChange.xaml
    /// </summary>
    public partial class PlantNamesChange:Window
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(PlantNamesChange));
        /// <summary>
        /// Holds the open dialog between Instance calls; it is reset to null only in
        /// Window_Closing.
        /// </summary>
        private static PlantNamesChange instance = null;
        /// <summary>
        /// Set from the old-name combo box text; it stays empty when elements are selected, which
        /// is what skips the EnValue step in the change handler.
        /// </summary>
        private string OldPlantName { get; set; } = string.Empty;
        /// <summary>
        /// Kept so that setItemsSource can reselect the same new name after the lists are reloaded.
        /// </summary>
        private string NewPlantName { get; set; } = string.Empty;
        public RequestHandler Handler { get; private set; }
        public ExternalEvent ExEvent { get; private set; }
        public PosNumbers PosNumbersForm { get; private set; }

        /// <summary>
        /// The three arguments are used only when a new window is created; while one is open, later
        /// calls return it with its original form, event and handler.
        /// </summary>
        public static PlantNamesChange Instance(PosNumbers posNumbersForm, ExternalEvent exEvent, RequestHandler handler)
        {
            if (instance == null)
            { // Form does not exist yet
                instance = new PlantNamesChange(posNumbersForm, exEvent, handler);
            }

            return instance;
        }

        private PlantNamesChange(PosNumbers posNumbersForm, ExternalEvent exEvent, RequestHandler handler)
        {
            // The UI culture is set before InitializeComponent and Localize so that resource
            // lookups in Localize resolve in Data.Language.
            Thread.CurrentThread.CurrentUICulture = Data.Language;
            InitializeComponent();
            Localize();
            this.Handler = handler;
            ExEvent = exEvent;
            this.PosNumbersForm = posNumbersForm;
            Title = (posNumbersForm.ComboBox_selectPlant.SelectedValue ?? string.Empty) as string;
            // Names are sorted with the default string order, so the preset first entry is the
            // alphabetically lowest plant name.
            var OldPlantNames = ManagePosNumbers.ElementIdsMainDict.Keys.ToList();
            OldPlantNames.Sort();
            ComboBox_oldPlantNames.ItemsSource = OldPlantNames;
            ComboBox_oldPlantNames.SelectedIndex = 0;
            // The old-name box cannot be changed by the user; its text is set below from the main
            // form's selection.
            ComboBox_oldPlantNames.IsEnabled = false;
            // A second list is built so that the two combo boxes do not share one ItemsSource list
            // object.
            OldPlantNames = ManagePosNumbers.ElementIdsMainDict.Keys.ToList();
            OldPlantNames.Sort();
            ComboBox_newOrChangedNames.ItemsSource = OldPlantNames;
            // With elements selected, the old name is left empty and the new-name box is preset to
            // the main form's plant; without a selection, the main form's plant becomes the old
            // name and the new name starts empty.
            if (App.SelectedPlantElements.Any())
            {
                ComboBox_oldPlantNames.Text = string.Empty;
                if (PosNumbersForm.ComboBox_selectPlant.SelectedValue != null)
                {
                    ComboBox_newOrChangedNames.SelectedValue = PosNumbersForm.ComboBox_selectPlant.SelectedValue;
                    NewPlantName = ComboBox_newOrChangedNames.SelectedValue.ToString();
                }
                else
                {
                    NewPlantName = string.Empty;
                }

            }
            else
            {
                ComboBox_oldPlantNames.Text = PosNumbersForm.ComboBox_selectPlant.Text;
                NewPlantName = ComboBox_newOrChangedNames.Text = string.Empty;
            }
            // Captures the text chosen above, for example the main form's plant when nothing is
            // selected and an empty string otherwise.
            OldPlantName = ComboBox_oldPlantNames.Text;
            
            // A selection fixes the scope to the system abbreviation and locks both radio buttons;
            // the finally block of the change handler unlocks them again.
            if(App.SelectedPlantElements.Any())
            {
                RadioButton_onlySysAbbrev.IsChecked = true;
                RadioButton_wholePlant.IsEnabled = false;
                RadioButton_onlySysAbbrev.IsEnabled = false;
            }

            
            try
            {
                // The tooltip form is closed while this dialog is open; Button_cancel_Click asks
                // for it again only when the main form's tooltip checkbox is checked.
                var request = new ExchangeRequest { ReqId = RequestId.CloseTooltipForm };
                MakeRequest(request);
            }
            catch(Exception ex)
            {
                log.Error("Error: ", ex);
            }
            
            foreach (var selEl in App.SelectedPlantElements)
            {

            }
        }

        /// <summary>
        /// Asks for the tooltip form to be created again only if the main form wants tooltips, then
        /// restores the main form's controls; Close triggers Window_Closing, which clears the
        /// singleton.
        /// </summary>
        private void Button_cancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (PosNumbersForm.CheckBox_showTooltip.IsChecked == true)
                {
                    var request = new ExchangeRequest { ReqId = RequestId.CreateTooltipForm };
                    MakeRequest(request);
                }
            }
            catch(Exception ex)
            {
                log.Error("Error: ", ex);
            }
           
            PosNumbersForm.RestoreFormControls();
            Close();
        }

        private void Button_changeName_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The text is read rather than the selected item, so a name typed by hand that is
                // not in the list is accepted.
                NewPlantName = ComboBox_newOrChangedNames.Text;

                // With an empty name no request is sent, but the finally block still re-enables
                // the main form's controls and closes the dialog.
                if (NewPlantName != null && !NewPlantName.Equals(string.Empty))
                {
                    var request = new ExchangeRequest();
                    // Without a selection the request renames an existing plant, either all of it
                    // or only the elements with the chosen system abbreviation.
                    if (!App.SelectedPlantElements.Any())
                    {
                        if (!ComboBox_oldPlantNames.Text.Equals(string.Empty))
                        {
                            if (RadioButton_onlySysAbbrev.IsChecked.Value)
                            {
                                var sysAbbrev = PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem?.ToString();
                                if (sysAbbrev == null)
                                {
                                    Util.InfoMsg("Fehleingabe", "Es ist keine Systemabkürzung gewählt.", System.Windows.Forms.MessageBoxButtons.OK);
                                    return;
                                }
                                // Answering No returns from inside the try block, so the finally
                                // block still closes the dialog without sending anything.
                                if (Util.InfoMsg("Anlagename erstellen/ändern", "Soll nur der Anlagename der Elemente mit der Systemabkürzung '" + sysAbbrev + "' geändert werden?", System.Windows.Forms.MessageBoxButtons.YesNo) == System.Windows.Forms.DialogResult.No)
                                {
                                    return;
                                }
                                // FnValue carries the abbreviation and limits the change to those
                                // elements; it stays unset for a whole-plant change.
                                request.FnValue = sysAbbrev;
                            }
                            else
                            {
                                if(Util.InfoMsg("Anlagename erstellen/ändern", "Soll der Anlagename der gesamten Anlage '" + ComboBox_oldPlantNames.Text + "' geändert werden?", System.Windows.Forms.MessageBoxButtons.YesNo) == System.Windows.Forms.DialogResult.No)
                                {
                                    return;
                                }
                            }
                            request.ReqId = RequestId.ChangePlantName;
                            OldPlantName = ComboBox_oldPlantNames.Text;
                        }
                        else
                        {
                            OldPlantName = string.Empty;
                            if (!App.SelectedPlantElements.Any())
                            {
                                Util.InfoMsg("Anlagename erstellen/ändern", "Um einen neuen Anlagenamen zu erstellen, muß mindestens ein Element gewählt werden.", System.Windows.Forms.MessageBoxButtons.OK);
                                return;
                            }

                            request.ReqId = RequestId.CreatePlantParameter;
                        }
                        // setItemsSource is passed as the request's Refresh delegate; it reloads
                        // the old names from ElementIdsMainDict.
                        request.DnValue = NewPlantName;
                        request.Refresh = setItemsSource;
                        if (!OldPlantName.Equals(string.Empty))
                        {
                            // When source and target are equal, only a message is shown and no
                            // request is sent.
                            if (!OldPlantName.Equals(NewPlantName))
                            {
                                // For example, old name "A" and new name "B" give ReqId
                                // ChangePlantName, DnValue "B" and EnValue "A".
                                request.EnValue = OldPlantName;
                            }
                            else
                            {
                                Util.InfoMsg("Fehleingabe", "Quell- und Zielname sind gleich", System.Windows.Forms.MessageBoxButtons.OK);
                                return;
                            }
                        }
                    }
                    else
                    {

                        // With a selection, the first selected element's ElId is looked up; only
                        // if it is found and an abbreviation is chosen does FnValue get that
                        // element's SystemName, after confirmation. Otherwise the request goes out
                        // without FnValue, and EnValue is never set on this path.
                        if (ManagePosNumbers.ReverseElementIdDict.ContainsKey(App.SelectedPlantElements.First().ElId))
                        {
                            if (PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem != null)
                            {
                                var systemName = ManagePosNumbers.ReverseElementIdDict[App.SelectedPlantElements.First().ElId].SystemName;
                                if (Util.InfoMsg("Anlagename erstellen/ändern", "Soll der Anlagename der Elemente mit dem Systemnamen '" + systemName + "' geändert werden?", System.Windows.Forms.MessageBoxButtons.YesNo) == System.Windows.Forms.DialogResult.No)
                                {
                                    return;
                                }
                                request.FnValue = systemName;
                            }
                        }
                        request.ReqId = RequestId.ChangePlantName;
                        request.DnValue = ComboBox_newOrChangedNames.Text;
                    }
                    // Applies to both branches: the system-name grid rows selected in the main
                    // form are sent only when the abbreviation scope is checked and an
                    // abbreviation is chosen.
                    if (RadioButton_onlySysAbbrev.IsChecked == true && PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem != null)
                    {
                        request.SelListe = (IList<object>)PosNumbersForm.DataGrid_systemNames.SelectedItems;
                    }
                    // Only queues the request; the change runs later, when Revit calls the
                    // handler, so the dictionaries are not yet updated when the next line runs.
                    MakeRequest(request);

                    PosNumbersForm.ComboBox_selectPlant.ItemsSource = null;
                }
            }
            catch(Exception ex)
            {
                log.Error("Error: ", ex);
            }
            finally
            {
                // Runs on every path, including the early returns and logged exceptions, so each
                // click ends with the main form usable and this dialog closed.
                RadioButton_wholePlant.IsEnabled = true;
                RadioButton_onlySysAbbrev.IsEnabled = true;
                List<PosNumberDlgControls> enableControls = new List<PosNumberDlgControls>();
                enableControls.Add(PosNumberDlgControls.Button_close);
                enableControls.Add(PosNumberDlgControls.Button_changePlant);
                enableControls.Add(PosNumberDlgControls.Button_deletePlant);
                enableControls.Add(PosNumberDlgControls.Button_selectPlant);
                enableControls.Add(PosNumberDlgControls.ComboBox_selectPlant);
                enableControls.Add(PosNumberDlgControls.Button_deletePosNumbers);
                enableControls.Add(PosNumberDlgControls.Button_selectPosNumbers);
                enableControls.Add(PosNumberDlgControls.Button_posNrUpdate);
                App.MyForm.EnableFormControls(enableControls);
                Close();
            }
        }

        /// <summary>
        /// Only the old-name list is reloaded. Without a selection the first name is chosen again;
        /// with one, the last new name is reselected in the new-name box.
        /// </summary>
        public void setItemsSource()
        {
            var OldPlantNames = ManagePosNumbers.ElementIdsMainDict.Keys.ToList();
            OldPlantNames.Sort();
            ComboBox_oldPlantNames.ItemsSource = OldPlantNames;
            if (!App.SelectedPlantElements.Any())
            {
                ComboBox_oldPlantNames.SelectedIndex = 0;
            }
            else
            {
                ComboBox_newOrChangedNames.SelectedValue = NewPlantName;
            }
        }

        /// <summary>
        /// The request is stored in the handler before ExEvent.Raise. With no Handler the request
        /// is dropped silently.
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
        /// Any failure to read a resource is logged, so construction continues with the labels the
        /// XAML gives.
        /// </summary>
        internal void Localize()
        {
            try
            {
                GroupBox_changingRegion.Header = PositionNumbers.Resources.VelvaTro.changingRegion;
                RadioButton_wholePlant.Content = PositionNumbers.Resources.VelvaTro.wholePlant;
                Button_cancel.Content = PositionNumbers.Resources.VelvaTro.buttonCancel;
                RadioButton_onlySysAbbrev.Content = PositionNumbers.Resources.VelvaTro.onlySysAbbrev;
                Label_oldPlantNames.Content = PositionNumbers.Resources.VelvaTro.oldPlantName;
                Label_newName.Content = PositionNumbers.Resources.VelvaTro.newPlantName;
                Button_cancel.Content = PositionNumbers.Resources.VelvaTro.buttonCancel;
                Button_changePlantName.Content = PositionNumbers.Resources.VelvaTro.changePlantName;
            }
            catch(Exception ex)
            {
                log.Error("Error: ", ex);
            }
        }

        private void RadioButton_Plant_Checked(object sender, RoutedEventArgs e)
        {
        }

        private void RadioButton_SystemAbbrev_Checked(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Clearing the field on every close, whether through a button or the title bar, makes the
        /// next Instance call build a fresh window with new arguments.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            instance = null;
        }
    }
}
