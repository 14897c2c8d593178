/*
 * Edits and saves the opening-placement settings for one Revit document, which are held in the
 * static Data class. The constructor saves four base-element flags and puts them back on close
 * unless DialogResult is true, because the base-element selection handler writes those flags into
 * Data at once. OpeningsConfigForm_Load fills the combo boxes from Data. Setting their selected
 * indexes raises the selection handlers, which resolve families through Data, refill the dependent
 * type and stop-level lists and set the flags. button_OK_Click reads every control back into Data
 * and converts lengths from display units to Revit internal units. It then writes the settings to
 * a database row keyed by the project GUID, and to the current user's registry if that subkey
 * already exists.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media.Imaging;
using Autodesk.Revit.DB;
using Microsoft.Win32;
using DalroMex;
using UI = Autodesk.Revit.UI;

namespace MivaRia
{
    /// <summary>
    /// Configuration window for openings functions.
    /// </summary>
    public partial class ConfigurationDialog : Window
    {
        /// <summary>
        /// log4net logger named after this dialog type; the handlers in this class report their
        /// errors through System.Diagnostics.Trace instead.
        /// </summary>
        static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(ConfigurationDialog));

        /// <summary>
        /// Metres per foot: Revit keeps lengths internally in feet, and one foot is 0.3048 m. The
        /// conversions in this class go through UnitUtils with the document's display units rather
        /// than through this factor.
        /// </summary>
        private const double METERS_IN_FEET = 0.3048;

        /// <summary>
        /// The Revit Document that is used.
        /// </summary>
        public Document Doc { get; set; }

        /// <summary>
        /// Init the configuration environment.
        /// </summary>
        /// <param name="doc">Revit document</param>
        public ConfigurationDialog(Document doc)
        {
            // Data.Doc is set before InitializeComponent, so it is already in place when the Load
            // and selection handlers call into Data.
            Doc = Data.Doc = doc;

            // The base-element flags are restored when the dialog closes without OK.
            bool linkedWalls = Data.LinkedWalls, groundPlanWall = Data.GroundPlanWall, between2Levels = Data.Between2Levels, levelAndHeight = Data.LevelAndHeight;
            // Closed fires however the window closes. OK sets DialogResult true, a failure in
            // button_OK_Click sets it false, and any other close leaves it null. Only a true
            // result keeps the flags. Other Data members written by the selection handlers, such
            // as the chosen families and the round flags, are not part of this saved state.
            Closed += (s, ev) =>
            {
                if (DialogResult != true)
                {
                    Data.LinkedWalls = linkedWalls;
                    Data.GroundPlanWall = groundPlanWall;
                    Data.Between2Levels = between2Levels;
                    Data.LevelAndHeight = levelAndHeight;
                }
            };

            // The UI culture is set before InitializeComponent and Localize so that every
            // MivaRia.Resources.VelvaTro lookup below returns strings in Data.Language.
            System.Threading.Thread.CurrentThread.CurrentUICulture = Data.Language;

            // The named controls used by Localize and by the image lines below exist only after
            // InitializeComponent has built the XAML tree.
            InitializeComponent();

            // Localize overwrites the control texts with resource strings, including Title, which
            // the constructor replaces again a few lines below.
            Localize();

            // Both pictures are loaded from embedded resources by name. The 'as BitmapSource' cast
            // yields null, and so no picture, if the returned object is not a BitmapSource.
            image_twoElements.Source = VelvaTro_Utils.Util.GetEmbeddedImage("MivaRia.Resources.select2LinienWand.png") as BitmapSource;
            image_threePoints.Source = VelvaTro_Utils.Util.GetEmbeddedImage("MivaRia.Resources.select3PkteWand.png") as BitmapSource;

            // This runs after Localize, so the window shows this fixed prefix plus the ribbon tab
            // name instead of the localized Configuration title set there.
            Title = "RALDERIO ProjectBOX Revit " + MivaRia.Resources.VelvaTro.RibbonTabName;
        }

        /// <summary>
        /// Localize strings in wpf control.
        /// </summary>
        internal void Localize()
        {
            // If any assignment throws, the catch only traces the error. Assignments after the
            // failing one are then skipped, and those controls keep their XAML text.
            try
            {
                Title = MivaRia.Resources.VelvaTro.Configuration;
                textBox_wallRefType.Text = MivaRia.Resources.VelvaTro.wallRefType;

                button_cancelForm.Content = MivaRia.Resources.VelvaTro.buttonCancel;

                groupBox_opening_WD.Header = MivaRia.Resources.VelvaTro.opening_WD;
                groupBox_opening_DD.Header = MivaRia.Resources.VelvaTro.opening_DD;
                groupBox_Common.Header = MivaRia.Resources.VelvaTro.opening_common;

                textBox_wallRefType.Text = MivaRia.Resources.VelvaTro.wallRefType;
                textBox_typeOfOpening.Text = MivaRia.Resources.VelvaTro.typeOfOpening;
                radioButton_revitOpening.Content = MivaRia.Resources.VelvaTro.revitOpening;
                radioButton_hlsOpening.Content = MivaRia.Resources.VelvaTro.hlsOpening;
                textBox_channelOptions.Text = MivaRia.Resources.VelvaTro.channelOptions;
                checkBox_commonOpening.Content = MivaRia.Resources.VelvaTro.commonOpening;
                checkBox_autoUpdate.Content = MivaRia.Resources.VelvaTro.autoUpdate;

                textBox_openingFamily_WD.Text = MivaRia.Resources.VelvaTro.openingFamily;
                textBox_openingType_WD.Text = MivaRia.Resources.VelvaTro.openingType;
                textBox_openingOffsetWidth_WD.Text = MivaRia.Resources.VelvaTro.openingOffsetWidth_WD;
                textBox_openingOffsetHeight_WD.Text = MivaRia.Resources.VelvaTro.openingOffsetHeight_WD;
                textBox_startLevel_WD.Text = MivaRia.Resources.VelvaTro.startLevel;
                textBox_stopLevel_WD.Text = MivaRia.Resources.VelvaTro.stopLevel;

                textBox_openingFamily_DD.Text = MivaRia.Resources.VelvaTro.openingFamily;
                textBox_openingType_DD.Text = MivaRia.Resources.VelvaTro.openingType;

                // The type label here reuses the same openingType string as the other type labels;
                // only the family label has its own openingFamilyArc string.
                textBox_openingTypeArc_WD.Text = MivaRia.Resources.VelvaTro.openingType;
                textBox_openingFamilyArc_WD.Text = MivaRia.Resources.VelvaTro.openingFamilyArc;

                // The DD width label reuses the WD width string openingOffsetWidth_WD, while the
                // length label has its own string.
                textBox_openingOffsetWidth_DD.Text = MivaRia.Resources.VelvaTro.openingOffsetWidth_WD;
                textBox_openingOffsetLenght_DD.Text = MivaRia.Resources.VelvaTro.openingOffsetLenght;
                textBox_setOpeningHeight_DD.Text = MivaRia.Resources.VelvaTro.setOpeningHeight;
                textBox_startLevel_DD.Text = MivaRia.Resources.VelvaTro.startLevel;
                textBox_stopLevel_DD.Text = MivaRia.Resources.VelvaTro.stopLevel;

                radioButton_2ElementsWall.Content = MivaRia.Resources.VelvaTro.twoElementsWall;
                radioButton_3PointsWall.Content = MivaRia.Resources.VelvaTro.threePointsWall;
                textBox_dwgLinkedWall.Text = MivaRia.Resources.VelvaTro.dwgLinkedWall;
            }
            catch (System.Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc.Message);
                System.Diagnostics.Trace.WriteLine(exc.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
        }

        /// <summary>
        /// Load window with data.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OpeningsConfigForm_Load(object sender, RoutedEventArgs e)
        {
            // Any exception in this block is only traced. A failure part-way leaves the remaining
            // controls unfilled, and the dialog stays open.
            try
            {
                // The order of these five entries is the index contract shared with
                // comboBox_BaseElements_SelectionChanged and button_OK_Click: 0 revitWallCeiling,
                // 1 revitWallCeilingExternal, 2 dwgGroundPlan, 3 between2Levels, 4 levelAndHeight.
                // Reordering the list changes which flag each index sets.
                var baseElementsSelections = new List<string>()
                                         {
                                             MivaRia.Resources.VelvaTro.revitWallCeiling
                                             , MivaRia.Resources.VelvaTro.revitWallCeilingExternal
                                             , MivaRia.Resources.VelvaTro.dwgGroundPlan
                                             , MivaRia.Resources.VelvaTro.between2Levels
                                             , MivaRia.Resources.VelvaTro.levelAndHeight
                                         };
                comboBox_BaseElements.ItemsSource = baseElementsSelections;
                // Selecting index 0 raises comboBox_BaseElements_SelectionChanged at once. That
                // handler enables gridBox_OpeningType and disables gridBox_2dWall. The
                // Radiobuttons Init region further down may move the index again.
                comboBox_BaseElements.SelectedIndex = 0;

                // Both start-level combos bind to the same Data.ValueList instance. The
                // start-level handlers rely on this, because they index Data.ValueList with a
                // counter taken while walking the combo's ItemsSource. No stop-level list is set
                // here: each one is built by the matching start-level handler when a start level
                // is selected.
                comboBox_startLevel_DD.ItemsSource = comboBox_startLevel_WD.ItemsSource = Data.ValueList;
                comboBox_startLevel_DD.DisplayMemberPath = comboBox_startLevel_WD.DisplayMemberPath = "Name";
                // The index is reset to -1 first, so the loop result alone decides the selection.
                // With four levels and no name equal to StartLevelNameWD, the index becomes 3, the
                // last entry. An empty ValueList gives Count - 1 = -1 and leaves nothing selected.
                // Every index assigned here raises the WD start-level handler, which rebuilds
                // comboBox_stopLevel_WD.
                comboBox_startLevel_WD.SelectedIndex = -1;
                for (int i = 0; i < Data.ValueList.Count; i++)
                {
                    if (Data.ValueList[i].Name == Data.StartLevelNameWD)
                    {
                        comboBox_startLevel_WD.SelectedIndex = i;
                        break;
                    }
                }
                if (comboBox_startLevel_WD.SelectedIndex == -1)
                { comboBox_startLevel_WD.SelectedIndex = Data.ValueList.Count - 1; }

                // Same search for the DD start level, using StartLevelNameDD. Each index assigned
                // raises the DD start-level handler, which rebuilds comboBox_stopLevel_DD.
                comboBox_startLevel_DD.SelectedIndex = -1;
                for (int i = 0; i < Data.ValueList.Count; i++)
                {
                    if (Data.ValueList[i].Name == Data.StartLevelNameDD)
                    {
                        comboBox_startLevel_DD.SelectedIndex = i;
                        break;
                    }
                }
                if (comboBox_startLevel_DD.SelectedIndex == -1)
                { comboBox_startLevel_DD.SelectedIndex = Data.ValueList.Count - 1; }

                // init combobox for family:
                comboBox_openingFamily_WD_straightWall.ItemsSource = Data.OpeningsFamilyNames_WD_straightWall;
                // Each family combo is cleared to -1, then searched for the stored family's name;
                // with no match the first entry is taken. A null stored family skips the block and
                // leaves nothing selected. Any selection made here raises the family handler,
                // which calls Data.ChooseOpeningFamily_WD_straightWall and refills the type combo
                // with index 0.
                comboBox_openingFamily_WD_straightWall.SelectedIndex = -1;
                if (Data.OpeningsFamily_WD_straightWall != null)
                {
                    // Matching is exact, case-sensitive string equality between a list entry and
                    // the stored family's Name.
                    for (int j = 0; j < comboBox_openingFamily_WD_straightWall.Items.Count; j++)
                    {
                        if ((comboBox_openingFamily_WD_straightWall.Items[j] as string) == Data.OpeningsFamily_WD_straightWall.Name)
                        {
                            comboBox_openingFamily_WD_straightWall.SelectedIndex = j;
                            break;
                        }
                    }
                    if (comboBox_openingFamily_WD_straightWall.SelectedIndex == -1)
                    { comboBox_openingFamily_WD_straightWall.SelectedIndex = 0; }
                    // button_OK_Click reads the family name from Text rather than from
                    // SelectedItem, so what Text holds is what gets saved.
                    comboBox_openingFamily_WD_straightWall.Text = Data.OpeningsFamily_WD_straightWall.Name.ToString();
                }

                // Same pattern for the curved-wall family. Its handler refills
                // comboBox_openingType_WD_curvedWall and clears Data.WD_round.
                comboBox_openingFamily_WD_curvedWall.ItemsSource = Data.OpeningsFamilyNames_WD_curvedWall;
                comboBox_openingFamily_WD_curvedWall.SelectedIndex = -1;
                if (Data.OpeningsFamily_WD_curvedWall != null)
                {
                    for (int j = 0; j < comboBox_openingFamily_WD_curvedWall.Items.Count; j++)
                    {
                        if ((comboBox_openingFamily_WD_curvedWall.Items[j] as string) == Data.OpeningsFamily_WD_curvedWall.Name)
                        {
                            comboBox_openingFamily_WD_curvedWall.SelectedIndex = j;
                            break;
                        }
                    }
                    if (comboBox_openingFamily_WD_curvedWall.SelectedIndex == -1)
                    { comboBox_openingFamily_WD_curvedWall.SelectedIndex = 0; }
                    comboBox_openingFamily_WD_curvedWall.Text = Data.OpeningsFamily_WD_curvedWall.Name.ToString();
                }

                // Same pattern for the DD family. Its handler refills comboBox_openingType_DD and
                // may set Data.DD_round.
                comboBox_openingFamily_DD.ItemsSource = Data.OpeningsFamilyNames_DD;
                comboBox_openingFamily_DD.SelectedIndex = -1;
                if (Data.OpeningsFamily_DD != null)
                {
                    for (int j = 0; j < comboBox_openingFamily_DD.Items.Count; j++)
                    {
                        if ((comboBox_openingFamily_DD.Items[j] as string) == Data.OpeningsFamily_DD.Name)
                        {
                            comboBox_openingFamily_DD.SelectedIndex = j;
                            break;
                        }
                    }
                    if (comboBox_openingFamily_DD.SelectedIndex == -1)
                    { comboBox_openingFamily_DD.SelectedIndex = 0; }
                    comboBox_openingFamily_DD.Text = Data.OpeningsFamily_DD.Name.ToString();
                }

                // init combobox for type of family:
                comboBox_openingType_WD_straightWall.ItemsSource = Data.OpeningsFamilySymbolNames_WD_straightWall;
                // Unlike the family combos, the type index is not reset to -1 before the search. A
                // miss therefore keeps whatever index the combo already holds, and only -1 falls
                // back to 0. The search compares against the stored symbol name, while Text is
                // filled from the symbol object's Name.
                if (Data.OpeningsFamilySymbol_WD_straightWall != null)
                {
                    for (int j = 0; j < comboBox_openingType_WD_straightWall.Items.Count; j++)
                    {
                        if ((comboBox_openingType_WD_straightWall.Items[j] as string) == Data.OpeningsFamilySymbolName_WD_straightWall)
                        {
                            comboBox_openingType_WD_straightWall.SelectedIndex = j;
                            break;
                        }
                    }
                    if (comboBox_openingType_WD_straightWall.SelectedIndex == -1)
                    { comboBox_openingType_WD_straightWall.SelectedIndex = 0; }
                    comboBox_openingType_WD_straightWall.Text = Data.OpeningsFamilySymbol_WD_straightWall.Name.ToString();
                }

                // Same search for the curved-wall type, against
                // OpeningsFamilySymbolName_WD_curvedWall.
                comboBox_openingType_WD_curvedWall.ItemsSource = Data.OpeningsFamilySymbolNames_WD_curvedWall;
                if (Data.OpeningsFamilySymbol_WD_curvedWall != null)
                {
                    for (int j = 0; j < comboBox_openingType_WD_curvedWall.Items.Count; j++)
                    {
                        if ((comboBox_openingType_WD_curvedWall.Items[j] as string) == Data.OpeningsFamilySymbolName_WD_curvedWall)
                        {
                            comboBox_openingType_WD_curvedWall.SelectedIndex = j;
                            break;
                        }
                    }
                    if (comboBox_openingType_WD_curvedWall.SelectedIndex == -1)
                    { comboBox_openingType_WD_curvedWall.SelectedIndex = 0; }
                    comboBox_openingType_WD_curvedWall.Text = Data.OpeningsFamilySymbol_WD_curvedWall.Name.ToString();
                }

                // Same search for the DD type, against OpeningsFamilySymbolName_DD.
                comboBox_openingType_DD.ItemsSource = Data.OpeningsFamilySymbolNames_DD;
                if (Data.OpeningsFamilySymbol_DD != null)
                {
                    for (int j = 0; j < comboBox_openingType_DD.Items.Count; j++)
                    {
                        if ((comboBox_openingType_DD.Items[j] as string) == Data.OpeningsFamilySymbolName_DD)
                        {
                            comboBox_openingType_DD.SelectedIndex = j;
                            break;
                        }
                    }
                    if (comboBox_openingType_DD.SelectedIndex == -1)
                    { comboBox_openingType_DD.SelectedIndex = 0; }
                    comboBox_openingType_DD.Text = Data.OpeningsFamilySymbol_DD.Name.ToString();
                }

                // Display units come from the document's length format, so the boxes show values
                // in the project's display unit. For example, an internal offset of 0.5 ft with
                // millimetres as the display unit becomes 152.4 and shows as "152.40".
                FormatOptions formatOptions = Doc.GetUnits().GetFormatOptions(Autodesk.Revit.DB.UnitType.UT_Length);

                // A freshly constructed NumberFormatInfo is culture invariant: "." is the decimal
                // separator. "{0:F}" gives two decimals without grouping, so 1234.5 shows as
                // "1234.50". button_OK_Click parses with the same provider, a comma counting as the
                // decimal point, so the text round-trips. Precision beyond two display decimals is
                // lost on OK.
                System.Globalization.NumberFormatInfo info = new System.Globalization.NumberFormatInfo();
                // F without a precision takes NumberDecimalDigits from the format provider, which
                // is 2 for a new NumberFormatInfo.
                string info1 = "{0:F}";

                double value;

                value = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetX_WD, formatOptions.DisplayUnits);
                textBox_offsetX_WD.Text = string.Format(info, info1, value);

                value = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetY_WD, formatOptions.DisplayUnits);
                textBox_offsetY_WD.Text = string.Format(info, info1, value);

                value = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetX_DD, formatOptions.DisplayUnits);
                textBox_offsetX_DD.Text = string.Format(info, info1, value);

                value = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetY_DD, formatOptions.DisplayUnits);
                // The DD Y offset is shown in the box named offsetZ, and button_OK_Click reads it
                // back from that same box into OpeningOffsetY_DD.
                textBox_offsetZ_DD.Text = string.Format(info, info1, value);

                value = UnitUtils.ConvertFromInternalUnits(Data.OpeningHeight, formatOptions.DisplayUnits);
                textBox_openingHeight_DD.Text = string.Format(info, info1, value);

                #region Checkboxes Init
                // Any OpeningSelectionType other than RevitOpening checks the second radio button,
                // so OK will then save it as HlsOpening.
                if ((Data.OpeningSelectionType == Data.OpeningType.RevitOpening))
                { radioButton_revitOpening.IsChecked = true; }
                else
                { radioButton_hlsOpening.IsChecked = true; }

                // OpeningCommonType is an int. Only the value of ApplicationMode.Magic checks the
                // box, and OK writes back Magic or Standard, so any other stored number becomes
                // Standard after OK.
                if ((Data.OpeningCommonType == (int)ApplicationMode.Magic))
                { checkBox_commonOpening.IsChecked = true; }
                else
                { checkBox_commonOpening.IsChecked = false; }

                if (Data.Autoupdate)
                { checkBox_autoUpdate.IsChecked = true; }
                else
                { checkBox_autoUpdate.IsChecked = false; }
                #endregion

                #region Radiobuttons Init
                // When several flags are true, the first in this order wins: GroundPlanWall,
                // LinkedWalls, Between2Levels, LevelAndHeight. Each SelectedIndex assignment
                // raises comboBox_BaseElements_SelectionChanged, which sets the same grid states
                // and writes the matching flag true again. With no flag set, index 0 from the
                // start of Load stays, and the grids match case 0.
                if (Data.GroundPlanWall)
                {
                    comboBox_BaseElements.SelectedIndex = 2;
                    gridBox_OpeningType.IsEnabled = false;
                    gridBox_2dWall.IsEnabled = true;
                }
                else if (Data.LinkedWalls)
                {
                    comboBox_BaseElements.SelectedIndex = 1;
                    gridBox_OpeningType.IsEnabled = false;
                    gridBox_2dWall.IsEnabled = false;
                }
                else if (Data.Between2Levels)
                {
                    comboBox_BaseElements.SelectedIndex = 3;
                    gridBox_OpeningType.IsEnabled = false;
                    gridBox_2dWall.IsEnabled = false;
                }
                else if (Data.LevelAndHeight)
                {
                    comboBox_BaseElements.SelectedIndex = 4;
                    gridBox_OpeningType.IsEnabled = false;
                    gridBox_2dWall.IsEnabled = false;
                }
                else
                {
                    gridBox_OpeningType.IsEnabled = true;
                    gridBox_2dWall.IsEnabled = false;
                }

                // Only 0 and 1 are handled. Any other value leaves both radio buttons unchecked,
                // and OK then stores 0.
                if (Data.GroundPlanSelectionType == 0) // 2 lines
                { radioButton_2ElementsWall.IsChecked = true; }
                else if (Data.GroundPlanSelectionType == 1) // 3 points
                { radioButton_3PointsWall.IsChecked = true; }
                #endregion
            }
            catch (System.Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc.Message);
                System.Diagnostics.Trace.WriteLine(exc.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
        }

        /// <summary>
        /// OK button clicked.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void button_OK_Click(object sender, RoutedEventArgs e)
        {
            // Any exception in this block, such as a missing selection or unparsable number, is
            // shown in a message box and sets DialogResult false, which closes a window shown with
            // ShowDialog. Data members assigned before the failure keep their new values; only the
            // four base-element flags are put back by the Closed handler.
            try
            {
                #region init information about combobox
                // A combo with no selection yields null here, and reading Name then throws into
                // the catch. For example, picking the first start level leaves the stop-level list
                // empty, so ll1 below is null.
                ListItem sl1 = (ListItem)comboBox_startLevel_WD.SelectedItem;
                Data.StartLevelWD = sl1;
                Data.StartLevelNameWD = sl1.Name;

                ListItem ll1 = (ListItem)comboBox_stopLevel_WD.SelectedItem;
                Data.StopLevelWD = ll1;
                Data.StopLevelNameWD = ll1.Name;

                ListItem sl2 = (ListItem)comboBox_startLevel_DD.SelectedItem;
                Data.StartLevelDD = sl2;
                Data.StartLevelNameDD = sl2.Name;

                ListItem ll2 = (ListItem)comboBox_stopLevel_DD.SelectedItem;
                Data.StopLevelDD = ll2;
                Data.StopLevelNameDD = ll2.Name;

                // Family and type names come from each combo's Text. Each name is stored and then
                // passed to the matching Choose method. The family call comes before its type
                // call, the same order the selection handlers use.
                Data.OpeningsFamilyName_WD_straightWall = comboBox_openingFamily_WD_straightWall.Text;
                Data.ChooseOpeningFamily_WD_straightWall(comboBox_openingFamily_WD_straightWall.Text);
                Data.OpeningsFamilySymbolName_WD_straightWall = comboBox_openingType_WD_straightWall.Text;
                Data.ChooseOpeningFamilySymbol_WD_straightWall(comboBox_openingType_WD_straightWall.Text);

                Data.OpeningsFamilyName_WD_curvedWall = comboBox_openingFamily_WD_curvedWall.Text;
                Data.ChooseOpeningFamily_WD_curvedWall(comboBox_openingFamily_WD_curvedWall.Text);
                Data.OpeningsFamilySymbolName_WD_curvedWall = comboBox_openingType_WD_curvedWall.Text;
                Data.ChooseOpeningFamilySymbol_WD_curvedWall(comboBox_openingType_WD_curvedWall.Text);

                Data.OpeningsFamilyName_DD = comboBox_openingFamily_DD.Text;
                Data.ChooseOpeningFamily_DD(comboBox_openingFamily_DD.Text);
                Data.OpeningsFamilySymbolName_DD = comboBox_openingType_DD.Text;
                Data.ChooseOpeningFamilySymbol_DD(comboBox_openingType_DD.Text);

                // Re-read from the document so the parse below uses the same display unit as Load.
                // For example, "12,5" with millimetres as the display unit becomes 12.5 mm, stored
                // as about 0.041 ft.
                FormatOptions formatOptions = Doc.GetUnits().GetFormatOptions(Autodesk.Revit.DB.UnitType.UT_Length);

                // This must stay the same invariant provider used in Load; a comma typed as the
                // decimal separator counts as the decimal point. An empty box counts as 0. Other
                // text that does not parse throws and aborts saving.
                System.Globalization.NumberFormatInfo info = new System.Globalization.NumberFormatInfo();
                Data.OpeningOffsetX_WD = UnitUtils.ConvertToInternalUnits(double.Parse((textBox_offsetX_WD.Text != "") ? textBox_offsetX_WD.Text.Replace(',', '.') : "0", info), formatOptions.DisplayUnits);
                Data.OpeningOffsetY_WD = UnitUtils.ConvertToInternalUnits(double.Parse((textBox_offsetY_WD.Text != "") ? textBox_offsetY_WD.Text.Replace(',', '.') : "0", info), formatOptions.DisplayUnits);

                Data.OpeningOffsetX_DD = UnitUtils.ConvertToInternalUnits(double.Parse((textBox_offsetX_DD.Text != "") ? textBox_offsetX_DD.Text.Replace(',', '.') : "0", info), formatOptions.DisplayUnits);
                Data.OpeningOffsetY_DD = UnitUtils.ConvertToInternalUnits(double.Parse((textBox_offsetZ_DD.Text != "") ? textBox_offsetZ_DD.Text.Replace(',', '.') : "0", info), formatOptions.DisplayUnits);
                Data.OpeningHeight = UnitUtils.ConvertToInternalUnits(double.Parse((textBox_openingHeight_DD.Text != "") ? textBox_openingHeight_DD.Text.Replace(',', '.') : "0", info), formatOptions.DisplayUnits);

                if (radioButton_revitOpening.IsChecked.Value)
                { Data.OpeningSelectionType = Data.OpeningType.RevitOpening; }
                else
                { Data.OpeningSelectionType = Data.OpeningType.HlsOpening; }

                // All four flags are cleared before the switch. After OK, at most one of them is
                // true, whatever the selection handler set while the user changed the combo.
                bool widthReference = false;
                Data.LevelAndHeight = widthReference;
                Data.Between2Levels = widthReference;
                Data.GroundPlanWall = widthReference;
                Data.LinkedWalls = widthReference;

                // Index meanings follow the order of the list built in OpeningsConfigForm_Load.
                // Index 0, or -1 for no selection, leaves every flag false.
                int i = this.comboBox_BaseElements.SelectedIndex;
                switch (i)
                {
                    case 0: // Wall
                        break;
                    case 1: // External Wall
                        Data.LinkedWalls = true;
                        break;
                    case 2:
                        Data.GroundPlanWall = true;
                        break;
                    case 3:
                        Data.Between2Levels = true;
                        break;
                    case 4:
                        Data.LevelAndHeight = true;
                        break;
                    default:
                        break;
                }

                if (checkBox_commonOpening.IsChecked.Value)
                { Data.OpeningCommonType = (int)ApplicationMode.Magic; }
                else
                { Data.OpeningCommonType = (int)ApplicationMode.Standard; }

                if (checkBox_autoUpdate.IsChecked.Value)
                {
                    Data.Autoupdate = true;
                }
                else
                {
                    Data.Autoupdate = false;
                }

                // GroundPlanSelectionType is assigned twice here, and the second test decides the
                // result. It is 1 when radioButton_3PointsWall is checked and 0 otherwise, so with
                // neither button checked the value is 0.
                if (radioButton_2ElementsWall.IsChecked.Value)
                {
                    Data.GroundPlanSelectionType = 0;
                }
                else { Data.GroundPlanSelectionType = 1; }

                if (radioButton_3PointsWall.IsChecked.Value)
                {
                    Data.GroundPlanSelectionType = 1;
                }
                else
                { Data.GroundPlanSelectionType = 0; }
                #endregion // init data

                #region for database
                // Path under HKEY_CURRENT_USER used by the registry block below, which writes only
                // when this key already exists.
                String PARAM_REGISTRY_PATH = "SOFTWARE\\RALDERIO\\REVIT\\2019\\Openings\\Parameter";
                string GuidParameter = "GUID_project_identifier";
                Guid projectGuid = Guid.Empty;
                // Reads the GUID stored in the document under GuidParameter into projectGuid. Its
                // string form is the row key for the database update below.
                DalroMex.NamedGuidStorage.Get(this.Doc, GuidParameter, out projectGuid, true);

                // Keys name the values written to the MagicOpeningParameter row. The family and
                // symbol entries dereference the resolved objects, so a null family or symbol
                // throws here, before the database is touched. Length values go in as internal
                // units (feet), not as display text.
                Dictionary<string, object> valuesForOpeningParams = new Dictionary<string, object>()
                {
                    {"OpeningCommonType", Data.OpeningCommonType},
                    {"Autoupdate", Data.Autoupdate},
                    {"OpeningSelectionType", Data.OpeningSelectionType},
                    {"OpeningOffsetX_WD", Data.OpeningOffsetX_WD},
                    {"OpeningOffsetY_WD", Data.OpeningOffsetY_WD},
                    {"OpeningsFamilyName_WD_straightWall", Data.OpeningsFamily_WD_straightWall.Name},
                    {"OpeningsFamilySymbolName_WD_straightWall", Data.OpeningsFamilySymbol_WD_straightWall.Name},
                    {"OpeningsFamilyName_WD_curvedWall", Data.OpeningsFamily_WD_curvedWall.Name},
                    {"OpeningsFamilySymbolName_WD_curvedWall", Data.OpeningsFamilySymbol_WD_curvedWall.Name},
                    {"OpeningOffsetX_DD", Data.OpeningOffsetX_DD},
                    {"OpeningOffsetY_DD", Data.OpeningOffsetY_DD},
                    {"OpeningsFamilyName_DD", Data.OpeningsFamily_DD.Name},
                    {"OpeningsFamilySymbolName_DD", Data.OpeningsFamilySymbol_DD.Name},
                    {"LinkedWalls", Data.LinkedWalls},
                    {"GroundPlanWall", Data.GroundPlanWall},
                    {"Between2Levels", Data.Between2Levels},
                    {"StartLevelNameDD", Data.StartLevelNameDD},
                    {"StopLevelNameDD", Data.StopLevelNameDD},
                    {"StartLevelNameWD", Data.StartLevelNameWD},
                    {"StopLevelNameWD", Data.StopLevelNameWD},
                    {"LevelAndHeight", Data.LevelAndHeight},
                    {"OpeningHeight", Data.OpeningHeight}
                };

                // The document path is only written when a new row has to be inserted.
                string docPathName = Doc.PathName;
                VelvaTro.DatabaseHelper dbHelper = new VelvaTro.DatabaseHelper(App.thisApp, App.ConfigDBFilePath);
                dbHelper.BeginTransaction();
                // The row is matched on its projectGuid column. A result of 0 is taken to mean no
                // row matched, so an insert follows. The insert adds projectGuid and docPathName
                // to the same dictionary, values the update did not set.
                int ret = dbHelper.Update("MagicOpeningParameter", valuesForOpeningParams,
                    "projectGuid",
                    projectGuid.ToString());
                if (ret == 0)
                {
                    valuesForOpeningParams["projectGuid"] = projectGuid.ToString();
                    valuesForOpeningParams["docPathName"] = docPathName;

                    dbHelper.Insert("MagicOpeningParameter", valuesForOpeningParams, false);
                }
                // The update and a possible insert are committed together. An exception before
                // this line skips Commit and goes straight to the catch.
                dbHelper.Commit();
                #endregion

                // for registry:
                RegistryKey openingsKey = Registry.CurrentUser;
                // OpenSubKey without a writable flag opens the key read-only and returns null when
                // the path is missing, so here it serves only as an existence test. The writable
                // handle comes from CreateSubKey, which opens the existing key. The if that
                // follows is the body of this using.
                using (RegistryKey existingKey = openingsKey.OpenSubKey(PARAM_REGISTRY_PATH))
                if (existingKey != null) // only if the key for openings is available
                {
                    using (RegistryKey key = Registry.CurrentUser.CreateSubKey(PARAM_REGISTRY_PATH))
                    {
                        // Numbers are written as strings with ToString() under the thread's
                        // current culture, not the UI culture set in the constructor, so the
                        // decimal separator follows the user's regional settings. Lengths are in
                        // internal units, and booleans are DWORD 0 or 1.
                        key.SetValue("openingCommonType", Data.OpeningCommonType.ToString());
                        key.SetValue("autoupdate", ((Data.Autoupdate) ? 1 : 0), RegistryValueKind.DWord);

                        // The enum is saved as its integer value in string form.
                        key.SetValue("openingSelectionType", ((int)Data.OpeningSelectionType).ToString());

                        // WD:
                        key.SetValue("openingOffsetX_WD", Data.OpeningOffsetX_WD.ToString());
                        key.SetValue("openingOffsetY_WD", Data.OpeningOffsetY_WD.ToString());
                        key.SetValue("openingsFamilyName_WD_straightWall", Data.OpeningsFamily_WD_straightWall.Name);
                        key.SetValue("openingsFamilySymbolName_WD_straightWall", Data.OpeningsFamilySymbol_WD_straightWall.Name);
                        key.SetValue("openingsFamilyName_WD_curvedWall", Data.OpeningsFamily_WD_curvedWall.Name);
                        key.SetValue("openingsFamilySymbolName_WD_curvedWall", Data.OpeningsFamilySymbol_WD_curvedWall.Name);

                        // DD:
                        key.SetValue("openingOffsetX_DD", Data.OpeningOffsetX_DD.ToString());
                        key.SetValue("openingOffsetY_DD", Data.OpeningOffsetY_DD.ToString());
                        key.SetValue("openingsFamilyName_DD", Data.OpeningsFamily_DD.Name);
                        key.SetValue("openingsFamilySymbolName_DD", Data.OpeningsFamilySymbol_DD.Name);

                        key.SetValue("linkedWalls", ((Data.LinkedWalls) ? 1 : 0), RegistryValueKind.DWord);
                        key.SetValue("groundPlanWall", ((Data.GroundPlanWall) ? 1 : 0), RegistryValueKind.DWord);
                        key.SetValue("between2Levels", ((Data.Between2Levels) ? 1 : 0), RegistryValueKind.DWord);

                        key.SetValue("startLevelNameDD", Data.StartLevelNameDD);
                        key.SetValue("stopLevelNameDD", Data.StopLevelNameDD);

                        key.SetValue("startLevelNameWD", Data.StartLevelNameWD);
                        key.SetValue("stopLevelNameWD", Data.StopLevelNameWD);

                        key.SetValue("levelAndHeight", ((Data.LevelAndHeight) ? 1 : 0), RegistryValueKind.DWord);
                        key.SetValue("openingHeight", Data.OpeningHeight.ToString());
                    }
                }

                // Setting DialogResult true closes a window shown with ShowDialog and tells the
                // Closed handler to keep the base-element flags.
                DialogResult = true;
            }
            catch (System.Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc.Message);
                System.Diagnostics.Trace.WriteLine(exc.StackTrace);
                System.Diagnostics.Trace.Flush();
                MessageBox.Show(exc.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error);
                DialogResult = false;
            }
        }

        /// <summary>
        /// Runs on every base-element change, including the assignments in OpeningsConfigForm_Load.
        /// Grids are enabled per index as in Load, and the matching Data flag is set at once. The
        /// other flags are never cleared here, so switching from index 2 to 3 leaves both
        /// GroundPlanWall and Between2Levels true until OK clears and resets them or the Closed
        /// handler puts back the saved values.
        /// </summary>
        private void comboBox_BaseElements_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox cb = sender as ComboBox;
            try
            {
                // Skips events raised while the combo has no list or no selected item.
                if (cb != null && cb.ItemsSource != null && cb.SelectedItem != null)
                {
                    int si = cb.SelectedIndex;
                    if (si >= 0)
                    {
                        switch (si)
                        {
                            case 0: // wall
                                gridBox_OpeningType.IsEnabled = true;
                                gridBox_2dWall.IsEnabled = false;
                                break;
                            case 1: // linked wall
                                gridBox_OpeningType.IsEnabled = false;
                                gridBox_2dWall.IsEnabled = false;
                                Data.LinkedWalls = true;
                                break;
                            case 2: // 2d-wall
                                gridBox_OpeningType.IsEnabled = false;
                                gridBox_2dWall.IsEnabled = true;
                                Data.GroundPlanWall = true;
                                break;
                            case 3: // between two levels
                                gridBox_OpeningType.IsEnabled = false;
                                gridBox_2dWall.IsEnabled = false;
                                Data.Between2Levels = true;
                                break;
                            case 4: // level and height
                                gridBox_OpeningType.IsEnabled = false;
                                gridBox_2dWall.IsEnabled = false;
                                Data.LevelAndHeight = true;
                                break;
                            default:
                                break;
                        }
                    }
                }
            }
            catch (System.Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc.Message);
                System.Diagnostics.Trace.WriteLine(exc.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
        }

        /// <summary>
        /// Builds the WD stop-level choices from the levels listed before the chosen start level,
        /// in ItemsSource order. With levels A, B, C, D and start C, the loop adds A and B and
        /// stops at C. If StopLevelNameWD is A, index 0 is chosen; otherwise the last entry, B, is
        /// chosen. Start A gives an empty list and no stop level.
        /// </summary>
        private void ComboBox_startLevel_WD_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox cb = sender as ComboBox;
            try
            {
                if (cb != null && cb.ItemsSource != null && cb.SelectedItem != null)
                {
                    string startlevelName = (cb.SelectedItem as ListItem).Name;

                    if ((startlevelName != null) && (startlevelName != string.Empty))
                    {
                        comboBox_stopLevel_WD.ItemsSource = null;
                        int i = 0;
                        int setIndex = -1;
                        List<ListItem> stopLevelUpLower0list = new List<ListItem>();
                        foreach (ListItem var in cb.ItemsSource)
                        {
                            if (var.Name == startlevelName)
                            {
                                break;
                            }
                            else
                            {
                                // Data.ValueList[i] is the same item as var, because
                                // cb.ItemsSource is Data.ValueList (assigned in Load) and i counts
                                // only the items added so far. This also makes setIndex a valid
                                // position in the new list.
                                if (Data.ValueList[i].Name == Data.StopLevelNameWD)
                                {
                                    setIndex = i;
                                }

                                i++;
                                stopLevelUpLower0list.Add(var);
                            }
                        }

                        comboBox_stopLevel_WD.ItemsSource = stopLevelUpLower0list;
                        comboBox_stopLevel_WD.DisplayMemberPath = "Name";
                        comboBox_stopLevel_WD.SelectedIndex = (setIndex == -1) ? stopLevelUpLower0list.Count - 1 : setIndex;
                    }
                }
            }
            catch (System.Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc.Message);
                System.Diagnostics.Trace.WriteLine(exc.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
        }

        /// <summary>
        /// Same logic as the WD handler, building comboBox_stopLevel_DD and matching against
        /// StopLevelNameDD.
        /// </summary>
        private void ComboBox_startLevel_DD_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox cb = sender as ComboBox;
            try
            {
                if (cb != null && cb.ItemsSource != null && cb.SelectedItem != null)
                {
                    string startlevelName = (cb.SelectedItem as ListItem).Name;

                    if ((startlevelName != null) && (startlevelName != string.Empty))
                    {
                        comboBox_stopLevel_DD.ItemsSource = null;
                        int i = 0;
                        int setIndex = -1;
                        List<ListItem> stopLevelUpLower0list = new List<ListItem>();
                        foreach (ListItem var in cb.ItemsSource)
                        {
                            if (var.Name == startlevelName)
                            {
                                break;
                            }
                            else
                            {
                                if (Data.ValueList[i].Name == Data.StopLevelNameDD)
                                {
                                    setIndex = i;
                                }

                                i++;
                                stopLevelUpLower0list.Add(var);
                            }
                        }

                        comboBox_stopLevel_DD.ItemsSource = stopLevelUpLower0list;
                        comboBox_stopLevel_DD.DisplayMemberPath = "Name";
                        comboBox_stopLevel_DD.SelectedIndex = (setIndex == -1) ? stopLevelUpLower0list.Count - 1 : setIndex;
                    }
                }
            }
            catch (System.Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc.Message);
                System.Diagnostics.Trace.WriteLine(exc.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
        }

        /// <summary>
        /// The wall family have been changed.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void ComboBox_openingFamily_WD_straightWall_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Runs on each straight-wall family selection, including the one made in Load. Data
            // resolves the family, then the type combo is rebound to that family's symbol names
            // with index 0. That selection raises
            // comboBox_openingType_WD_straightWall_SelectionChanged.
            ComboBox cb = sender as ComboBox;
            try
            {
                if (cb != null && cb.ItemsSource != null && cb.SelectedItem != null)
                {
                    string variable = cb.SelectedItem as string;
                    if ((variable != null) && (variable != string.Empty))
                    {
                        Data.ChooseOpeningFamily_WD_straightWall(variable);
                        // Setting null first makes the rebinding take effect even if the property
                        // returns the same list object, because assigning an equal reference is
                        // not treated as a change.
                        comboBox_openingType_WD_straightWall.ItemsSource = null;
                        comboBox_openingType_WD_straightWall.ItemsSource = Data.OpeningsFamilySymbolNames_WD_straightWall;
                        comboBox_openingType_WD_straightWall.SelectedIndex = 0;

                        // A family name containing the substring "rund" copies the X offset text
                        // into the Y box and sets Data.WD_round; any other family clears the flag.
                        if (variable.Contains("rund"))
                        {
                            textBox_offsetY_WD.Text = textBox_offsetX_WD.Text;
                            Data.WD_round = true;
                        }
                        else
                        {
                            Data.WD_round = false;
                        }
                    }
                }
            }
            catch (System.Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc.Message);
                System.Diagnostics.Trace.WriteLine(exc.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
        }

        /// <summary>
        /// The wall family for curved walls have been changed.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void ComboBox_openingFamily_WD_curvedWall_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Same rebinding as the straight-wall handler, for the curved-wall family and type
            // combos.
            ComboBox cb = sender as ComboBox;
            try
            {
                if (cb != null && cb.ItemsSource != null && cb.SelectedItem != null)
                {
                    string variable = cb.SelectedItem as string;
                    if ((variable != null) && (variable != string.Empty))
                    {
                        Data.ChooseOpeningFamily_WD_curvedWall(variable);
                        comboBox_openingType_WD_curvedWall.ItemsSource = null;
                        comboBox_openingType_WD_curvedWall.ItemsSource = Data.OpeningsFamilySymbolNames_WD_curvedWall;
                        comboBox_openingType_WD_curvedWall.SelectedIndex = 0;

                        // Clears the same WD_round flag that the straight-wall handler sets,
                        // whenever a curved-wall family is chosen.
                        Data.WD_round = false;
                    }
                }
            }
            catch (System.Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc.Message);
                System.Diagnostics.Trace.WriteLine(exc.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
        }

        /// <summary>
        /// The wall family for ground plan walls have been changed.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void ComboBox_openingFamily_DD_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox cb = sender as ComboBox;
            try
            {
                if (cb != null && cb.ItemsSource != null && cb.SelectedItem != null)
                {
                    string variable = cb.SelectedItem as string;
                    if ((variable != null) && (variable != string.Empty))
                    {
                        Data.ChooseOpeningFamily_DD(variable);
                        comboBox_openingType_DD.ItemsSource = null;
                        comboBox_openingType_DD.ItemsSource = Data.OpeningsFamilySymbolNames_DD;
                        comboBox_openingType_DD.SelectedIndex = 0;

                        // Same rule for the DD family: a name containing "rund" copies the
                        // offsetX_DD text into the offsetZ box and sets Data.DD_round.
                        if (variable.Contains("rund"))
                        {
                            textBox_offsetZ_DD.Text = textBox_offsetX_DD.Text;
                            Data.DD_round = true;
                        }
                        else
                        {
                            Data.DD_round = false;
                        }
                    }
                }
            }
            catch (System.Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc.Message);
                System.Diagnostics.Trace.WriteLine(exc.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
        }

        private void comboBox_openingType_WD_straightWall_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Resolves the symbol as soon as a type is picked, including index 0 set by the family
            // handler; button_OK_Click resolves it again from Text.
            ComboBox cb = sender as ComboBox;
            try
            {
                if (cb != null && cb.ItemsSource != null && cb.SelectedItem != null)
                {
                    string comboBoxString = cb.SelectedItem as string;
                    if ((comboBoxString != null) && (comboBoxString != string.Empty))
                    {
                        Data.ChooseOpeningFamilySymbol_WD_straightWall(comboBoxString);
                    }
                }
            }
            catch (System.Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc.Message);
                System.Diagnostics.Trace.WriteLine(exc.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
        }

        private void comboBox_openingType_DD_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Same immediate symbol resolution for the DD type combo.
            ComboBox cb = sender as ComboBox;
            try
            {
                if (cb != null && cb.ItemsSource != null && cb.SelectedItem != null)
                {
                    string comboBoxString = cb.SelectedItem as string;
                    if ((comboBoxString != null) && (comboBoxString != string.Empty))
                    {
                        Data.ChooseOpeningFamilySymbol_DD(comboBoxString);
                    }
                }
            }
            catch (System.Exception exc)
            {
                System.Diagnostics.Trace.WriteLine(exc.Message);
                System.Diagnostics.Trace.WriteLine(exc.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
        }

        /// <summary>
        /// Empty handler. In this class the base-element flags are written by
        /// comboBox_BaseElements_SelectionChanged, button_OK_Click and the Closed handler.
        /// </summary>
        private void radioButton_revitWall_Checked(object sender, RoutedEventArgs e)
        {
        }

        private void radioButton_externRevitWall_Checked(object sender, RoutedEventArgs e)
        {
        }

        private void radioButton_groundPlanWall_Checked(object sender, RoutedEventArgs e)
        {
        }

        private void radioButton_between2Levels_Checked(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// No body: the click itself writes nothing to Data. When the window closes without
        /// DialogResult true, the Closed handler puts the base-element flags back.
        /// </summary>
        private void button_cancelForm_Click(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// No body, so ChooseOpeningFamilySymbol_WD_curvedWall is called only in button_OK_Click,
        /// from the combo's Text, unlike the straight-wall and DD types.
        /// </summary>
        private void comboBox_openingType_WD_curvedWall_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }
    }
}
