/*
 * Presents a WPF settings dialog that loads the current option values from the static Data
 * properties into its controls and writes them back only when OK is pressed. The constructor
 * localizes captions, opens the add-in's configuration, fills the window and bypass family lists,
 * restores earlier selections and shows the offset in the document's length display unit. Click
 * handlers enable or disable the dependent options. Button_OK_Click converts the offset text back
 * to feet and sets a true dialog result. Data.ObtainData and Data.Doc must be ready before the
 * dialog is created.
 */
#region namespace
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using log4net;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;

using static SOLNENIA.Configuration;
using static SOLNENIA.Data;

#endregion namespace

namespace SOLNENIA
{ 
    public partial class ConfigHZK : Window
    {
        static private readonly ILog log = LogManager.GetLogger(typeof(ConfigHZK));

        /// <summary>
        /// Meters per foot: feet times 0.3048 gives meters, and meters divided by it gives feet.
        /// This lets Offset stay in feet while the text box shows metric units.
        /// </summary>
        private const double METERS_IN_FEET = 0.3048;

        /// <summary>
        /// The constructor opens this from the assembly path plus ".config". It is separate from
        /// the field of the same name in Configuration.
        /// </summary>
        static System.Configuration.Configuration m_config;

        static private string m_addInPath = typeof(App).Assembly.Location;
        static private string m_addinDirectory = Path.GetDirectoryName(m_addInPath);

        #region local variables

        #endregion local variables

        #region local functions

        #endregion local functions

        #region Constructor
        public ConfigHZK(UIDocument uidoc,IList<string> windowList)
        {
            // Localize must run after InitializeComponent because it writes to named controls,
            // which exist only once the XAML has loaded.
            InitializeComponent();
            Localize();

            // Fills Configuration's own copy of the add-in config; the mapped open below fills
            // this class's separate field.
            InitConfiguration(typeof(App).Assembly.Location);

            ExeConfigurationFileMap map = new ExeConfigurationFileMap();
            map.ExeConfigFilename = typeof(App).Assembly.Location + ".config";

            m_config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);

            // Controls start from the static Data values, so reopening the dialog shows what the
            // last OK stored. Cancelling leaves those values untouched.
            CheckBox_selectMultiple.IsChecked = SelectMultiple;
            CheckBox_withBypass.IsChecked = WithBypass;
            CheckBox_bypassOnTop.IsChecked = BypassOnTop;
            // The two radio buttons are set as complements, so exactly one starts checked.
            RadioButton_selectWindows.IsChecked = !SelectAllWindows;
            RadioButton_selectAllWindows.IsChecked = SelectAllWindows;
            CheckBox_adjustLength.IsChecked = AdjustLength;
            CheckBox_autoFindPipe.IsChecked = AutoFindPipe;
            CheckBox_linkedWindows.IsChecked = LinkedWindows;
            CheckBox_connectMultiselect.IsChecked = ConnectMultiselect;

            // The items are the caller's strings, which lets IndexOf below match saved names by
            // value.
            ListBox_FamilyNames.ItemsSource = windowList;

            // Qualified with Data because the static import of Configuration also brings in a
            // BypassFamilyNames list. This one is the dictionary from family name to template path
            // that ObtainData fills, and it must hold at least one entry here.
            ComboBox_BypassFamilyNames.ItemsSource = Data.BypassFamilyNames;
            ComboBox_BypassFamilyNames.DisplayMemberPath = "Key";
            ComboBox_BypassFamilyNames.SelectedValuePath = "Value";
            // Shows the key but selects by value, the template path. An empty or unknown saved
            // name falls back to the first entry; for example, a saved name that was removed from
            // the XML shows the first family.
            ComboBox_BypassFamilyNames.SelectedValue
                = (SelectedBypassFamilyName == string.Empty || !Data.BypassFamilyNames.ContainsKey(SelectedBypassFamilyName))
                ? ((KeyValuePair<string, string>)ComboBox_BypassFamilyNames.Items[0]).Value
                : Data.BypassFamilyNames[SelectedBypassFamilyName];

            // Saved names missing from the current window list give index -1 and are skipped, so
            // stale selections drop out at the next OK.
            foreach(string name in SelectedFamilyNames)
            {
                int index = ListBox_FamilyNames.Items.IndexOf(name);
                if (index >= 0)
                {
                    object listBoxItem = ListBox_FamilyNames.Items.GetItemAt(index);
                    ListBox_FamilyNames.SelectedItems.Add(listBoxItem);
                }
            }

            //select only
            if (SelectAllWindows)
            {
                // Matches what RadioButton_selectAllWindows_Click would produce, so the initial
                // state agrees with the click handlers.
                CheckBox_selectMultiple.IsEnabled = false;
            }

            //with bypass
            if (CheckBox_withBypass.IsChecked != true)
            {
                // Same rule as CheckBox_withBypass_Click: the bypass position option only applies
                // when a bypass is used.
                CheckBox_bypassOnTop.IsEnabled = false;
            }

            // N with invariant info gives two decimals and comma group separators; for example,
            // 1234.5 becomes "1,234.50". Button_OK_Click parses with a dot decimal and
            // AllowThousands, so that text reads back as 1234.5.
            const string NUMBER_FORMAT = "{0:N}";
            var format = NumberFormatInfo.InvariantInfo;
            var du = Doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;
            // Offset is held in feet. For example, 0.5 ft shows as 0.15 in meters (0.1524
            // rounded), 15.24 in centimeters and 152.40 in millimeters. Any other unit leaves the
            // text box as it was.
            switch (du)
            {
                case DisplayUnitType.DUT_METERS:
                case DisplayUnitType.DUT_METERS_CENTIMETERS:
                    TextBox_offset.Text = string.Format(format, NUMBER_FORMAT, Offset * METERS_IN_FEET); break;
                case DisplayUnitType.DUT_CENTIMETERS:
                    TextBox_offset.Text = string.Format(format, NUMBER_FORMAT, Offset * METERS_IN_FEET * 100); break;
                case DisplayUnitType.DUT_MILLIMETERS:
                    TextBox_offset.Text = string.Format(format, NUMBER_FORMAT, Offset * METERS_IN_FEET * 1000); break;
            }
        }

        #endregion Constructor

        #region public functions

        #endregion public functions

        #region Localize
        internal void Localize()
        {
            // A failed caption lookup is traced with a timestamp and an indented stack trace, then
            // swallowed. Captions after the failing one keep their XAML text and the dialog still
            // opens.
            try
            {
                Title = SOLNENIA.Resources.VelvaTro.Configuration;
                TabItem_copyHeating.Header = SOLNENIA.Resources.VelvaTro.CopyHeating;
                RadioButton_selectAllWindows.Content = SOLNENIA.Resources.VelvaTro.SelectAllWindows;
                RadioButton_selectWindows.Content = SOLNENIA.Resources.VelvaTro.SelectWindowsGroup;
                CheckBox_linkedWindows.Content = SOLNENIA.Resources.VelvaTro.LinkedWindows;
                CheckBox_selectMultiple.Content = SOLNENIA.Resources.VelvaTro.SelectMultiple;
                CheckBox_adjustLength.Content = SOLNENIA.Resources.VelvaTro.AdjustLength;
                Label_offset.Content = SOLNENIA.Resources.VelvaTro.Offset;
                Label_selectWindow.Content = SOLNENIA.Resources.VelvaTro.SelectWindow;

                TabItem_connectHeating.Header = SOLNENIA.Resources.VelvaTro.ConnectHeating;
                CheckBox_connectMultiselect.Content = SOLNENIA.Resources.VelvaTro.ConnectMultiselect;
                CheckBox_withBypass.Content = SOLNENIA.Resources.VelvaTro.WithBypass;
                CheckBox_autoFindPipe.Content = SOLNENIA.Resources.VelvaTro.AutoFindPipe;
                CheckBox_bypassOnTop.Content = SOLNENIA.Resources.VelvaTro.BypassTopRight;
                Label_BypassFamilyNames.Content = SOLNENIA.Resources.VelvaTro.BypassFamilyNames;

            }
            catch (Exception e)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
                Trace.Indent();
                Trace.WriteLine(e.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }
        #endregion Localize

        #region UI event handle functions

        private void Button_OK_Click(object sender, RoutedEventArgs e)
        {
            // IsChecked.Value is read even for disabled check boxes, so a disabled option keeps
            // and saves its last checked state.
            SelectMultiple = CheckBox_selectMultiple.IsChecked.Value;
            SelectAllWindows = RadioButton_selectAllWindows.IsChecked.Value;
            AdjustLength = CheckBox_adjustLength.IsChecked.Value;
            AutoFindPipe = CheckBox_autoFindPipe.IsChecked.Value;
            LinkedWindows = CheckBox_linkedWindows.IsChecked.Value;
            ConnectMultiselect = CheckBox_connectMultiselect.IsChecked.Value;
            WithBypass = CheckBox_withBypass.IsChecked.Value;
            BypassOnTop = CheckBox_bypassOnTop.IsChecked.Value;
            // Saves the key, the family name, rather than the template path, matching the
            // ContainsKey lookup in the constructor. With no selection the previous name is kept.
            object comboSelected = ComboBox_BypassFamilyNames.SelectedItem;
            if (comboSelected is KeyValuePair<string, string>)
            {
                SelectedBypassFamilyName = ((KeyValuePair<string, string>)comboSelected).Key;
            }
            // Rebuilt from the current selection, so an empty selection saves an empty list.
            SelectedFamilyNames.Clear();
            foreach (var item in ListBox_FamilyNames.SelectedItems)
            {
                SelectedFamilyNames.Add(item.ToString());
            }
            var du = Doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;
            var numberFormat = new NumberFormatInfo();
            numberFormat.NumberDecimalSeparator = ".";
            // For other display units, or when the text does not parse, Offset keeps its
            // previous value.
            double value;
            // Inverse of the constructor's conversion; for example, 15 in centimeters gives 15 /
            // 0.3048 × 0.01 ≈ 0.492 ft.
            if (double.TryParse(TextBox_offset.Text, NumberStyles.Float | NumberStyles.AllowThousands, numberFormat, out value))
            switch (du)
            {
                case DisplayUnitType.DUT_METERS:
                case DisplayUnitType.DUT_METERS_CENTIMETERS:
                    Offset = value / METERS_IN_FEET; break;
                case DisplayUnitType.DUT_CENTIMETERS:
                    Offset = value / METERS_IN_FEET * 0.01; break;
                case DisplayUnitType.DUT_MILLIMETERS:
                    Offset = value / METERS_IN_FEET * 0.001; break;
            }
            // ConfigDialog reports the command Succeeded only for a true dialog result.
            DialogResult = true;
            Close();
        }
        #endregion

        /// <summary>
        /// Choosing every window makes the multiple selection option irrelevant, so it is disabled;
        /// its checked state is still saved on OK.
        /// </summary>
        private void RadioButton_selectAllWindows_Click(object sender, RoutedEventArgs e)
        {
            CheckBox_selectMultiple.IsEnabled = false;
        }

        private void RadioButton_selectWindows_Click(object sender, RoutedEventArgs e)
        {
            CheckBox_selectMultiple.IsEnabled = true;
        }

        private void CheckBox_adjustLength_Checked(object sender, RoutedEventArgs e)
        {

        }

        /// <summary>
        /// Runs on click rather than on Checked or Unchecked, so only user toggles reach it; the
        /// constructor sets the initial enabled state itself.
        /// </summary>
        private void CheckBox_withBypass_Click(object sender, RoutedEventArgs e)
        {
            if (CheckBox_withBypass.IsChecked == true)
            {
                CheckBox_bypassOnTop.IsEnabled = true;
            }
            else
            {
                CheckBox_bypassOnTop.IsEnabled = false;
            }
        }
    }
}
