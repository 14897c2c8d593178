/*
 * A WPF control, hosted in the PlantNamesChangeDlg form, lets the user rename a plant, or with
 * "only system abbreviation" rename just the elements of one abbreviation. The constructor fills
 * both name combo boxes from the keys of ManagePosNumbers.ElementIdsMainDict. It presets them from
 * the main PosNumbers form and from whether App.SelectedPlantElements holds anything. Clicking
 * change builds an ExchangeRequest, asks the user to confirm, and hands the request to the
 * dialog's RequestHandler. It then raises the dialog's ExternalEvent, so Revit performs the work
 * later in its API context. Both buttons finish by giving the main form its controls back and
 * closing the dialog.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using AlroZa.Resources;
using log4net;
using VelvaTro_Utils;

namespace AlroZa
{
    /// <summary>
    /// Interaction logic for PlantNamesChange.xaml
    /// </summary>
    public partial class PlantNamesChange : System.Windows.Controls.UserControl
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(PlantNamesChange));
        public PlantNamesChangeDlg FormsWindow { get; set; }
        /// <summary>
        /// Read from the old-name box when the control is built and again on a rename; it is
        /// compared with NewPlantName before a rename request is sent.
        /// </summary>
        private string OldPlantName { get; set; } = string.Empty;
        private string NewPlantName { get; set;} = string.Empty;

        /// <summary>
        /// The dialog must already have PosNumbersForm set, because the presets below read the main
        /// form's plant combo box; PlantNamesChangeDlg assigns it before it constructs this
        /// control.
        /// </summary>
        public PlantNamesChange(PlantNamesChangeDlg form)
        {
            // The culture is set before InitializeComponent and Localize so that the resource
            // strings resolve in Data.Language.
            System.Threading.Thread.CurrentThread.CurrentUICulture = Data.Language;
            InitializeComponent();
            Localize();
            FormsWindow = form;

            // Each combo box gets its own sorted copy of the keys, so the two boxes do not share
            // one list as ItemsSource.
            var nameList = ManagePosNumbers.ElementIdsMainDict.Keys.ToList();
            nameList.Sort();
            ComboBox_oldPlantNames.ItemsSource = nameList;
            ComboBox_oldPlantNames.SelectedIndex = 0;
            // The user cannot change the old-name box; only the code below sets it, from the main
            // form.
            ComboBox_oldPlantNames.IsEnabled = false;
            nameList = ManagePosNumbers.ElementIdsMainDict.Keys.ToList();
            nameList.Sort();
            ComboBox_newOrChangedNames.ItemsSource = nameList;

            // With elements selected, the dialog works on those elements: the old name is left
            // empty, and the new name is preset to the plant chosen in the main form if there is
            // one.
            if (App.SelectedPlantElements.Any())
            {
                ComboBox_oldPlantNames.Text = string.Empty;
                if (FormsWindow.PosNumbersForm.ComboBox_selectPlant.SelectedValue != null)
                {
                    ComboBox_newOrChangedNames.SelectedValue = FormsWindow.PosNumbersForm.ComboBox_selectPlant.SelectedValue;
                    NewPlantName = ComboBox_newOrChangedNames.SelectedValue.ToString();
                }
                else
                {
                    NewPlantName = string.Empty;
                }
            }
            else
            {
                // With nothing selected, the rename applies to the plant shown in the main form,
                // and the new name starts empty.
                ComboBox_oldPlantNames.Text = FormsWindow.PosNumbersForm.ComboBox_selectPlant.Text;
                NewPlantName = ComboBox_newOrChangedNames.Text = string.Empty;
            }
            OldPlantName = ComboBox_oldPlantNames.Text;
            // For selected elements the scope is fixed to "only system abbreviation", and both
            // radio buttons are locked.
            if (App.SelectedPlantElements.Any())
            {
                RadioButton_onlySysAbbrev.IsChecked = true;
                RadioButton_wholePlant.IsEnabled = false;
                RadioButton_onlySysAbbrev.IsEnabled = false;
            }
            // While this dialog is open the tooltip window is asked to close; Cancel asks for it
            // again if the main form's tooltip checkbox is set. Any failure is only logged.
            try
            {
                ExchangeRequest exchangeRequest = new ExchangeRequest
                {
                    ReqId = RequestId.CloseTooltipForm
                };
                MakeRequest(exchangeRequest);
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
            }
        }
        /// <summary>
        /// Leaves every plant name unchanged; restoreFormControls hands the main form its controls
        /// back before the dialog closes.
        /// </summary>
        private void Button_cancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                 if (FormsWindow.PosNumbersForm.CheckBox_showTooltip.IsChecked == true)
                {
                    ExchangeRequest exchangeRequest = new ExchangeRequest
                    {
                        ReqId = RequestId.CreateTooltipForm
                    };
                    MakeRequest(exchangeRequest);
                }
                
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
            }
            FormsWindow.PosNumbersForm.restoreFormControls();
            FormsWindow.Close();
        }
        /// <summary>
        /// The new name is read from the combo box text, so a typed name that is not in the list is
        /// accepted, while an empty name sends nothing. Each return inside the try still runs the
        /// finally block. The dialog therefore re-enables the main form's controls and closes
        /// whether a request was sent or not, and also after an exception, which is only logged.
        /// </summary>
        private void Button_changeName_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                NewPlantName = ComboBox_newOrChangedNames.Text;
                if (NewPlantName != null && NewPlantName != string.Empty)
                {
                    ExchangeRequest exchangeRequest = new ExchangeRequest();
                    if (!App.SelectedPlantElements.Any())
                    {
                        // A non-empty old name means an existing plant is renamed with ReqId
                        // ChangePlantName; FnValue limits the rename to one abbreviation when that
                        // radio button is checked.
                        if (ComboBox_oldPlantNames.Text != string.Empty)
                        {
                            if (RadioButton_onlySysAbbrev.IsChecked.Value)
                            {
                                // Without an abbreviation selected in the main form, a message
                                // is shown and no request is sent.
                                string systemAbbreviation = FormsWindow.PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem?.ToString();
                                if (systemAbbreviation == null)
                                {
                                    Util.InfoMsg("Fehleingabe", "Es ist keine Systemabkürzung gewählt.", System.Windows.Forms.MessageBoxButtons.OK);
                                    return;
                                }
                                string messageContent = @"Soll nur der Anlagename der Elemente mit der Systemabkürzung '" + systemAbbreviation + "' geändert werden?";
                                if (Util.InfoMsg("Anlagename erstellen/ändern", messageContent,
                                            System.Windows.Forms.MessageBoxButtons.YesNo) == System.Windows.Forms.DialogResult.No)
                                    return;

                                exchangeRequest.FnValue = systemAbbreviation;
                            }
                            else
                            {
                                string messageContent = @"Soll der Anlagename der gesamten Anlage '" + ComboBox_oldPlantNames.Text + "' geändert werden?";
                                if (Util.InfoMsg("Anlagename erstellen/ändern", messageContent,
                                        System.Windows.Forms.MessageBoxButtons.YesNo) == System.Windows.Forms.DialogResult.No)
                                    return;
                            }
                            exchangeRequest.ReqId = RequestId.ChangePlantName;

                            OldPlantName = ComboBox_oldPlantNames.Text;
                        }
                        else        // create a new plant name
                        {
                            OldPlantName = string.Empty;
                            if (!App.SelectedPlantElements.Any())
                            {
                                const string messageContent = @"Um einen neuen Anlagenamen zu erstellen, muß mindestens ein Element gewählt werden.";
                                Util.InfoMsg("Anlagename erstellen/ändern", messageContent,
                                    System.Windows.Forms.MessageBoxButtons.OK);
                                return;
                            }

                            // setting the plant parameter for an selected element
                            exchangeRequest.ReqId = RequestId.CreatePlantParameter;

                        }
                        exchangeRequest.DnValue = NewPlantName;
                        // Passing setItemsSource as Refresh lets the code that executes the
                        // request reload this control's name lists afterwards.
                        exchangeRequest.Refresh = setItemsSource;
                        // EnValue is set only when old and new names differ. When they are equal,
                        // only a message is shown and no request is sent.
                        if (OldPlantName != string.Empty)
                        {
                            if (!OldPlantName.Equals(NewPlantName))
                            {
                                exchangeRequest.EnValue = OldPlantName;
                            }
                            else
                            {
                                Util.InfoMsg("Fehleingabe", "Quell- und Zielname sind gleich",
                                    System.Windows.Forms.MessageBoxButtons.OK);
                                return;
                            }
                        }
                    }
                    else
                    {
                        // The first selected element's ElId is looked up to find its system name,
                        // which goes into FnValue after the user confirms. If the element is
                        // missing from ReverseElementIdDict, or no abbreviation is chosen, FnValue
                        // stays unset and the rename is sent without it. EnValue is never set in
                        // this branch.
                        if (ManagePosNumbers.ReverseElementIdDict.ContainsKey(App.SelectedPlantElements.First().ElId)
                            && FormsWindow.PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem != null)
                        {
                            string plantName = ManagePosNumbers.ReverseElementIdDict[App.SelectedPlantElements.First().ElId].SystemName;
                            string systemName = @"Soll der Anlagename der Elemente mit dem Systemnamen '" + plantName + "' geändert werden?";
                            if (Util.InfoMsg("Anlagename erstellen/ändern", systemName,
                                        System.Windows.Forms.MessageBoxButtons.YesNo) == System.Windows.Forms.DialogResult.No)
                                return;

                            exchangeRequest.FnValue = plantName;
                        }
                        exchangeRequest.ReqId = RequestId.ChangePlantName;
                        exchangeRequest.DnValue = ComboBox_newOrChangedNames.Text;
                    }

                    // The rows selected in the main form's system-name grid go along as SelListe
                    // only for the abbreviation scope with an abbreviation chosen. If the cast
                    // throws, the exception is logged and no request is sent.
                    if (RadioButton_onlySysAbbrev.IsChecked.Value == true && FormsWindow.PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem != null)
                        exchangeRequest.SelListe = (IList<object>)FormsWindow.PosNumbersForm.DataGrid_systemNames.SelectedItems;


                    MakeRequest(exchangeRequest);
                    FormsWindow.PosNumbersForm.ComboBox_selectPlant.ItemsSource = null;

                }
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
            }
            finally
            {
                RadioButton_wholePlant.IsEnabled = true;
                RadioButton_onlySysAbbrev.IsEnabled = true;
                // These eight main-form controls are re-enabled on every exit path, including
                // empty input, a declined confirmation and errors.
                List<PosNumberDlgControls> dlgControlList = new List<PosNumberDlgControls>();
                dlgControlList.Add(PosNumberDlgControls.Button_close);
                dlgControlList.Add(PosNumberDlgControls.Button_changePlant);
                dlgControlList.Add(PosNumberDlgControls.Button_deletePlant);
                dlgControlList.Add(PosNumberDlgControls.Button_selectPlant);
                dlgControlList.Add(PosNumberDlgControls.ComboBox_selectPlant);
                dlgControlList.Add(PosNumberDlgControls.Button_deletePosNumbers);
                dlgControlList.Add(PosNumberDlgControls.Button_selectPosNumbers);
                dlgControlList.Add(PosNumberDlgControls.Button_posNrUpdate);
                App.MyForm.enableFormControls(dlgControlList);
                FormsWindow.Close();
            }
        }

        /// <summary>
        /// Reloads the old-name list from ElementIdsMainDict after a change. With no elements
        /// selected, the first name is selected. With elements selected, the new-name box reselects
        /// NewPlantName, which holds the name last taken from the box.
        /// </summary>
        public void setItemsSource()
        {
            var nameList = ManagePosNumbers.ElementIdsMainDict.Keys.ToList();
            nameList.Sort();
            ComboBox_oldPlantNames.ItemsSource = nameList;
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
        /// The request is stored in the handler and then the external event is raised, so Revit
        /// runs the handler later and this method returns before the change is made. If Handler is
        /// null the request is dropped without any message.
        /// </summary>
        public void MakeRequest(ExchangeRequest request)
        {
            if (FormsWindow.Handler != null)
            {
                FormsWindow.Handler.Request.MakeXRequest(request);
                FormsWindow.ExEvent.Raise();
            }
        }

        /// <summary>
        /// An exception from a resource lookup is logged, and the controls after it in this list
        /// keep their XAML text.
        /// </summary>
        internal void Localize()
        {
            try
            {
                GroupBox_changingRegion.Header = VelvaTro.changingRegion;
                RadioButton_wholePlant.Content = VelvaTro.wholePlant;
                Button_cancel.Content = VelvaTro.buttonCancel;
                RadioButton_onlySysAbbrev.Content = VelvaTro.onlySysAbbrev;
                Label_oldPlantNames.Content = VelvaTro.oldPlantName;
                Label_newName.Content = VelvaTro.newPlantName;
                Button_cancel.Content = VelvaTro.buttonCancel;
                Button_changePlantName.Content = VelvaTro.changePlantName;
            }
            catch (Exception ex)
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
    }
}
