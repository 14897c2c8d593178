/*
 * Runs a single-instance WPF window inside Revit that lists the plants found in
 * ManagePosNumbers.ElementIdsMainDict, the system abbreviations of the chosen plant, and the
 * system names and position numbers stored under that plant and abbreviation. The two combo boxes
 * drive the view: a plant change rebuilds the abbreviation list, an abbreviation change refills
 * both grids, and updateDialog rebuilds both lists with the selection handlers detached, then
 * refills once through FillSystemAbrrevComboBox. Model actions are packed into ExchangeRequest
 * objects that MakeRequest hands to the RequestHandler before raising the ExternalEvent. While a
 * child form or a highlight request is active, the mapped controls are locked by
 * disableFormControls and later reopened by EnableFormControls or RestoreFormControls, which share
 * the previousEnabled record and the formControlsDisabled flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

using System.Windows.Input;
using System.Reflection;
using Autodesk.Revit.UI;
using VelvaTro_Utils;

using Settings = PositionNumbers.Properties.Settings;
using Util = VelvaTro_Utils.Util;

using Autodesk.Revit.DB;
using System.Diagnostics;
using System.Windows.Forms;
using System.ComponentModel;

namespace PositionNumbers
{
    /// <summary>
    /// Interaktionslogik für PosNumbers.xaml
    /// </summary>
    public partial class PosNumbers : Window
    {
        public UIApplication UiApp { get; }

        /// <summary>
        /// MakeRequest stores requests in this handler, and it is passed on, together with ExEvent,
        /// to the PlantNamesChange and PosNumberSet forms opened from this window.
        /// </summary>
        public RequestHandler Handler { get; }

        public ExternalEvent ExEvent { get; }

        /// <summary>
        /// Set only when the create-position-numbers button opens its form, so SetTextBox_PosNumber
        /// depends on that button having been used first.
        /// </summary>
        private PosNumberSet posNumberSetForm;
        private PlantNamesChange plantNamesChange;

        /// <summary>
        /// True from the first Instance call until Window_Closing clears the static field.
        /// </summary>
        public static bool IsInstance
        {
            get { return (instance != null); }
        }

        private static PosNumbers instance;
        
        /// <summary>
        /// The arguments are used only when no window exists yet; later calls get the existing
        /// window and ignore them. The constructor is private, so this is the only way to create
        /// the window.
        /// </summary>
        public static PosNumbers Instance(UIApplication uiapp, ExternalEvent exEvent, RequestHandler handler)
        {
            if (instance == null)
            {
                instance = new PosNumbers(uiapp, exEvent, handler);
            }
            return instance;
        }

        /// <summary>
        /// log4net object
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(PosNumbers));

        private static readonly string m_addInPath = typeof(App).Assembly.Location;

        /// <summary>
        /// Only the ten controls added in the constructor take part in locking and restoring; the
        /// abbreviation combo box, the two check boxes and the system-names grid are not in this
        /// map and keep their state.
        /// </summary>
        private readonly Dictionary<PosNumberDlgControls, System.Windows.Controls.Control> FormControls =
            new Dictionary<PosNumberDlgControls, System.Windows.Controls.Control>();

        /// <summary>
        /// Keys of the mapped controls that were enabled when the current lock began;
        /// RestoreFormControls enables exactly these.
        /// </summary>
        private readonly List<PosNumberDlgControls> previousEnabled = new List<PosNumberDlgControls>();

        /// <summary>
        /// True from disableFormControls until EnableFormControls or RestoreFormControls runs;
        /// while true, further disable calls do not overwrite previousEnabled.
        /// </summary>
        private bool formControlsDisabled;

        private PosNumbers(UIApplication uiapp, ExternalEvent exEvent, RequestHandler handler)
        {
            // The UI culture is set before InitializeComponent and Localize, because resource
            // strings are looked up for the current UI culture and would otherwise come in the
            // thread's previous language.
            System.Threading.Thread.CurrentThread.CurrentUICulture = PositionNumbers.Data.Language;

            UiApp = uiapp;
            Handler = handler;
            ExEvent = exEvent;
            InitializeComponent();
            Localize();
            // Any exception during setup is only traced; the window still opens, with whatever was
            // filled up to that point.
            try
            {
                FormControls.Add(PosNumberDlgControls.ComboBox_selectPlant, ComboBox_selectPlant);
                FormControls.Add(PosNumberDlgControls.Button_close, Button_close);
                FormControls.Add(PosNumberDlgControls.Button_changePlant, Button_changePlant);
                FormControls.Add(PosNumberDlgControls.Button_deletePlant, Button_deletePlant);
                FormControls.Add(PosNumberDlgControls.Button_selectPlant, Button_selectPlant);
                FormControls.Add(PosNumberDlgControls.Button_createPosNumbers, Button_createPosNumbers);
                FormControls.Add(PosNumberDlgControls.Button_deletePosNumbers, Button_deletePosNumbers);
                FormControls.Add(PosNumberDlgControls.Button_selectPosNumbers, Button_selectPosNumbers);
                FormControls.Add(PosNumberDlgControls.Button_posNrUpdate, Button_posNrUpdate);
                FormControls.Add(PosNumberDlgControls.DataGrid_posNumbers, DataGrid_posNumbers);

                TextBlock_message.Text = string.Empty;
                TextBlock_message.Background = new SolidColorBrush(System.Windows.Media.Colors.Snow);

                // These two calls add the grid columns and the mouse-over tooltip triggers; they
                // run only here, as each call would add another column.
                FillSystemNamesDataGrid();
                FillPosNumbersDataGrid();

                // With no plant data the combo boxes stay empty and the selection handlers are not
                // attached here; updateDialog attaches them later in its finally block.
                if (ManagePosNumbers.ElementIdsMainDict.Any())
                {
                    List<string> l1 = new List<string>();
                    foreach (string s in ManagePosNumbers.ElementIdsMainDict.Keys)
                    {
                        l1.Add(s);
                    }

                    l1.Sort();

                    ComboBox_selectPlant.ItemsSource = l1;

                    // Only selected elements known to ReverseElementIdDict contribute; unknown
                    // elements are skipped, so an all-unknown selection leaves both sets empty.
                    HashSet<string> planTNames = new HashSet<string>();
                    HashSet<string> systemAbbrevs = new HashSet<string>();
                    foreach (App.SelectedElement el in App.SelectedPlantElements)
                    {
                        if (ManagePosNumbers.ReverseElementIdDict.ContainsKey(el.ElId))
                        {
                            ManagePosNumbers.ElementIdItem item = ManagePosNumbers.ReverseElementIdDict[el.ElId];
                            planTNames.Add(item.PlantName);
                            systemAbbrevs.Add(item.SystemAbbrev);
                        }
                    }

                    ComboBox_selectPlant.SelectedIndex = 0;
                    ComboBox_selectAbbreviation.SelectedIndex = 0;

                    // Example: selected elements from plants "A" and "B" give two plant names, the
                    // message is shown and the plant combo box stays on its first sorted entry.
                    if (App.SelectedPlantElements.Any())
                    {
                        if (!planTNames.Any())
                        {
                            DisplayMessage(
                                "Die Elemente der Auswahl besitzen keinen Anlagenamen. Das Formular kann deshalb nicht auf eine bestimmte Anlage eingestellt werden.");
                        }
                        else if (planTNames.Count > 1)
                        {
                            DisplayMessage(
                                "Die Elemente der Auswahl sind verschiedenen Anlagen zugeordnet. Das Formular kann deshalb nicht auf eine bestimmte Anlage eingestellt werden.");
                        }
                        else
                        {
                            // Reached only when every known selected element names the same plant,
                            // so that plant is preselected.
                            ComboBox_selectPlant.SelectedValue = planTNames.First();

                            if (systemAbbrevs.Count > 1)
                            {
                                DisplayMessage(
                                    "Die Elemente der Auswahl sind verschiedenen Systemen zugeordnet. Das Formular kann deshalb nicht auf ein bestimmtes System eingestellt werden.");
                            }
                            else
                            {
                                ComboBox_selectAbbreviation.SelectedValue = systemAbbrevs.First();
                            }
                        }
                    }

                    // Read back after preselection, as it is either the first sorted plant or the
                    // one shared by the selection.
                    var selectedPlant = ComboBox_selectPlant.SelectedItem?.ToString();

                    if (selectedPlant != null && selectedPlant != String.Empty)
                    {
                        l1 = new List<string>();

                        // The plant came from the key list filled above, so this lookup finds it.
                        foreach (var s in ManagePosNumbers.ElementIdsMainDict[selectedPlant].Keys)
                        {
                            l1.Add(s);
                        }

                        l1.Sort();

                        ComboBox_selectAbbreviation.ItemsSource = l1;
                        // An abbreviation is preselected only when every selected element shares
                        // one that this plant has; otherwise the first abbreviation in sorted
                        // order is used.
                        if (!systemAbbrevs.Any() || systemAbbrevs.Count > 1 || !l1.Contains(systemAbbrevs.First()))
                        {
                            ComboBox_selectAbbreviation.SelectedIndex = 0;
                        }
                        else
                        {
                            ComboBox_selectAbbreviation.SelectedValue = systemAbbrevs.First();
                        }

                        // Needs the plant to have at least one abbreviation; with an empty list
                        // SelectedItem is null and setup ends in the catch block, leaving the
                        // handlers below unattached.
                        var sysAbbrev = ComboBox_selectAbbreviation.SelectedItem.ToString();
                        Button_selectPlant.ToolTip =
                            $"In der Anlage '{selectedPlant}' werden die Elemente des System mit der Abkürzung '{sysAbbrev}' hervorgehoben.";
                        Button_deletePlant.ToolTip =
                            $"Die Anlagenamen '{selectedPlant}' der Elemente im System mit der Abkürzung '{sysAbbrev}' werden gelöscht.";

                        // The tooltip wording depends on whether any selected element has a known
                        // plant, not on which plant is shown.
                        Button_deletePosNumbers.ToolTip = planTNames.Any()
                            ? "Es werden nur die Positionsnummern der ausgewählten Elemente gelöscht"
                            : $"Es werden alle Positionsnummern der Anlage {selectedPlant}:{sysAbbrev} gelöscht";

                        FillSystemNamesDataGridData(sysAbbrev);
                        FillPosNumbersDataGridData(sysAbbrev);
                    }

                    // The handlers are attached only after the preselection above, so setting
                    // SelectedIndex and SelectedValue here does not refill the grids a second
                    // time.
                    ComboBox_selectAbbreviation.SelectionChanged += ComboBox_SelectAbbreviation_SelectionChanged;

                    ComboBox_selectPlant.SelectionChanged += ComboBox_SelectPlant_SelectionChanged;
                }
                
               
            }
            catch (Exception e)
            {
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Public so that code outside the window can write to the message line; ClearMessage
        /// empties it again.
        /// </summary>
        public void DisplayMessage(string msg)
        {
            TextBlock_message.Text = msg;
        }

        public void ClearMessage()
        {
            TextBlock_message.Text = string.Empty;
        }

        /// <summary>
        /// With sysAbbrev null the abbreviation list is rebuilt for the plant and reset to its
        /// first entry; with a value, the list set by the caller is kept. The grids are refilled in
        /// finally, also after an exception; with no abbreviation selected they keep their rows.
        /// </summary>
        private void FillSystemAbrrevComboBox(string plantName, string sysAbbrev = null)
        {
            try
            {
                if (plantName != null && plantName != String.Empty)
                {
                    if (sysAbbrev == null)
                    {
                        // The abbreviations are the second-level keys of the plant, sorted so
                        // index 0 is the first in ordinal-culture string order used by List.Sort.
                        List<string> l1 = ManagePosNumbers.ElementIdsMainDict[plantName].Keys.ToList();
                        l1.Sort();
                        ComboBox_selectAbbreviation.ItemsSource = l1;
                        ComboBox_selectAbbreviation.SelectedIndex = 0;
                    }

                    // Only the first selected element decides whether the selection belongs to
                    // this plant; the other selected elements are not checked for their plant.
                    if (App.SelectedPlantElements.Any() 
                        && ManagePosNumbers.ReverseElementIdDict.ContainsKey(App.SelectedPlantElements.First().ElId)
                        && ManagePosNumbers.ReverseElementIdDict[App.SelectedPlantElements.First().ElId].PlantName != null
                        && ManagePosNumbers.ReverseElementIdDict[App.SelectedPlantElements.First().ElId].PlantName.Equals(plantName))
                    {
                        HashSet<string> systemAbrevs = new HashSet<string>();

                        foreach (App.SelectedElement selEl in App.SelectedPlantElements)
                        {
                            // Every selected element must be a key of ReverseElementIdDict here; a
                            // missing one throws, the exception is traced, and the finally block
                            // still refills the grids.
                            ManagePosNumbers.ElementIdItem item =
                                ManagePosNumbers.ReverseElementIdDict[selEl.ElId];

                            systemAbrevs.Add(item.SystemAbbrev);
                        }

                        // A single shared abbreviation is preselected only when the caller gave
                        // none; a caller-given abbreviation keeps its place.
                        if (systemAbrevs.Any() && systemAbrevs.Count == 1 && sysAbbrev == null)
                        {
                            ComboBox_selectAbbreviation.SelectedValue = systemAbrevs.First();
                        }

                    }
                }
                // Returning inside try still runs the finally block, so the grids are refilled on
                // every path with a non-empty plant name.
                return;
            }
            catch (Exception e)
            {
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
            }
            finally
            {
                if (plantName != null && plantName != String.Empty)
                {
                    FillSystemNamesDataGridData(ComboBox_selectAbbreviation.SelectedValue?.ToString());
                    FillPosNumbersDataGridData(ComboBox_selectAbbreviation.SelectedValue?.ToString());
                }
            }
        }

        /// <summary>
        /// Builds the single column bound to ItemName and a row trigger that shows each row's
        /// Tooltip property on mouse-over; it depends on the grid's RowStyle being non-null, or the
        /// trigger add throws and is traced.
        /// </summary>
        private void FillSystemNamesDataGrid()
        {
            try
            {
                DataGrid_systemNames.HeadersVisibility = DataGridHeadersVisibility.Column;
                DataGridTextColumn posNrTextColumn = new DataGridTextColumn()
                {
                    CanUserResize = false,
                    CanUserReorder = false,
                    Header = PositionNumbers.Resources.VelvaTro.SystemNames,
                    Width = 120,
                    Binding = new System.Windows.Data.Binding("ItemName")
                };
                DataGrid_systemNames.Columns.Add(posNrTextColumn);

                Trigger trig = new Trigger { Property = UIElement.IsMouseOverProperty, Value = true };
                trig.Setters.Add(new Setter(ToolTipProperty, new System.Windows.Data.Binding("Tooltip")));
                DataGrid_systemNames.RowStyle.Triggers.Add(trig);

                // With single selection the plant requests built from this grid carry at most one
                // system name.
                DataGrid_systemNames.SelectionMode = DataGridSelectionMode.Single;

                // During construction the plant combo box has no items yet, so SelectedValue is
                // null and this branch does not run.
                if (ComboBox_selectPlant.SelectedValue != null)
                {
                    var selAbbrevItem = ComboBox_selectAbbreviation.SelectedItem.ToString();

                    if (selAbbrevItem == null || selAbbrevItem == string.Empty)
                    {
                        DataGrid_posNumbers.Items.Clear();
                    }
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Fills one row per system name stored under the current plant and the given abbreviation.
        /// A name that ReverseSystemNameDict lists more than once is marked Multiple; for example a
        /// count of 3 is formatted into the tooltip with SystemNameTooltipFormat.
        /// </summary>
        private void FillSystemNamesDataGridData(string selectedAbbrevItem)
        {
            try
            {
                var selPlantItem = ComboBox_selectPlant.SelectedItem as string;

                // The lookup runs before the clear, so an unknown or null plant or abbreviation
                // throws into the catch and the grid keeps its earlier rows.
                var systemNameDict = ManagePosNumbers.ElementIdsMainDict[selPlantItem][selectedAbbrevItem];

                DataGrid_systemNames.Items.Clear();

                // An empty abbreviation leaves the grid empty after the clear.
                if (selectedAbbrevItem != string.Empty)
                {
                    foreach (var key in systemNameDict.Keys)
                    {
                        SystemNameDataItem sysNameDataItem = new SystemNameDataItem(key);
                        
                        if (ManagePosNumbers.ReverseSystemNameDict[key].Count > 1)
                        {
                            sysNameDataItem.Tooltip = string.Format(PositionNumbers.Resources.VelvaTro.SystemNameTooltipFormat, 
                                                                    ManagePosNumbers.ReverseSystemNameDict[key].Count);

                            sysNameDataItem.RowType = DataRowType.Multiple;
                        }
                        else
                        {
                            sysNameDataItem.Tooltip = null;
                        }
                        DataGrid_systemNames.Items.Add(sysNameDataItem);
                    }
                }
                DataGrid_systemNames.UnselectAllCells();
            }
            catch (Exception e)
            {
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Methode zum FUllen des DataGridViews für die gefundenen Positionsnummern
        /// </summary>
        /// 
        private void FillPosNumbersDataGrid()
        {
            try
            {
                DataGrid_posNumbers.HeadersVisibility = DataGridHeadersVisibility.Column;
                DataGridTextColumn posNrTextColumn = new DataGridTextColumn()
                {
                    CanUserResize = false,
                    CanUserReorder = false,
                    Header = PositionNumbers.Resources.VelvaTro.PositionNumbers,
                    Width = 120,
                    Binding = new System.Windows.Data.Binding("PositionNumber")
                };
                DataGrid_posNumbers.Columns.Add(posNrTextColumn);

                Trigger trig = new Trigger { Property = UIElement.IsMouseOverProperty, Value = true };
                trig.Setters.Add(new Setter(ToolTipProperty, new System.Windows.Data.Binding("Tooltip")));
                DataGrid_posNumbers.RowStyle.Triggers.Add(trig);

                if (ComboBox_selectPlant.SelectedValue != null)
                {
                    var selAbbrevItem = ComboBox_selectAbbreviation.SelectedItem.ToString();

                    if (selAbbrevItem == null || selAbbrevItem == string.Empty)
                    {
                        DataGrid_posNumbers.Items.Clear();
                    }
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Public refill for the position-number grid; it does nothing while no abbreviation is
        /// selected.
        /// </summary>
        public void UpdatePosNumbersDataGridData()
        {
            if (ComboBox_selectAbbreviation.SelectedItem?.ToString() != null)
            {
                this.FillPosNumbersDataGridData(ComboBox_selectAbbreviation.SelectedItem.ToString());
            }
        }

        /// <summary>
        /// Collects the non-empty position numbers of all elements under the current plant and
        /// abbreviation, sorts them with PosNrComparer, and groups runs of consecutive whole
        /// numbers into one row through AddPosNumber. A number that PosNumbersDict holds for more
        /// than one element gets a row of its own marked Multiple.
        /// </summary>
        private void FillPosNumbersDataGridData(string selectedSystemAbbrev)
        {
            try
            {
                var selPlantItem = ComboBox_selectPlant.SelectedItem as string;

                // As with the system names, this lookup precedes the clear, so an unknown plant or
                // abbreviation leaves the old rows in place.
                var ssd = ManagePosNumbers.ElementIdsMainDict[selPlantItem][selectedSystemAbbrev];

                DataGrid_posNumbers.Items.Clear();
                if (ManagePosNumbers.ElementIdsMainDict.Any() 
                    && ManagePosNumbers.ElementIdsMainDict.ContainsKey(selPlantItem)
                    && ManagePosNumbers.ElementIdsMainDict[selPlantItem].Any())
                {
                    // The comparer decides both the order and the identity of entries: two strings
                    // of the same value, such as "5" and "5.0", count as one position number and
                    // only the first one added is kept.
                    var posNrSet = new SortedSet<string>(new PosNrComparer());

                    foreach (string key in ManagePosNumbers.ElementIdsMainDict[selPlantItem][selectedSystemAbbrev].Keys.ToList())
                    {
                        var eIds = ManagePosNumbers.ElementIdsMainDict[selPlantItem][selectedSystemAbbrev][key];

                        foreach (ManagePosNumbers.ElementIdItem item in ManagePosNumbers.ElementIdsMainDict[selPlantItem][selectedSystemAbbrev][key])
                        {
                            if(item.PosNumber != null && item.PosNumber != String.Empty)
                                posNrSet.Add(item.PosNumber);
                        }
                    }

                    // Int32.MinValue as the start keeps the first difference away from 1 for any
                    // non-negative number, so the first number always opens a new row.
                    int lastVal = Int32.MinValue;
                    PosNumberDataItem lastItem = null;
                    DataRowType rowType = DataRowType.Default;

                    // The PosNumbersDict lookups below use the combo box's current abbreviation;
                    // every collected number is expected to be a key there, otherwise the lookup
                    // throws and the grid stays partly filled.
                    var selSysName = ComboBox_selectAbbreviation.SelectedItem as string;

                    foreach (var posNr in posNrSet)
                    {
                        // Strings that Int32.TryParse rejects, such as "12.5" or plain text, count
                        // as 0 for the run test.
                        Int32.TryParse(posNr, out int val);

                      
                        // Example: if "4" belongs to two elements, it gets its own Multiple row,
                        // and because rowType is then Multiple, a following "5" starts a new row
                        // even though 5 − 4 is 1.
                        if (ManagePosNumbers.PosNumbersDict[selPlantItem][selSysName].ContainsKey(posNr)
                            && ManagePosNumbers.PosNumbersDict[selPlantItem][selSysName][posNr].Count > 1)
                        {
                            lastItem = new PosNumberDataItem(posNr, ManagePosNumbers.PosNumbersDict[selPlantItem][selSysName][posNr])
                            {
                                Tooltip =
                                    String.Format(PositionNumbers.Resources.VelvaTro.PosNrTooltipFormat,
                                        ManagePosNumbers.PosNumbersDict[selPlantItem][selSysName][posNr].Count)
                            };

                            lastItem.RowType = DataRowType.Multiple;
                            rowType = DataRowType.Multiple;
                            DataGrid_posNumbers.Items.Add(lastItem);
                        }
                        else if(val - lastVal == 1 && rowType != DataRowType.Multiple)
                        {
                            rowType = DataRowType.Default;
                            // The last grid row is the one the run started, so the number is
                            // appended there and its tooltip is dropped.
                            lastItem = DataGrid_posNumbers.Items.GetItemAt(DataGrid_posNumbers.Items.Count - 1) as PosNumberDataItem;

                            lastItem.Tooltip = null;

                            lastItem.AddPosNumber(posNr, ManagePosNumbers.PosNumbersDict[selPlantItem][selSysName][posNr]);
                        }
                        else 
                        {
                            rowType = DataRowType.Default;
                            lastItem = new PosNumberDataItem(posNr, ManagePosNumbers.PosNumbersDict[selPlantItem][selSysName][posNr])
                            {
                                Tooltip = null
                            };
                            DataGrid_posNumbers.Items.Add(lastItem);
                        }

                        // Updated on every path, so the next number is always compared with the
                        // one just placed.
                        lastVal = val;
                    }
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Prozedur zum Übersetzen der Dialogelemente
        /// </summary>
        internal void Localize()
        {
            try
            {
                Title = PositionNumbers.Resources.VelvaTro.Title;
                Label_plantName.Content = PositionNumbers.Resources.VelvaTro.plantName;
                Label_abbreviation.Content = PositionNumbers.Resources.VelvaTro.labelAbbrevName;
                CheckBox_showTooltip.Content = PositionNumbers.Resources.VelvaTro.showTooltip3D;
                Button_posNrUpdate.Content = PositionNumbers.Resources.VelvaTro.posNrUpdate;
                Button_close.Content = PositionNumbers.Resources.VelvaTro.close;
                GroupBox_plant.Header = PositionNumbers.Resources.VelvaTro.gbPlantName;
                Button_changePlant.Content = PositionNumbers.Resources.VelvaTro.changeModify;
                Button_deletePlant.Content = PositionNumbers.Resources.VelvaTro.deletePlant;
                Button_selectPlant.Content = PositionNumbers.Resources.VelvaTro.selectPlant;
                GroupBox_posNumbers.Header = PositionNumbers.Resources.VelvaTro.gbPosNumbers;
                Button_createPosNumbers.Content = PositionNumbers.Resources.VelvaTro.changeModify;
                Button_deletePosNumbers.Content = PositionNumbers.Resources.VelvaTro.deletePosNumbers;
                Button_selectPosNumbers.Content = PositionNumbers.Resources.VelvaTro.selectPosNumbers;
                CheckBox_autoUpdate.Content = PositionNumbers.Resources.VelvaTro.autoUpdate;
            }
            catch (Exception e)
            {
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Behandlung des Events "Schliessen des Dialogs"
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            try
            {
                ExchangeRequest exReq = new ExchangeRequest { ReqId = RequestId.CloseTooltipForm };

                // Clearing the static field first lets the next Instance call build a new window;
                // the close itself is not cancelled.
                instance = null;

                // The tooltip form is asked to close together with this window.
                this.MakeRequest(exReq);
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Behandlung des Events "Dialog schliessen"
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_close_Click(object sender, RoutedEventArgs e)
        {
            
            // Close raises Window_Closing, which clears the singleton and sends the close request
            // for the tooltip form.
            this.Close();
        }

        /// <summary>
        /// Behandlung des Events "Anlagename ändern/setzen"
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        
        private void Button_ChangePlant_Click(object sender, RoutedEventArgs e)
        {
            // The mapped controls are locked before the child form opens; nothing in this method
            // enables them again, and the window offers RestoreFormControls and EnableFormControls
            // for that.
            disableFormControls();

            plantNamesChange = PlantNamesChange.Instance(this, ExEvent, Handler);
            plantNamesChange.Show();
        }
        /// <summary>
        /// Behandlung des Events "Anlagename Lösche"
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_DeletePlant_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The system-names grid allows single selection, so this list holds zero or one
                // row.
                System.Collections.IList items = DataGrid_systemNames.SelectedItems;

                // With no abbreviation selected this throws, the exception is traced and no
                // request is sent.
                var selSystemAbbrev = ComboBox_selectAbbreviation.SelectedItem.ToString();
                
                ExchangeRequest exReq = new ExchangeRequest() {ReqId = RequestId.DeletePlantParameterValues, 
                                                            DnValue = ComboBox_selectPlant.Text,
                                                            SelListe = items.Cast<object>().ToList(), 
                                                            EnValue = selSystemAbbrev
                                                                                                                    };
                var user_request = Util.InfoMsg("Anlagename löschen", 
                                                "Soll der Anlagename der Elemente mit dem Anlagenamen '" +
                                                exReq.DnValue + "' glöscht werden?", MessageBoxButtons.YesNo);
                // Any answer other than No lets the request go through.
                if (user_request == System.Windows.Forms.DialogResult.No)
                {
                    return;
                }

                this.MakeRequest(exReq);
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Behandlung des Events "Anlage in Zeichnung wählen"
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_SelectPlant_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The plant is taken from the combo box text, and the chosen system-name row, if
                // any, goes along in SelListe.
                ExchangeRequest exReq = new ExchangeRequest() { ReqId = RequestId.HighlitePlantElements, DnValue = ComboBox_selectPlant.Text };
                var list = DataGrid_systemNames.SelectedItems;
                exReq.SelListe = list.Cast<object>().ToList();
                this.MakeRequest(exReq);
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
            }
        }
        
        /// <summary>
        /// Behandlung des Events "Positionsnummer setzen/ändern"
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void button_CreatePosNumbers_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Refuses to open the form while any selected element lacks a plant.
                if (App.NoPlantElIds.Any())
                {
                    Util.InfoMsg("Positionsnummer setzen",
                        "Es gibt Elemente in der Auswahl, die keiner Anlage zugeordnet sind.",
                        "Der Anlagename muß bei allen gewählten Elementen gesetzt sein.");
                    return;
                }

                // Example: two different plant names in App.PlantNames stop here with a message.
                if (App.PlantNames.Any() && App.PlantNames.Count > 1)
                {
                    Util.InfoMsg("Positionsnummer setzen", "Es gibt Elemente aus verschiedenen Anlagen in der Auswahl.",
                        "Der Anlagename muß bei allen gewählten Elementen gleich sein.");
                    return;
                }

                // The form is shown first and the mapped controls are locked after it.
                posNumberSetForm = PosNumberSet.Instance(this, ExEvent, Handler);
                    
                posNumberSetForm.Show();
                disableFormControls();
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Behandlung des Events "Positionsnummern aus gewählten Elementen löschen"
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_DeletePosNumbers_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Text is read instead of SelectedItem; for a combo box with nothing selected it
                // is empty, so empty strings are sent.
                ExchangeRequest exReq = new ExchangeRequest() {ReqId = RequestId.DeletePosNumbers, 
                                                                DnValue =  ComboBox_selectPlant.Text, 
                                                                EnValue = this.ComboBox_selectAbbreviation.Text                                                                                                 };
                this.MakeRequest(exReq);
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Behandlung des Events "gewählte Positionsnummer in Zeichnung anzeigen"
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_SelectPosNumbers_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Each selected row may stand for a whole run of position numbers grouped by
                // FillPosNumbersDataGridData.
                ExchangeRequest exReq = new ExchangeRequest() { ReqId = RequestId.HighlightPosNrElements};
                var list = DataGrid_posNumbers.SelectedItems;
                exReq.SelListe = list.Cast<object>().ToList();
                if (exReq.SelListe.Any())
                {
                    // Everything mapped is locked, then seven controls are reopened; the
                    // change-plant and create buttons and the position-number grid stay disabled,
                    // which keeps the grid's selection fixed while the request runs.
                    disableFormControls();
                    List<PosNumberDlgControls> enableCtrlsDict = new List<PosNumberDlgControls>();

                    enableCtrlsDict.Add(PosNumberDlgControls.Button_close);
                    enableCtrlsDict.Add(PosNumberDlgControls.Button_deletePlant);
                    enableCtrlsDict.Add(PosNumberDlgControls.Button_selectPlant);
                    enableCtrlsDict.Add(PosNumberDlgControls.ComboBox_selectPlant);
                    enableCtrlsDict.Add(PosNumberDlgControls.Button_deletePosNumbers);
                    enableCtrlsDict.Add(PosNumberDlgControls.Button_selectPosNumbers);
                    enableCtrlsDict.Add(PosNumberDlgControls.Button_posNrUpdate);
                    EnableFormControls(enableCtrlsDict);
                    // The lock lasts until the next enable or restore, so a second click keeps
                    // the record of the first.
                    formControlsDisabled = true;
                    this.MakeRequest(exReq);
                }
                else
                {
                    // With no row selected nothing is locked and no request is sent.
                    System.Windows.Forms.MessageBox.Show("Es wurde kein Elemente in der Liste gewählt.", "Elemente in Liste wählen");
                }
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
            }
        }

        private void DataGrid_PosNumbers_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The highlight button is usable only while at least one position-number row is
            // selected.
            if (DataGrid_posNumbers.SelectedItems.Count > 0)
            {
                Button_selectPosNumbers.IsEnabled = true;
            }
            else
            {
                Button_selectPosNumbers.IsEnabled = false;
            }
        }

        private void ComboBox_SelectPlant_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The ItemsSource and SelectedItem checks skip the change raised when the list is
            // cleared or replaced, for example when the update button sets ItemsSource to null.
            if (sender is System.Windows.Controls.ComboBox comboBox && comboBox.ItemsSource != null && comboBox.SelectedItem != null)
            {
                var selPlantItem = comboBox.SelectedItem.ToString();
                if (selPlantItem != null && selPlantItem != String.Empty)
                {
                    // No abbreviation is passed, so the abbreviation list is rebuilt for the new
                    // plant and reset to its first entry.
                    FillSystemAbrrevComboBox(selPlantItem);
                }
            }
        }

        private void Button_PosNrUpdate_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ExchangeRequest exReq = new ExchangeRequest() {ReqId = RequestId.RefreshDialog };
                // ExternalEvent.Raise only queues the request, so clearing the plant list below
                // happens before the request is handled.
                this.MakeRequest(exReq);
                // Setting ItemsSource to null fires the plant SelectionChanged handler, which
                // ignores it because ItemsSource is then null.
                ComboBox_selectPlant.ItemsSource = null;
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Rebuilds both combo boxes from ManagePosNumbers and aligns them with the current
        /// selection. A given plantName or sysAbbrev takes priority over what the selection
        /// implies. Example: with no arguments and plants "B" and "A", the list becomes "A", "B",
        /// "A" is chosen, the first abbreviation of "A" is stored in sysAbbrev, and the final
        /// FillSystemAbrrevComboBox call keeps the list and only refills the grids.
        /// </summary>
        public void updateDialog(string plantName = null, string sysAbbrev = null)
        {
            try
            {
                bool plantGiven = plantName != null;
                bool abbrevGiven = sysAbbrev != null;
                // The handlers are detached so the list and selection changes below do not trigger
                // refills; the finally block reattaches them on every path.
                ComboBox_selectAbbreviation.SelectionChanged -= ComboBox_SelectAbbreviation_SelectionChanged;
                ComboBox_selectPlant.SelectionChanged -= ComboBox_SelectPlant_SelectionChanged;

                List<string> l1 = ManagePosNumbers.ElementIdsMainDict.Keys.ToList();

                if (!l1.Any())
                {
                    // With no plants the method ends here, but the finally block still runs; with
                    // plantName still null, FillSystemAbrrevComboBox does nothing.
                    return;
                }

                l1.Sort();

                ComboBox_selectPlant.ItemsSource = l1;

                if (plantName != null)
                    ComboBox_selectPlant.SelectedValue = plantName;
                else
                {
                    ComboBox_selectPlant.SelectedIndex = 0;
                    plantName = ComboBox_selectPlant.SelectedItem.ToString();
                }


                List<string> l2 = ManagePosNumbers.ElementIdsMainDict[ComboBox_selectPlant.SelectedItem.ToString()].Keys.ToList();

                l2.Sort();
                ComboBox_selectAbbreviation.ItemsSource = l2;

                if (sysAbbrev != null)
                    ComboBox_selectAbbreviation.SelectedValue = sysAbbrev;
                else
                {
                    ComboBox_selectAbbreviation.SelectedIndex = 0;
                    sysAbbrev = ComboBox_selectAbbreviation.SelectedItem.ToString();
                }


                if (App.SelectedPlantElements.Any())
                {
                    HashSet<string> planTNames = new HashSet<string>();
                    HashSet<string> systemAbbrevs = new HashSet<string>();
                    foreach (App.SelectedElement el in App.SelectedPlantElements)
                    {
                        // Unlike the constructor, every selected element must be a key of
                        // ReverseElementIdDict here; an unknown one throws into the catch, leaving
                        // the message and tooltips unchanged.
                        ManagePosNumbers.ElementIdItem item = ManagePosNumbers.ReverseElementIdDict[el.ElId];

                        if (item.PlantName != null && item.PlantName != string.Empty)
                        {
                            planTNames.Add(item.PlantName);
                        }

                        systemAbbrevs.Add(item.SystemAbbrev);
                    }

                    // Elements with an empty or null plant name are not counted, so a selection
                    // without plant names lands in the message branch.
                    if (!planTNames.Any() || planTNames.Count > 1)
                    {
                        if (planTNames.Count > 1)
                        {
                            DisplayMessage(
                                "Die ausgewählten Elemente sind verschiedenen Anlagen zugeordnet. Eingabefeld [Anlagename] kann deshalb nicht auf eine bestimmte Anlage eingestellt werden.");
                        }
                        else
                        {
                            DisplayMessage(
                                "Die Elemente der Auswahl besitzen keinen Anlagenamen. Das Formular kann deshalb nicht auf eine bestimmte Anlage eingestellt werden.");
                        }
                    }
                    else
                    {
                        // Only without a caller-given plant does a single shared plant of the
                        // selection replace the one chosen above, rebuilding its abbreviation
                        // list.
                        if (!plantGiven)
                        {
                            l2 = ManagePosNumbers.ElementIdsMainDict[planTNames.First()].Keys.ToList();
                            l2.Sort();
                            ComboBox_selectPlant.SelectedValue = planTNames.First();
                            plantName = planTNames.First();
                            ComboBox_selectAbbreviation.ItemsSource = l2;
                            ComboBox_selectAbbreviation.SelectedIndex = 0;
                            if (abbrevGiven)
                                ComboBox_selectAbbreviation.SelectedValue = sysAbbrev;
                            else
                                sysAbbrev = ComboBox_selectAbbreviation.SelectedItem.ToString();
                        }

                        if (!systemAbbrevs.Any() || systemAbbrevs.Count > 1)
                        {
                            if (systemAbbrevs.Count > 1)
                            {
                                DisplayMessage(
                                    "Die ausgewählten Elemente sind verschiedenen Systemabkürzungen zugeordnet. [Systemabkürzung] kann deshalb nicht auf ein bestimmtes System eingestellt werden.");
                            }
                        }
                        else if (!abbrevGiven && l2.Contains(systemAbbrevs.First()))
                        {
                            ComboBox_selectAbbreviation.SelectedValue = systemAbbrevs.First();
                        }
                    }
                }

                Button_selectPlant.ToolTip =
                    $"In der Anlage '{ComboBox_selectPlant.SelectedItem.ToString()}' werden die Elemente des System mit der Abkürzung '{ComboBox_selectAbbreviation.SelectedItem.ToString()}' hervorgehoben.";
                Button_deletePlant.ToolTip =
                    $"Die Anlagenamen '{ComboBox_selectPlant.SelectedItem.ToString()}' der Elemente im System mit der Abkürzung '{ComboBox_selectAbbreviation.SelectedItem.ToString()}' werden gelöscht.";
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
            }
            finally
            {
                ComboBox_selectAbbreviation.SelectionChanged += ComboBox_SelectAbbreviation_SelectionChanged;
                ComboBox_selectPlant.SelectionChanged += ComboBox_SelectPlant_SelectionChanged;
                // Runs after the handlers are back, with the final plant and abbreviation; since
                // sysAbbrev is set on the normal path, the abbreviation list built here is kept.
                FillSystemAbrrevComboBox(plantName, sysAbbrev);
            }
        }

        /// <summary>
        /// Writes into the text box of the position-number form opened by the create button; before
        /// that the form field is null.
        /// </summary>
        public void SetTextBox_PosNumber(string posNr)
        {
            posNumberSetForm.TextBox_posNumber.Text = posNr;
        }


        /// <summary>
        /// Records which mapped controls were enabled and then disables them, so
        /// RestoreFormControls can bring back exactly that state. A second call before the
        /// controls are enabled or restored keeps the record of the first call.
        /// </summary>
        public void disableFormControls()
        {
            // The record is cleared only at the start of a lock, so nested calls cannot overwrite
            // it with the already disabled state.
            if (!formControlsDisabled)
            {
                previousEnabled.Clear();
            }
            foreach (KeyValuePair<PosNumberDlgControls, System.Windows.Controls.Control> control in FormControls)
            {
                // Only controls that were enabled are recorded; a control already disabled, such
                // as the highlight button with no row selected, stays disabled after
                // RestoreFormControls.
                if (control.Value.IsEnabled)
                {
                    if (!formControlsDisabled)
                    {
                        previousEnabled.Add(control.Key);
                    }
                    control.Value.IsEnabled = false;
                }
            }
            formControlsDisabled = true;
        }

        /// <summary>
        /// Ends the lock and enables only the listed controls; previousEnabled is kept, so a later
        /// RestoreFormControls still returns to the recorded state. Each key must be one of the ten
        /// mapped in the constructor, or the lookup throws.
        /// </summary>
        public void EnableFormControls(List<PosNumberDlgControls> ctrls)
        {
            formControlsDisabled = false;
            foreach (var control in ctrls)
            {
                FormControls[control].IsEnabled = true;
            }
        }

        /// <summary>
        /// Sets every mapped control to its recorded state: enabled if it was enabled when the lock
        /// began, disabled otherwise, which also disables controls reopened by EnableFormControls
        /// in the meantime.
        /// </summary>
        public void RestoreFormControls()
        {
            formControlsDisabled = false;
            foreach (KeyValuePair<PosNumberDlgControls, System.Windows.Controls.Control> control in FormControls)
            {
                if (previousEnabled.Contains(control.Key))
                {
                    control.Value.IsEnabled = true;
                }
                else
                {
                    control.Value.IsEnabled = false;
                }
            }
        }

        /// <summary>
        /// The request is stored before Raise so the handler finds it when Revit runs the external
        /// event; with no handler, the request is dropped silently.
        /// </summary>
        public void MakeRequest(ExchangeRequest request)
        {
            if (Handler != null)
            {
                Handler.Request.MakeXRequest(request);
                ExEvent.Raise();
            }
        }

        private void DataGrid_SystemNames_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (sender is System.Windows.Controls.DataGrid dataGrid && dataGrid.CurrentItem != null)
            {
                // The tooltips name the current row's system name in addition to plant and
                // abbreviation.
                SystemNameDataItem sdi = dataGrid.CurrentItem as SystemNameDataItem;
                Button_selectPlant.ToolTip =
                    $"In der Anlage '{ComboBox_selectPlant.SelectedValue}' werden die Elemente des System" +
                    $" mit der Abkürzung '{ComboBox_selectAbbreviation.SelectedValue}'" +
                    $" und dem Systemnamen '{sdi.ItemName}' hervorgehoben.";
                Button_deletePlant.ToolTip =
                    $"Die Anlagenamen '{ComboBox_selectPlant.SelectedValue}' der Elemente im System" +
                    $" mit der Abkürzung '{ComboBox_selectAbbreviation.SelectedValue}'" +
                    $" und dem Systemnamen '{sdi.ItemName}' werden gelöscht.";
                  
            }

            // The position-number grid is refilled for the whole abbreviation, not narrowed to the
            // chosen system name.
            this.FillPosNumbersDataGridData(ComboBox_selectAbbreviation.SelectedItem.ToString());
        }

        private void DataGrid_PosNumbers_MouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
        {
        }

        private void DataGrid_PosNumbers_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
        }

        /// <summary>
        /// Behandlung des Events "Tooltip anzeigen / nicht anzeigen (an / aus)"
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void CheckBoxTooltipOn_Click(object sender, RoutedEventArgs e)
        {
            var req = new ExchangeRequest();

            // IsChecked is a nullable bool, so only a checked box opens the tooltip form;
            // unchecked or indeterminate sends the close request.
            if (CheckBox_showTooltip.IsChecked == true)
                req.ReqId = RequestId.CreateTooltipForm;
            else
                req.ReqId = RequestId.CloseTooltipForm;

            try
            {
                this.MakeRequest(req);
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
            }
        }

        private void CheckBox_autoUpdate_Click(object sender, RoutedEventArgs e)
        {
            var req = new ExchangeRequest();
            // As with the tooltip box, only a checked state enables automatic updates.
            req.ReqId = CheckBox_autoUpdate.IsChecked == true
                ? RequestId.EnableAutoUpdate
                : RequestId.DisableAutoUpdate;

            try
            {
                this.MakeRequest(req);
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
            }
        }

        private void ComboBox_SelectAbbreviation_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // This handler also fires when FillSystemAbrrevComboBox replaces the list and selects
            // its first entry, so a plant change refills the grids here and again in that method's
            // finally block.
            if (sender is System.Windows.Controls.ComboBox comboBox && comboBox.ItemsSource != null && comboBox.SelectedItem != null)
            {
                var selItem = comboBox.SelectedItem.ToString();
                if (selItem != null && selItem != String.Empty)
                {
                    Button_selectPlant.ToolTip =
                        $"In der Anlage '{ComboBox_selectPlant.SelectedValue}' werden die Elemente des System" +
                        $" mit der Abkürzung '{ComboBox_selectAbbreviation.SelectedValue}' hervorgehoben.";
                    Button_deletePlant.ToolTip =
                        $"Die Anlagenamen '{ComboBox_selectPlant.SelectedValue}' der Elemente im System" +
                        $" mit der Abkürzung '{ComboBox_selectAbbreviation.SelectedValue}' werden gelöscht.";

                    FillSystemNamesDataGridData(selItem);
                    FillPosNumbersDataGridData(selItem);
                }
            }
        }

        /// <summary>
        /// Comparer for the SortedSet in FillPosNumbersDataGridData; a result of 0 makes the set
        /// keep only the first of two strings.
        /// </summary>
        public class PosNrComparer : IComparer<string>
        {
            /// <summary>
            /// Orders position numbers by value, not by text: strings that parse as
            /// invariant-culture numbers are compared by value, so "5" sorts before "12.5" and
            /// "9999" before "10000". Text that is not a number sorts after all numbers and is
            /// compared ordinally among itself.
            /// </summary>
            public int Compare(string x, string y)
            {
                // Float with AllowThousands under the invariant culture accepts signs, decimal
                // points, exponents and comma group separators, so "1,000", "1e3" and "1000" all
                // parse to 1000 and count as one position number.
                bool xNum = double.TryParse(x, System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, out double xVal);
                bool yNum = double.TryParse(y, System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, out double yVal);
                if (xNum && yNum)
                    return xVal.CompareTo(yVal);
                // A number and a text never compare equal; the number always comes first.
                if (xNum != yNum)
                    return xNum ? -1 : 1;
                // Ordinal comparison goes by character codes, so "Pump" sorts before "pump" and
                // only identical texts are equal.
                return string.CompareOrdinal(x, y);
            }
        }
    }
}
