using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using EvroTix;
using AlroZa.Resources;
using VelvaTro_Utils;
using log4net;

namespace AlroZa
{
    public partial class PosNumbers : UserControl
    {
        /// <summary>
        /// Orders position numbers by numeric value rather than by text, so "10" sorts after "9".
        /// Values that parse as numbers are compared by value. Text that is not a number sorts
        /// after all numbers and is compared ordinally among itself.
        /// </summary>
        public class PosNrComparer : System.Collections.Generic.IComparer<string>
        {
            public int Compare(string x, string y)
            {
                // Two inputs with the same numeric value, such as "3.10" and "3.1", compare
                // equal. A SortedSet using this comparer therefore keeps
                // only the first of them.
                bool xNum = double.TryParse(x, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double xVal);
                bool yNum = double.TryParse(y, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double yVal);
                // Both parse: for "10" against "9" this returns 10.CompareTo(9) = 1, so "10" sorts
                // after "9". Because AllowThousands is set, "1,000" parses as 1000 and ties with
                // "1000".
                if (xNum && yNum)
                    return xVal.CompareTo(yVal);
                // Exactly one side is numeric, so the numeric side comes first: "A" against "2"
                // returns 1 and "A" sorts after "2".
                if (xNum != yNum)
                    return xNum ? -1 : 1;
                // Neither side parses, as with "1.2.3", which has two dots. These are ordered by
                // character codes, so "1.10.1" sorts before "1.9.1" because '1' is less than '9'
                // at the third character.
                return string.CompareOrdinal(x, y);
            }
        }

        private static readonly ILog log = LogManager.GetLogger(typeof(PosNumbers));

        /// <summary>
        /// The single position-number child form. It is created again only when null or disposed,
        /// and SetTextBox_PosNumber writes into it.
        /// </summary>
        private PosNumberSetForm posNumberSetForm;

        /// <summary>
        /// The single plant-name child dialog, created again only when null or disposed.
        /// </summary>
        private PlantNamesChangeDlg plantNamesChangeDlg;

        /// <summary>
        /// Maps each lockable control to its enum key. It is filled once in the constructor, and
        /// disable, enable and restore work only on the controls listed here; enableFormControls
        /// indexes it directly, so a key that was never added throws KeyNotFoundException.
        /// </summary>
        private readonly Dictionary<PosNumberDlgControls, System.Windows.Controls.Control> FormControls = new Dictionary<PosNumberDlgControls, System.Windows.Controls.Control>();

        /// <summary>
        /// Holds the controls that were enabled at the first disableFormControls call since the
        /// controls were last enabled or restored.
        /// restoreFormControls brings back exactly this state.
        /// </summary>
        private readonly List<PosNumberDlgControls> previousEnabled = new List<PosNumberDlgControls>();

        /// <summary>
        /// True from disableFormControls until enableFormControls or restoreFormControls runs.
        /// While it is true, further disable calls leave previousEnabled unchanged.
        /// </summary>
        private bool formControlsDisabled;

        /// <summary>
        /// The hosting dialog. It supplies Handler and ExEvent to MakeRequest and to both child
        /// forms, and the close button closes it.
        /// </summary>
        public PosNumbersDlg FormsWindow { get; set; }

        // the UserControl Constructor
        public PosNumbers(PosNumbersDlg form)
        {
            // set the UI language from the main add-in
            Thread.CurrentThread.CurrentUICulture = Data.Language;
            // initialise the form
            InitializeComponent();
            // localise the form content
            Localize();

            // main list of plantname items
            List<string> plantNameItems;

            // All setup runs in one try. An exception is only traced, leaving the control partly
            // set up, for example with no SelectionChanged handlers attached, because those are
            // added at the end of the try.
            try
            {
                // fill the  formControls with all controls
                FormControls.Add(PosNumberDlgControls.ComboBox_selectPlant, ComboBox_selectPlant);
                // ComboBox_selectAbbreviation, the system-names grid and the check boxes are not
                // registered, so locking and restoring never change their enabled state.
                FormControls.Add(PosNumberDlgControls.Button_close, Button_close);
                FormControls.Add(PosNumberDlgControls.Button_changePlant, Button_changePlant);
                FormControls.Add(PosNumberDlgControls.Button_deletePlant, Button_deletePlant);
                FormControls.Add(PosNumberDlgControls.Button_selectPlant, Button_selectPlant);
                FormControls.Add(PosNumberDlgControls.Button_createPosNumbers, Button_createPosNumbers);
                FormControls.Add(PosNumberDlgControls.Button_deletePosNumbers, Button_deletePosNumbers);
                FormControls.Add(PosNumberDlgControls.Button_selectPosNumbers, Button_selectPosNumbers);
                FormControls.Add(PosNumberDlgControls.Button_posNrUpdate, Button_posNrUpdate);
                FormControls.Add(PosNumberDlgControls.DataGrid_posNumbers, DataGrid_posNumbers);

                // form as property
                FormsWindow = form;

                // clear the message textbox
                TextBlock_message.Text = string.Empty;
                // Message area starts empty on a Snow background; displayMessage later changes
                // only the text, not the colour.
                TextBlock_message.Background = new SolidColorBrush(Colors.Snow);

                // create and fill the DataGrid of System names (Columns and Style)
                // fill datagrid is done later, triggered by changing the SelectedIndex of the system abbrev comboBox
                fillSystemNamesDataGrid();

                // creat and fill the DataGrid of Pos numbers (Columns and Style)
                fillPosNumbersDataGrid();

                // fill combobox with plant names
                // if there are plant names
                if (ManagePosNumbers.ElementIdsMainDict.Any())
                {
                    // Update PlantNames for combobox selection
                    plantNameItems = new List<string>();
                    // The keys of ElementIdsMainDict are the plant names. They are copied into a
                    // new list so the combo box gets its own sorted sequence.
                    foreach (var key in ManagePosNumbers.ElementIdsMainDict.Keys)
                    {
                        plantNameItems.Add(key);
                    }
                    // Default string sorting here is culture-aware, unlike the ordinal fallback
                    // used for position numbers.
                    plantNameItems.Sort();
                    ComboBox_selectPlant.ItemsSource = plantNameItems;

                    // update the PlantNames of the combobox selection
                    HashSet<string> plantNames = new HashSet<string>();
                    HashSet<string> systemAbbrevs = new HashSet<string>();
                    // Gathers the plant names and abbreviations of the selected elements that are
                    // present in ReverseElementIdDict and skips the others. The sets remove
                    // duplicates, so their Count tells whether the selection spans one plant or
                    // system or several.
                    foreach (App.SelectedElement selElem in App.SelectedPlantElements)
                    {
                        // if the element is in the catalog
                        if (ManagePosNumbers.ReverseElementIdDict.ContainsKey(selElem.ElId))
                        {
                            ManagePosNumbers.ElementIdItem elemItem = ManagePosNumbers.ReverseElementIdDict[selElem.ElId];
                            plantNames.Add(elemItem.PlantName);
                            systemAbbrevs.Add(elemItem.SystemAbbrev);
                        }
                    }

                    // set selectedIndex of combobox to the first item
                    ComboBox_selectPlant.SelectedIndex = 0;
                    ComboBox_selectAbbreviation.SelectedIndex = 0;

                    // Messages and presets below apply only when elements are selected.
                    // displayMessage overwrites the text, so only the last message set here stays
                    // visible.
                    if (App.SelectedPlantElements.Any())
                    {
                        // if there are no plant names in the selected elements
                        if (!plantNames.Any())
                        {
                            // Selected elements exist, but none of them has a catalogued plant, so
                            // the first plant in the list stays selected.
                            displayMessage("Die Elemente der Auswahl besitzen keinen Anlagenamen. Das Formular kann deshalb nicht auf eine bestimmte Anlage eingestellt werden.");
                        }
                        // if there are elements from different plants
                        if (plantNames.Count > 1)
                        {
                            displayMessage("Die Elemente der Auswahl sind verschiedenen Anlagen zugeordnet. Das Formular kann deshalb nicht auf eine bestimmte Anlage eingestellt werden.");
                        }
                        else if (plantNames.Count == 1)
                        {
                            // With no SelectedValuePath set, SelectedValue matches the string
                            // items directly, so this selects the plant that all selected elements
                            // share.
                            ComboBox_selectPlant.SelectedValue = plantNames.First();

                            // still one selection, but no system was selected
                            if (systemAbbrevs.Count > 1)
                            {
                                displayMessage("Die Elemente der Auswahl sind verschiedenen Systemen zugeordnet. Das Formular kann deshalb nicht auf ein bestimmtes System eingestellt werden.");
                            }
                            // the elements of the selection belong to one system
                            else if (systemAbbrevs.Count == 1)
                            {
                                ComboBox_selectAbbreviation.SelectedValue = systemAbbrevs.First();
                            }
                        }
                    }
                    // Reads back the plant that is now selected: either the single plant of the
                    // selection or the first one in sorted order.
                    string selectedPlantName = ComboBox_selectPlant.SelectedItem?.ToString();
                    if (selectedPlantName != null && selectedPlantName != string.Empty)
                    {
                        // fill LIST of abbreviations
                        List<string> abbrevItems = new List<string>();
                        // The selected name came from the keys of ElementIdsMainDict, so this
                        // lookup finds an entry.
                        foreach (string abbreviation in ManagePosNumbers.ElementIdsMainDict[selectedPlantName].Keys)
                        {
                            abbrevItems.Add(abbreviation);
                        }
                        // and sort it
                        abbrevItems.Sort();
                        ComboBox_selectAbbreviation.ItemsSource = abbrevItems;
                        // set selectedIndex of combobox to the first item
                        if (!systemAbbrevs.Any() || systemAbbrevs.Count > 1 || !abbrevItems.Contains(systemAbbrevs.First()))
                        {
                            ComboBox_selectAbbreviation.SelectedIndex = 0;
                        }
                        else
                        {
                            ComboBox_selectAbbreviation.SelectedValue = systemAbbrevs.First();
                        }

                        // If the plant has no abbreviations, SelectedItem is null and this call
                        // throws. The outer catch then ends setup before the handlers are
                        // attached.
                        string SelectedAbbrev = ComboBox_selectAbbreviation.SelectedItem.ToString();
                        Button_selectPlant.ToolTip = "In der Anlage '" + selectedPlantName + "' werden die Elemente des System mit der Abkürzung '" + SelectedAbbrev + "' hervorgehoben.";
                        Button_deletePlant.ToolTip = "Die Anlagenamen '" + selectedPlantName + "' der Elemente im System mit der Abkürzung '" + SelectedAbbrev + "' werden gelöscht.";
                        // When the selection carries plant names, the tooltip says that only the
                        // selected elements lose their numbers; otherwise it names the whole plant
                        // and system.
                        if (plantNames.Any())
                        {
                            Button_deletePosNumbers.ToolTip = "Es werden nur die Positionsnummern der ausgewählten Elemente gelöscht";
                        }
                        else
                        {
                            Button_deletePosNumbers.ToolTip = "Es werden alle Positionsnummern der Anlage " + selectedPlantName + ":" + SelectedAbbrev + " gelöscht";
                        }

                        // fill the Systemnames datagrid with the selected plant name and system abbreviation
                        fillSystemNamesDataGridData(SelectedAbbrev);

                        // fill the PosNumber datagrid with the selected plant name and system abbreviation
                        fillPosNumbersDataGridData(SelectedAbbrev);
                    }
                    // initialise selection changed event handlers
                    ComboBox_selectAbbreviation.SelectionChanged += ComboBox_SelectAbbreviation_SelectionChanged;
                    // Attaching the handlers only after the programmatic SelectedIndex and
                    // SelectedValue changes above keeps those changes from filling the grids
                    // again. They are attached only when at least one plant exists.
                    ComboBox_selectPlant.SelectionChanged += ComboBox_SelectPlant_SelectionChanged;
                }
            }
            catch (Exception ex)
            {
                // The error is written to Trace with its stack and flushed at once, and is not
                // rethrown; the same pattern is used in the handlers below.
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Replaces the message text; earlier messages are not kept.
        /// </summary>
        public void displayMessage(string msg)
        {
            TextBlock_message.Text = msg;
        }
        public void clearMessage()
        {
            TextBlock_message.Text = string.Empty;
        }

        
        /// <summary>
        /// Reloads the abbreviation list for plantName when sysAbbrev is null and selects the first
        /// entry, then prefers the abbreviation of the selected elements if they all belong to this
        /// plant. When sysAbbrev is given, as from updateDialog, the list and selection are left as
        /// the caller set them. In every case with a non-empty plant name, the finally block
        /// refreshes both grids from the current abbreviation.
        /// </summary>
        private void fillSystemAbrrevComboBox(string plantName, string sysAbbrev = null)
        {
            try
            {
                // if there is an entry in the ElemId_PlantName_SystemAbrev. hash
                if (plantName != null && plantName != string.Empty)
                {
                    if (sysAbbrev == null)
                    {
                        // update the systemAbbreviation dependent on the plantname
                        List<string> abbrevItems = ManagePosNumbers.ElementIdsMainDict[plantName].Keys.ToList();
                        abbrevItems.Sort();
                        ComboBox_selectAbbreviation.ItemsSource = abbrevItems;
                        // While the abbreviation SelectionChanged handler is attached, setting
                        // ItemsSource and SelectedIndex also triggers it, so the grids can be
                        // filled more than once for one plant change.
                        ComboBox_selectAbbreviation.SelectedIndex = 0;
                    }
                    // if there are selected elements
                    // update the abbreviation name of the combobox selection
                    if (App.SelectedPlantElements.Any()
                        && ManagePosNumbers.ReverseElementIdDict.ContainsKey(App.SelectedPlantElements.First().ElId)
                        && ManagePosNumbers.ReverseElementIdDict[App.SelectedPlantElements.First().ElId].PlantName != null
                        && ManagePosNumbers.ReverseElementIdDict[App.SelectedPlantElements.First().ElId].PlantName.Equals(plantName)
                        )
                    {
                        HashSet<string> systemAbbrevs = new HashSet<string>();
                        foreach (var selElem in App.SelectedPlantElements)
                        {
                            // This indexes ReverseElementIdDict without ContainsKey, so a selected
                            // element that is not catalogued throws and skips the preset; the
                            // grids are still refreshed in finally.
                            ManagePosNumbers.ElementIdItem elemItem = ManagePosNumbers.ReverseElementIdDict[selElem.ElId];
                            systemAbbrevs.Add(elemItem.SystemAbbrev);
                        }

                        // if the element id did not change and they belong all to the same system
                        // dont' change the the first item after the combobox fill
                        if (systemAbbrevs.Any() && systemAbbrevs.Count == 1 && sysAbbrev == null)
                        {
                            // Overrides the first-item default only on a fresh list load
                            // (sysAbbrev null) and only when every selected element shares one
                            // abbreviation.
                            ComboBox_selectAbbreviation.SelectedValue = systemAbbrevs.First();
                        }
                        
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
            finally
            {
                // update the system names data grid
                // but only if there is a plant name
                if (plantName != null && plantName != string.Empty)
                {
                    // Runs in finally so the grids follow the combo boxes even after an exception.
                    // A null abbreviation makes the dictionary lookup in the fill methods throw,
                    // which they trace and catch, leaving their grids unchanged.
                    fillSystemNamesDataGridData(ComboBox_selectAbbreviation.SelectedValue?.ToString());
                    // update the pos numbers data grid
                    fillPosNumbersDataGridData(ComboBox_selectAbbreviation.SelectedValue?.ToString());
                }
            }
        }
       
        /// <summary>
        /// One-time setup of the system-names grid, called from the constructor. Calling it again
        /// would add a second column and a second trigger.
        /// </summary>
        private void fillSystemNamesDataGrid()
        {
            try
            {
                // Only column headers are shown, so rows have no header cell.
                DataGrid_systemNames.HeadersVisibility = DataGridHeadersVisibility.Column;
                // name column
                DataGridTextColumn nameColumn = new DataGridTextColumn
                {
                    CanUserResize = false,
                    CanUserReorder = false,
                    Header = VelvaTro.SystemNames,
                    Width = 120,
                    Binding = new Binding("ItemName")
                };
                DataGrid_systemNames.Columns.Add(nameColumn);
                
                // Style for the DataGrid rows
                {
                    // On hover, each row's ToolTip binds to its item's Tooltip property; rows
                    // whose Tooltip is null show no tooltip.
                    Trigger trigger = new Trigger { Property = IsMouseOverProperty, Value = true };
                    trigger.Setters.Add(new Setter(ToolTipProperty, new Binding("Tooltip")));
                    DataGrid_systemNames.RowStyle.Triggers.Add(trigger);
                }
                // Single selection means the delete and highlight plant requests carry at most one
                // system-name row.
                DataGrid_systemNames.SelectionMode = DataGridSelectionMode.Single;

                // check if pos grid can be cleared at first init
                if (ComboBox_selectPlant.SelectedValue != null )
                {
                    // SelectedItem is read once a plant is selected; if no abbreviation is
                    // selected at that point, this throws into the catch below.
                    string selectedAbbrev = ComboBox_selectAbbreviation.SelectedItem.ToString();
                    if (selectedAbbrev == null || selectedAbbrev == string.Empty)
                    {
                        // System names data grid
                        DataGrid_posNumbers.Items.Clear();
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Fills the system-names grid with one row for each system name under the selected plant
        /// and selectedAbbrevItem. The dictionary lookup runs before Clear, so a missing plant or
        /// abbreviation leaves the previous rows in place.
        /// </summary>
        private void fillSystemNamesDataGridData(string selectedAbbrevItem)
        {
            try
            {
                var selectedPlantName = ComboBox_selectPlant.SelectedItem as string;

                Dictionary<string, HashSet<ManagePosNumbers.ElementIdItem>> systemNameItemDict =
                    ManagePosNumbers.ElementIdsMainDict[selectedPlantName][selectedAbbrevItem];

                // clear the items in the data grid (but only the items)
                DataGrid_systemNames.Items.Clear();

                // fill the data grids with the content
                if (selectedAbbrevItem != string.Empty)
                {

                    foreach (string name in systemNameItemDict.Keys)
                    {
                        SystemNameDataItem newDataItem = new SystemNameDataItem(name);

                        // A name whose ReverseSystemNameDict entry holds more than one item gets a
                        // tooltip showing that count (for example 3) and the Multiple row type,
                        // which the row style can show differently.
                        if (ManagePosNumbers.ReverseSystemNameDict[name].Count > 1)
                        {
                            // the tooltip text
                            newDataItem.Tooltip =
                                string.Format(VelvaTro.SystemNameTooltipFormat, ManagePosNumbers.ReverseSystemNameDict[name].Count);

                            // the row type for the gui
                            newDataItem.RowType = DataRowType.Multiple;
                        }
                        else
                        {
                            // Single-use names get no tooltip, so the hover trigger shows nothing
                            // for them.
                            newDataItem.Tooltip = null;
                        }
                        DataGrid_systemNames.Items.Add(newDataItem);
                    }
                }
                // Clearing the selection after a refill keeps an old row from staying selected
                // against new data.
                DataGrid_systemNames.UnselectAllCells();
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        // called when form was created
        private void fillPosNumbersDataGrid()
        {
            try
            {
                // One-time setup of the position-number grid, the counterpart of
                // fillSystemNamesDataGrid: one bound column and a hover tooltip trigger.
                DataGrid_posNumbers.HeadersVisibility = DataGridHeadersVisibility.Column;
                // name column
                DataGridTextColumn nameColumn = new DataGridTextColumn
                {
                    CanUserResize = false,
                    CanUserReorder = false,
                    Header = VelvaTro.PositionNumbers,
                    Width = 120,
                    Binding = new Binding("PositionNumber")
                };
                DataGrid_posNumbers.Columns.Add(nameColumn);

                // Style for the DataGrid rows
                {
                    // The hover tooltip shows each row's Tooltip, which fillPosNumbersDataGridData
                    // sets only for numbers shared by several elements.
                    Trigger trigger = new Trigger { Property = IsMouseOverProperty, Value = true };
                    trigger.Setters.Add(new Setter(ToolTipProperty, new Binding("Tooltip")));
                    DataGrid_posNumbers.RowStyle.Triggers.Add(trigger);
                }

                // check if system name can be cleared at first init
                if (ComboBox_selectPlant.SelectedValue != null)
                {
                    // As in fillSystemNamesDataGrid, a selected plant with no selected
                    // abbreviation makes this call throw into the catch.
                    string selectedAbbrev = ComboBox_selectAbbreviation.SelectedItem.ToString();
                    if (selectedAbbrev == null || selectedAbbrev == string.Empty)
                    {
                        // opos numbers data grid
                        DataGrid_posNumbers.Items.Clear();
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Public refresh of the position-number grid for the current abbreviation. It does nothing
        /// when no abbreviation is selected.
        /// </summary>
        public void updatePosNumbersDataGridData()
        {
            if(ComboBox_selectAbbreviation.SelectedItem?.ToString() != null)
                fillPosNumbersDataGridData(ComboBox_selectAbbreviation.SelectedItem.ToString());
        }

        // fill the Grid with content
        private void fillPosNumbersDataGridData(string selectedSystemAbbrev)
        {
            // Gathers the non-empty position numbers of every system name under the selected plant
            // and abbreviation into a set sorted by PosNrComparer, then builds rows. Consecutive
            // whole numbers join the previous row, and a number used by more than one element gets
            // its own Multiple row.
            try
            {
                string selectedPlantName = ComboBox_selectPlant.SelectedItem as string;

                // This lookup runs before Clear, so a missing plant or abbreviation throws and
                // leaves the old rows showing.
                Dictionary<string, HashSet<ManagePosNumbers.ElementIdItem>> systemNameItemDict =
                    ManagePosNumbers.ElementIdsMainDict[selectedPlantName][selectedSystemAbbrev];

                // clear the items in the data grid (but only the items)
                DataGrid_posNumbers.Items.Clear();

                // sure there are eleement Ids in the main dict of the plant name
                if (ManagePosNumbers.ElementIdsMainDict != null
                    && ManagePosNumbers.ElementIdsMainDict.Any()
                    && ManagePosNumbers.ElementIdsMainDict.ContainsKey(selectedPlantName)
                    && ManagePosNumbers.ElementIdsMainDict[selectedPlantName].Any())
                {
                    // this sorter sorts a string in a dot-separated manner
                    SortedSet<string> posNrsSorted = new SortedSet<string>(new PosNrComparer());

                    // get all PosNumbers of all system names of that plant name
                    foreach (string systemName in ManagePosNumbers.ElementIdsMainDict[selectedPlantName][selectedSystemAbbrev].Keys.ToList())
                    {
                        // A position number carried by several elements is added once, because the
                        // set keeps one copy of each value.
                        foreach (ManagePosNumbers.ElementIdItem elItem in ManagePosNumbers.ElementIdsMainDict[selectedPlantName][selectedSystemAbbrev][systemName])
                        {
                            if (elItem.PosNumber != null && elItem.PosNumber != string.Empty)
                            {
                                // Empty and null numbers are skipped, so elements without a number
                                // add no row.
                                posNrsSorted.Add(elItem.PosNumber);
                            }
                        }
                    }

                    // Starting at int.MinValue makes the first difference differ from 1 for
                    // ordinary numbers, so the first position number always opens a new row.
                    int lastPosNr = int.MinValue;

                    PosNumberDataItem tempItem = null;

                    DataRowType lastRowType = DataRowType.Default;

                    // The abbreviation is read again from the combo box for the PosNumbersDict
                    // lookups, while the ElementIdsMainDict lookups above use the parameter.
                    var m_selItem = ComboBox_selectAbbreviation.SelectedItem as string;

                    // Example: "1","2","3","4","6", where "3" belongs to two elements. "1" opens a
                    // row; "2" has difference 1, so it joins that row; "3" gets its own Multiple
                    // row; "4" has difference 1, but the last row was Multiple, so it opens a new
                    // row; "6" has difference 2 and opens another row.
                    foreach (string posNr in posNrsSorted)
                    {
                        // A number that is not a whole number, such as "3.5", leaves newPosNr at 0
                        // for the consecutiveness test below.
                        int.TryParse(posNr, out int newPosNr);

                        // the position Number has ALREADY more than one elements associated with
                        if (ManagePosNumbers.PosNumbersDict[selectedPlantName][m_selItem].ContainsKey(posNr) && ManagePosNumbers.PosNumbersDict[selectedPlantName][m_selItem][posNr].Count > 1)
                        {
                            // Create a new DataItem with one posNumber and one elementID
                            tempItem =
                                new PosNumberDataItem(posNr, ManagePosNumbers.PosNumbersDict[selectedPlantName][m_selItem][posNr]) { Tooltip = string.Format(VelvaTro.PosNrTooltipFormat, ManagePosNumbers.PosNumbersDict[selectedPlantName][m_selItem][posNr].Count) };

                            // set the row type for style
                            lastRowType = tempItem.RowType = DataRowType.Multiple;

                            // ... and add it to the data grid
                            DataGrid_posNumbers.Items.Add(tempItem);
                        }
                        // the position Number is directly following the last, and the last item was NOT multiple
                        else if (newPosNr - lastPosNr == 1 && lastRowType != DataRowType.Multiple)
                        {
                            // A merged number resets the row type, so the next consecutive number
                            // can keep extending this row.
                            lastRowType = DataRowType.Default;

                            // take the item from the grid behind
                            tempItem = DataGrid_posNumbers.Items.GetItemAt(DataGrid_posNumbers.Items.Count - 1) as PosNumberDataItem;

                            // delete the tool tip for this item
                            tempItem.Tooltip = null;

                            // ... and add the next position Number to the grid
                            tempItem.AddPosNumber(posNr, ManagePosNumbers.PosNumbersDict[selectedPlantName][m_selItem][posNr]);
                        }
                        // NOT increase the last position number, and the last item is NOT multiple
                        else
                        {
                            // A gap, or a predecessor row that was Multiple, starts a fresh
                            // single-number row.
                            lastRowType = DataRowType.Default;

                            // if not, create a new DataItem with one posNumber and one elementID
                            tempItem = new PosNumberDataItem(posNr, ManagePosNumbers.PosNumbersDict[selectedPlantName][m_selItem][posNr])
                            {
                                Tooltip = null
                            };

                            // ... and add it to the data grid
                            DataGrid_posNumbers.Items.Add(tempItem);
                        }

                        // Updated on every branch, so the next number is compared with this one
                        // even when this one formed a Multiple row.
                        lastPosNr = newPosNr;
                    }
                }

            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Sets all visible captions from the VelvaTro resources in the current UI culture.
        /// </summary>
        internal void Localize()
        {
            try
            {
                // If one resource or control is missing, the captions before it keep their new
                // text and the rest keep their XAML text.
                Label_plantName.Content = VelvaTro.plantName;
                Label_abbreviation.Content = VelvaTro.labelAbbrevName;
                CheckBox_showTooltip.Content = VelvaTro.showTooltip3D;
                Button_posNrUpdate.Content = VelvaTro.posNrUpdate;
                Button_close.Content = VelvaTro.close;
                GroupBox_plant.Header = VelvaTro.gbPlantName;
                Button_changePlant.Content = VelvaTro.changeModify;
                Button_deletePlant.Content = VelvaTro.deletePlant;
                Button_selectPlant.Content = VelvaTro.selectPlant;
                GroupBox_posNumbers.Header = VelvaTro.gbPosNumbers;
                Button_createPosNumbers.Content = VelvaTro.changeModify;
                Button_deletePosNumbers.Content = VelvaTro.deletePosNumbers;
                Button_selectPosNumbers.Content = VelvaTro.selectPosNumbers;
                CheckBox_autoUpdate.Content = VelvaTro.autoUpdate;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        // close the dialog (only accessible if NO background task is running)
        private void Button_close_Click(object sender, RoutedEventArgs e)
        {
            // Closes the whole hosting window, not just this control.
            FormsWindow.Close();
        }

        // change the PlantName of the selected elements (activate plant dialog)
        private void Button_ChangePlant_Click(object sender, RoutedEventArgs e)
        {
            // only one instance of plantform at the time
            if (plantNamesChangeDlg == null || plantNamesChangeDlg.IsDisposed)
            {
                // The form is locked before the child dialog opens. The child receives this
                // control together with the host's event and handler.
                disableFormControls();
                // initialize and instance of PlantNameForm
                plantNamesChangeDlg = new PlantNamesChangeDlg(this, FormsWindow.ExEvent, FormsWindow.Handler);
                plantNamesChangeDlg.Show();
            }
        }

        // delete the PlantName of the selected elements
        private void Button_DeletePlant_Click(object sender, RoutedEventArgs e)
        {
            // Builds a delete request with the plant text, the selected abbreviation and the
            // selected system-name rows (at most one), and sends it only after the user confirms.
            try
            {
                // get the data items from the selection
                System.Collections.IList selItems = DataGrid_systemNames.SelectedItems;

                // If no abbreviation is selected, this throws and no request is built.
                string selectedAbbrev = ComboBox_selectAbbreviation.SelectedItem.ToString();

                ExchangeRequest deletePlant = new ExchangeRequest
                {
                    ReqId = RequestId.DeletePlantParameterValues,
                    DnValue = ComboBox_selectPlant.Text,
                    SelListe = selItems.Cast<object>().ToList(),
                    EnValue = selectedAbbrev
                };

                // let get confirmation from the user for the deletion
                if (Util.InfoMsg("Anlagename löschen", "Soll der Anlagename der Elemente mit dem Anlagenamen '" + deletePlant.DnValue + "' glöscht werden?", System.Windows.Forms.MessageBoxButtons.YesNo) == System.Windows.Forms.DialogResult.No)
                {
                    // Answering No ends here without a request; with YesNo buttons, the only other
                    // answer continues.
                    return;
                }

                // do it
                MakeRequest(deletePlant);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        // select the PlantName of the selected elements
        private void Button_SelectPlant_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The highlight request carries only the plant text and the selected system-name
                // rows, not the abbreviation. An empty grid selection sends an empty list.
                ExchangeRequest selectPlant = new ExchangeRequest
                {
                    ReqId = RequestId.HighlitePlantElements,
                    DnValue = ComboBox_selectPlant.Text,
                };
                // get the data items from the selection
                System.Collections.IList selItems = DataGrid_systemNames.SelectedItems;
                selectPlant.SelListe = selItems.Cast<object>().ToList();
                // do it
                MakeRequest(selectPlant);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        // add position numbers to the elements in Model space
        private void button_CreatePosNumbers_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // keine Plant name vorhanden
                if (App.NoPlantElIds.Any())
                {
                    Util.InfoMsg("Positionsnummer setzen",
                        "Es gibt Elemente in der Auswahl, die keiner Anlage zugeordnet sind.",
                        "Der Anlagename muß bei allen gewählten Elementen gesetzt sein.");
                    return;
                }
                if (App.PlantNames.Any() && App.PlantNames.Count > 1)
                {
                    Util.InfoMsg("Positionsnummer setzen",
                        "Es gibt Elemente aus verschiedenen Anlagen in der Auswahl.",
                        "Der Anlagename muß bei allen gewählten Elementen gleich sein.");
                    return;
                }
                else
                {
                    // only one instance of posnrform at a time
                    if (posNumberSetForm == null || posNumberSetForm.IsDisposed)
                    {
                        disableFormControls();
                        // initialize and instance of PosNumberForm
                        posNumberSetForm = new PosNumberSetForm(this, FormsWindow.ExEvent, FormsWindow.Handler);
                        posNumberSetForm.Show();
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        // delete position numbers to the elements in Model space
        private void Button_DeletePosNumbers_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Deletes by plant and abbreviation text alone, with no grid selection and no
                // confirmation prompt.
                ExchangeRequest deletePosNumbers = new ExchangeRequest
                {
                    ReqId = RequestId.DeletePosNumbers,
                    DnValue = ComboBox_selectPlant.Text,
                    EnValue = ComboBox_selectAbbreviation.Text
                };
                // do it
                MakeRequest(deletePosNumbers);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        // select the position numbers of the selected elements
        private void Button_SelectPosNumbers_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ExchangeRequest selectPosNumbers = new ExchangeRequest
                {
                    ReqId = RequestId.HighlightPosNrElements
                };
                // get the data items from the selection
                System.Collections.IList selItems = DataGrid_posNumbers.SelectedItems;
                selectPosNumbers.SelListe = selItems.Cast<object>().ToList();
                // With no rows selected, nothing is locked or sent and a message box asks the user
                // to pick rows.
                if (selectPosNumbers.SelListe.Any())
                {
                    // do it
                    disableFormControls();
                    // After locking everything, seven of the ten registered controls come back.
                    // Button_changePlant, Button_createPosNumbers and the position-number grid
                    // stay disabled while the highlight is active, and previousEnabled still holds
                    // the state before the lock.
                    List<PosNumberDlgControls> activateFormControls = new List<PosNumberDlgControls>
                    {
                        PosNumberDlgControls.Button_close,
                        PosNumberDlgControls.Button_deletePlant,
                        PosNumberDlgControls.Button_selectPlant,
                        PosNumberDlgControls.ComboBox_selectPlant,
                        PosNumberDlgControls.Button_deletePosNumbers,
                        PosNumberDlgControls.Button_selectPosNumbers,
                        PosNumberDlgControls.Button_posNrUpdate
                    };
                    enableFormControls(activateFormControls);
                    // The lock lasts until the next enable or restore, so a second click keeps
                    // the record of the first.
                    formControlsDisabled = true;
                    MakeRequest(selectPosNumbers);
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("Es wurde kein Elemente in der Liste gewählt.", "Elemente in Liste wählen");
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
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

        /// <summary>
        /// A plant change reloads the abbreviation list, selects its first or matching entry, and
        /// refreshes both grids through fillSystemAbrrevComboBox. Nothing happens while ItemsSource
        /// is null, as after the refresh button.
        /// </summary>
        private void ComboBox_SelectPlant_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (sender is ComboBox combobox)
            {
                // items available AND something selected
                if (combobox.ItemsSource != null && combobox.SelectedItem != null)
                {
                    string selectedPlantName = combobox.SelectedItem.ToString();

                    if (selectedPlantName != null && selectedPlantName != string.Empty)
                    {
                        fillSystemAbrrevComboBox(selectedPlantName);
                    }
                }
            }
        }

        // refresh dialog
        private void Button_PosNrUpdate_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The refresh request is handed to the host handler, and the plant list is then
                // emptied. updateDialog is the method here that fills it again.
                ExchangeRequest updateRequest = new ExchangeRequest
                {
                    ReqId = RequestId.RefreshDialog
                };
                MakeRequest(updateRequest);

                ComboBox_selectPlant.ItemsSource = null;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }
        /// <summary>
        /// Rebuilds both combo boxes with the SelectionChanged handlers detached, so the
        /// programmatic changes do not refill the grids. A given plantName or sysAbbrev wins;
        /// otherwise the first entry is used, or the single plant and abbreviation of the selected
        /// elements when they share one. The finally block reattaches the handlers and calls
        /// fillSystemAbrrevComboBox to refresh the grids.
        /// </summary>
        public void updateDialog(string plantName = null, string sysAbbrev = null)
        {
            try
            {
                // These record what the caller passed, because plantName and sysAbbrev are
                // overwritten with the effective selection further down.
                bool plantGiven = plantName != null;
                bool abbrevGiven = sysAbbrev != null;
                // unregister for comboBox SelectionChanged event
                ComboBox_selectAbbreviation.SelectionChanged -= ComboBox_SelectAbbreviation_SelectionChanged;
                ComboBox_selectPlant.SelectionChanged -= ComboBox_SelectPlant_SelectionChanged;


                // fill combobox with plant names
                var plantNameItems = ManagePosNumbers.ElementIdsMainDict.Keys.ToList();

                if (!plantNameItems.Any())
                {
                    // With no plants, the old combo box items stay. The finally block still
                    // reattaches the handlers, and with a null plantName it refreshes nothing.
                    return;
                }

                plantNameItems.Sort();
                ComboBox_selectPlant.ItemsSource = plantNameItems;
                if (plantName != null)
                {
                    ComboBox_selectPlant.SelectedValue = plantName;
                }
                else
                {
                    ComboBox_selectPlant.SelectedIndex = 0;
                    // plantName is filled in so the finally call refreshes the grids for the plant
                    // actually shown.
                    plantName = ComboBox_selectPlant.SelectedItem.ToString();
                }

                // The abbreviations come from the selected item rather than from plantName, so
                // they match whatever the combo box accepted.
                var abbreviationList = ManagePosNumbers.ElementIdsMainDict[ComboBox_selectPlant.SelectedItem.ToString()].Keys.ToList();
                abbreviationList.Sort();
                ComboBox_selectAbbreviation.ItemsSource = abbreviationList;
                if (sysAbbrev != null)
                {
                    ComboBox_selectAbbreviation.SelectedValue = sysAbbrev;
                }
                else
                {
                    ComboBox_selectAbbreviation.SelectedIndex = 0;
                    sysAbbrev = ComboBox_selectAbbreviation.SelectedItem.ToString();
                }
                // update the PlantNames of the combobox selection
                if (App.SelectedPlantElements.Any())
                {
                    HashSet<string> plantNames = new HashSet<string>();
                    HashSet<string> systemAbbrevs = new HashSet<string>();
                    foreach (App.SelectedElement selElem in App.SelectedPlantElements)
                    {
                        // Unlike the constructor, this indexes ReverseElementIdDict without
                        // ContainsKey, so an uncatalogued selected element throws. The catch
                        // traces it and finally still reattaches the handlers and refreshes.
                        ManagePosNumbers.ElementIdItem elemItem = ManagePosNumbers.ReverseElementIdDict[selElem.ElId];
                        // Null and empty plant names are not counted, so elements without a plant
                        // do not count as a second plant.
                        if (elemItem.PlantName != null && elemItem.PlantName != string.Empty)
                            plantNames.Add(elemItem.PlantName);
                        systemAbbrevs.Add(elemItem.SystemAbbrev);
                    }
                    // if there are no plant names in the selected elements
                    if (!plantNames.Any() || plantNames.Count > 1)
                    {
                        if (plantNames.Count > 1)
                        {
                            displayMessage("Die ausgewählten Elemente sind verschiedenen Anlagen zugeordnet. Eingabefeld [Anlagename] kann deshalb nicht auf eine bestimmte Anlage eingestellt werden.");
                        }
                        else
                        {
                            displayMessage("Die Elemente der Auswahl besitzen keinen Anlagenamen. Das Formular kann deshalb nicht auf eine bestimmte Anlage eingestellt werden.");
                        }
                    }
                    else
                    {
                        // The single plant of the selection replaces the first-plant default only
                        // when the caller gave no plant, and the abbreviation list is reloaded for
                        // that plant.
                        if (!plantGiven)
                        {
                            abbreviationList = ManagePosNumbers.ElementIdsMainDict[plantNames.First()].Keys.ToList();
                            abbreviationList.Sort();
                            ComboBox_selectPlant.SelectedValue = plantNames.First();
                            plantName = plantNames.First();
                            ComboBox_selectAbbreviation.ItemsSource = abbreviationList;
                            ComboBox_selectAbbreviation.SelectedIndex = 0;
                            // A caller's abbreviation is kept; otherwise sysAbbrev takes the first
                            // entry so the finally call sees a non-null value.
                            if (abbrevGiven)
                                ComboBox_selectAbbreviation.SelectedValue = sysAbbrev;
                            else
                                sysAbbrev = ComboBox_selectAbbreviation.SelectedItem.ToString();
                        }
                        // if there are no or different system abbreviations in the selected elements
                        if (!systemAbbrevs.Any() || systemAbbrevs.Count > 1)
                        {
                            if (systemAbbrevs.Count > 1)
                            {
                                displayMessage("Die ausgewählten Elemente sind verschiedenen Systemabkürzungen zugeordnet. [Systemabkürzung] kann deshalb nicht auf ein bestimmtes System eingestellt werden.");
                            }
                        }
                        else if (!abbrevGiven && abbreviationList.Contains(systemAbbrevs.First()))
                        {
                            ComboBox_selectAbbreviation.SelectedValue = systemAbbrevs.First();
                        }
                    }
                }
                // If no abbreviation is selected, SelectedItem is null and this throws into the
                // catch, leaving the old tooltips.
                Button_selectPlant.ToolTip = "In der Anlage '" + ComboBox_selectPlant.SelectedItem.ToString() + "' werden die Elemente des System mit der Abkürzung '" + ComboBox_selectAbbreviation.SelectedItem.ToString() + "' hervorgehoben.";
                Button_deletePlant.ToolTip = "Die Anlagenamen '" + ComboBox_selectPlant.SelectedItem.ToString() + "' der Elemente im System mit der Abkürzung '" + ComboBox_selectAbbreviation.SelectedItem.ToString() + "' werden gelöscht.";
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
            finally
            {
                // reregister for comboBox SelectionChanged event
                ComboBox_selectAbbreviation.SelectionChanged += ComboBox_SelectAbbreviation_SelectionChanged;
                ComboBox_selectPlant.SelectionChanged += ComboBox_SelectPlant_SelectionChanged;
                // sysAbbrev is normally non-null here, so fillSystemAbrrevComboBox keeps the list
                // just built and only refreshes the grids. If an exception left it null, the list
                // is reloaded for plantName.
                fillSystemAbrrevComboBox(plantName, sysAbbrev);
            }
        }


        /// <summary>
        /// Writes into the position-number child form, which must already exist; this method does
        /// not create it.
        /// </summary>
        public void SetTextBox_PosNumber(string posNr)
        {
            posNumberSetForm.ChildForm.TextBox_posNumber.Text = posNr;
        }

        /// <summary>
        /// Records which registered controls were enabled, then disables them. A second call before
        /// the controls are enabled or restored keeps the record of the first call.
        /// </summary>
        public void disableFormControls()
        {
            // Only the first call of a lock clears and records. Example: close and select enabled,
            // disable records {close, select}; a second disable finds them already off and, with
            // the flag set, keeps that record.
            if (!formControlsDisabled)
            {
                previousEnabled.Clear();
            }
            foreach (var formItem in FormControls)
            {
                if (formItem.Value.IsEnabled)
                {
                    if (!formControlsDisabled)
                    {
                        previousEnabled.Add(formItem.Key);
                    }
                    formItem.Value.IsEnabled = false;
                }
            }
            formControlsDisabled = true;
        }

        /// <summary>
        /// Clears the lock flag without touching previousEnabled and enables only the listed
        /// controls, leaving the others as they are.
        /// </summary>
        public void enableFormControls(List<PosNumberDlgControls> ctrls)
        {
            formControlsDisabled = false;
            foreach (PosNumberDlgControls ctrl in ctrls)
            {
                FormControls[ctrl].IsEnabled = true;
            }
        }

        /// <summary>
        /// Ends the lock and returns every registered control to the recorded state. Controls not
        /// recorded are disabled, even if something enabled them during the lock.
        /// </summary>
        public void restoreFormControls()
        {
            formControlsDisabled = false;
            foreach (var formItem in FormControls)
            {
                if (previousEnabled.Contains(formItem.Key))
                {
                    formItem.Value.IsEnabled = true;
                }
                else
                {
                    formItem.Value.IsEnabled = false;
                }
            }
        }

        /// <summary>
        /// The request is stored on the handler before the event is raised, so the handler finds it
        /// when the event runs. Without a handler, the request is dropped and nothing is raised.
        /// </summary>
        public void MakeRequest(ExchangeRequest request)
        {
            if (FormsWindow.Handler != null)
            {
                FormsWindow.Handler.Request.MakeXRequest(request);

                FormsWindow.ExEvent.Raise();
            }
        }

        private void DataGrid_SystemNames_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The tooltips name the clicked system name, but the position-number grid below is
            // still filled from all system names of the abbreviation.
            if (sender is DataGrid grid)
            {
                if (grid.CurrentItem != null)
                {
                    var currentItem = grid.CurrentItem as SystemNameDataItem;
                    Button_selectPlant.ToolTip = String.Format("In der Anlage '{0}' werden die Elemente des System mit der Abkürzung '{1}' und dem Systemnamen '{2}' hervorgehoben.", ComboBox_selectPlant.SelectedValue, ComboBox_selectAbbreviation.SelectedValue, currentItem.ItemName);
                    Button_deletePlant.ToolTip = String.Format("Die Anlagenamen '{0}' der Elemente im System mit der Abkürzung '{1}' und dem Systemnamen '{2}' werden gelöscht.", ComboBox_selectPlant.SelectedValue, ComboBox_selectAbbreviation.SelectedValue, currentItem.ItemName);
                }
            }
            // This refill runs outside any try, and it also runs when fillSystemNamesDataGridData
            // changes the selection.
            fillPosNumbersDataGridData(ComboBox_selectAbbreviation.SelectedItem.ToString());
        }

        private void DataGrid_PosNumbers_MouseEnter(object sender, MouseEventArgs e)
        { }

        private void DataGrid_PosNumbers_MouseLeave(object sender, MouseEventArgs e)
        { }

        private void checkBoxTooltipOn_Click(object sender, RoutedEventArgs e)
        {
            var request = new ExchangeRequest();

            // IsChecked is a nullable bool, so an indeterminate state counts as unchecked and
            // closes the tooltip form.
            if (CheckBox_showTooltip.IsChecked == true)
            {
                request.ReqId = RequestId.CreateTooltipForm;
            }
            else
            {
                request.ReqId = RequestId.CloseTooltipForm;
            }
            try
            {
                MakeRequest(request);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        private void CheckBox_autoUpdate_Click(object sender, RoutedEventArgs e)
        {
            var request = new ExchangeRequest();

            // As with the tooltip check box, only a checked state of true enables auto-update;
            // null or false disables it.
            if (CheckBox_autoUpdate.IsChecked == true)
            {
                request.ReqId = RequestId.EnableAutoUpdate;
            }
            else
            {
                request.ReqId = RequestId.DisableAutoUpdate;
            }
            try
            {
                MakeRequest(request);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// An abbreviation change updates the plant button tooltips and refills both grids. It also
        /// fires from fillSystemAbrrevComboBox while this handler is attached, but not during
        /// updateDialog, which detaches it first.
        /// </summary>
        private void ComboBox_SelectAbbreviation_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (sender is ComboBox combobox)
            {
                // items available AND something selected
                if (combobox.ItemsSource != null && combobox.SelectedItem != null)
                {
                    string selectedAbbrev = combobox.SelectedItem.ToString();
                    if (selectedAbbrev != null && selectedAbbrev != string.Empty)
                    {
                        Button_selectPlant.ToolTip = String.Format("In der Anlage '{0}' werden die Elemente des System mit der Abkürzung '{1}' hervorgehoben.", ComboBox_selectPlant.SelectedValue, ComboBox_selectAbbreviation.SelectedValue);
                        Button_deletePlant.ToolTip = String.Format("Die Anlagenamen '{0}' der Elemente im System mit der Abkürzung '{1}' werden gelöscht.", ComboBox_selectPlant.SelectedValue, ComboBox_selectAbbreviation.SelectedValue);

                        // update the system names data grid
                        fillSystemNamesDataGridData(selectedAbbrev);
                        // update the pos numbers data grid
                        fillPosNumbersDataGridData(selectedAbbrev);
                    }
                }
            }
        }

    }
}
