/*
 * Shows a WPF settings window for wall, door and window placement. When it loads it fills its
 * controls from the shared static Data object, and on OK it writes the edited values back to Data,
 * to a per-project database row and, if that key already exists, to a registry key. Lengths are
 * kept in Data in feet and converted to the display unit (meters, centimeters or millimeters) for
 * the text boxes, then converted back on OK, using a decimal separator taken from the document's
 * units. The start-level, door-family and window-family combo boxes get SelectionChanged handlers
 * only after the Loaded handler has made its initial selections, and both OK and Cancel detach
 * them before closing. Most methods catch exceptions and write them to Trace, so a failure leaves
 * the dialog open instead of propagating.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using System.Globalization;
using System.Windows.Controls;
using VelvaTro_Utils;
using System.Threading;
using Microsoft.Win32;

namespace DalroMex
{
  using VelvaTro = DalroMex.Resources.VelvaTro;

  /// <summary>
  /// Interaction logic for ConfigurationDialog.xaml
  /// </summary>
  public partial class ConfigurationDialog : Window
  {
    /// <summary>
    /// Multiplying a length in feet by this gives meters; the centimeter branches use the literal
    /// 30.48 and millimeters use MM_IN_FEET. Example: a stored wall height of 10 ft shows as 3.048
    /// in meters or 3048 in millimeters.
    /// </summary>
    private const double METERS_IN_FEET = 0.3048;
    private const double MM_IN_FEET = 304.8;

    /// <summary>
    /// Document the dialog works on; the OK handler passes this property to the Data.Choose* calls
    /// and to the project lookup, and reads its PathName.
    /// </summary>
    public Document Doc { get; set; }

    public ConfigurationDialog(Document doc)
    {
      try
      {
        // Data is shared static state; giving it the document first lets the Loaded and OK
        // handlers read the document's units through Data.Doc.
        Data.Doc = Doc = doc;

        // Set before InitializeComponent and Localize so that resource strings read afterwards on
        // this thread are requested under the culture held in Data.Language.
        Thread.CurrentThread.CurrentUICulture = Data.Language;

        InitializeComponent();

        // Localize sets Title to the generic configuration text, but the lines after it overwrite
        // Title, so the last matching assignment decides what the window shows.
        Localize();

        // This branded title remains only when the unit is none of meters, meters-and-centimeters,
        // centimeters or millimeters; otherwise one of the branches below replaces it with a
        // unit-specific title.
        Title = "welriria ProjectBOX Revit " + VelvaTro.RibbonTabName;

        // Upload icons and save them in WindowBar
        Image_2lines.Source = (ImageSource)Util.GetEmbeddedImage("DalroMex.Resources.select2LinienWand.png");
        Image_3points.Source = (ImageSource)Util.GetEmbeddedImage("DalroMex.Resources.select3PkteWand.png");

        // Door and window images follow the same pattern; if any lookup or cast throws, the catch
        // below logs it, and the remaining images and the unit title are not set.
        Image_2PointsDoor.Source = (ImageSource)Util.GetEmbeddedImage("DalroMex.Resources.select3PkteTuer.png");
        Image_ArcDoor.Source = (ImageSource)Util.GetEmbeddedImage("DalroMex.Resources.selectBogenTuer.png");
        Image_LeibungDoor.Source = (ImageSource)Util.GetEmbeddedImage("DalroMex.Resources.selectLaibungTuer.png");

        Image_2PointsWindow.Source = (ImageSource)Util.GetEmbeddedImage("DalroMex.Resources.select3PkteFenster.png");
        Image_centerLineWindow.Source = (ImageSource)Util.GetEmbeddedImage("DalroMex.Resources.selectMittellinieFenster.png");
        Image_LeibungWindow.Source = (ImageSource)Util.GetEmbeddedImage("DalroMex.Resources.selectLaibungFenster.png");

        // Both meter display types share one title, matching the conversion factor that the Loaded
        // and OK handlers choose for them.
        if (Data.Unit == DisplayUnitType.DUT_METERS || Data.Unit == DisplayUnitType.DUT_METERS_CENTIMETERS)
        {
          Title = VelvaTro.Configuration_meter;
        }
        else if (Data.Unit == DisplayUnitType.DUT_CENTIMETERS)
        {
          Title = VelvaTro.Configuration_centimeter;
        }
        else if (Data.Unit == DisplayUnitType.DUT_MILLIMETERS)
        {
          Title = VelvaTro.Configuration_millimeter;
        }
      }
      catch (Exception e)
      {
        // Any failure during construction is only traced, so the window is still created and can
        // be shown with whatever was set before the exception.
        System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ e.Message}");
        System.Diagnostics.Trace.Indent();
        System.Diagnostics.Trace.WriteLine(e.StackTrace);
        System.Diagnostics.Trace.Unindent();
        System.Diagnostics.Trace.Flush();
      }
    }

    internal void Localize()
    {
      try
      {
        // The constructor overwrites this right after Localize returns.
        Title = VelvaTro.Configuration;
        Button_cancelForm.Content = VelvaTro.buttonCancel;

        GroupBox_wall.Header = VelvaTro.Wall;
        // The door and window group headers embed the start level name as stored in Data when the
        // dialog opens; they are not refreshed when the start-level combo box changes later.
        GroupBox_door.Header = string.Format(VelvaTro.Door_dialog, Data.StartLevelName);
        GroupBox_window.Header = string.Format(VelvaTro.Window_dialog, Data.StartLevelName);

        // These labels are TextBox controls whose Text holds the caption; they are separate from
        // the TextBox_edit* boxes that carry the numeric values.
        TextBox_material.Text = VelvaTro.Material;
        TextBox_startLevel.Text = VelvaTro.Level_start;
        TextBox_stopLevel.Text = VelvaTro.Level_stop;
        TextBox_wallHeight.Text = VelvaTro.Height;
        RadioButton_3PointsWall.Content = VelvaTro.threePoints;
        RadioButton_2ElementsWall.Content = VelvaTro.twoElements;

        TextBox_doorHeight.Text = VelvaTro.Height;
        TextBox_schwelle.Text = VelvaTro.DoorSill;
        TextBox_floorHeight.Text = VelvaTro.FFBHeight;
        TextBox_doorFamily.Text = VelvaTro.Family;
        TextBox_doorType.Text = VelvaTro.Type;
        RadioButton_2PointsDoor.Content = VelvaTro.twoPoints;
        RadioButton1_LeibungDoor.Content = VelvaTro.DoorSoffit;
        RadioButton_ArcDoor.Content = VelvaTro.ArcDoor;

        TextBox_windowHeight.Text = VelvaTro.Height;
        TextBox_bruestung.Text = VelvaTro.WindowSill;
        TextBox_windowFamily.Text = VelvaTro.Family;
        TextBox_windowType.Text = VelvaTro.Type;
        RadioButton_2PointsWindow.Content = VelvaTro.twoPoints;
        RadioButton_LeibungWindow.Content = VelvaTro.WindowSoffit;
        RadioButton_centerLineWindow.Content = VelvaTro.CenterLine;

        CheckBox_noPolylines.Content = VelvaTro.NoPolylines;
        // Captions only; which of the two wall buttons is checked is decided in the Loaded handler
        // from Data.InsideWall.
        RadioButton_innenWand.Content = VelvaTro.WallTypeInside;
        RadioButton_aussenWand.Content = VelvaTro.WallTypeOutside;
      }
      catch (Exception e)
      {
        System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ e.Message}");
        System.Diagnostics.Trace.Indent();
        System.Diagnostics.Trace.WriteLine(e.StackTrace);
        System.Diagnostics.Trace.Unindent();
        System.Diagnostics.Trace.Flush();
      }
    }

    /// <summary>
    /// Runs once the window is loaded. It binds every combo box to lists already held in Data,
    /// selects the stored choices, formats the stored lengths for display and sets the radio
    /// buttons. Only then does it attach the selection handlers, so these initial selections do not
    /// trigger a level or family reload.
    /// </summary>
    private void ConfigDialog_Loaded(object sender, RoutedEventArgs e)
    {
      try
      {
        // Ebene Start
        ComboBox_startLevel.ItemsSource = Data.LevelList;
        // LevelListItem objects are shown through their Name property; the loop below finds the
        // stored start level by comparing names.
        ComboBox_startLevel.DisplayMemberPath = "Name";
        int index = 0;
        // -1 marks "not found". For levels [L0, L1, L2] and a stored start name L1 the loop leaves
        // indexTmp at 1, while an unknown name falls back to index 0.
        int indexTmp = -1;
        foreach (LevelListItem levelListItem in Data.LevelList)
        {
          if (levelListItem.Name == Data.StartLevelName)
          {
            indexTmp = index;
            break;
          }
          index++;
        }
        ComboBox_startLevel.SelectedIndex = indexTmp == -1 ? 0 : indexTmp; // Basiswert für die Level-Liste ist die untere Ebene falls die Grundeinstellung nicht greift

        // Ebene Ende
        index = 0;
        indexTmp = -1;
        // The stop list holds only the levels that come before the start level in Data.LevelList.
        // Example: with levels [L0, L1, L2, L3], start L2 and stored stop L1, combolist is [L0,
        // L1] and index 1 is selected; with stored stop L3 nothing matches and the last entry, L1,
        // is chosen.
        List<LevelListItem> combolist = new List<LevelListItem>();
        foreach (LevelListItem levelListItem in Data.LevelList)
        {
          // The break comes before the index is recorded, so a stop name matching the start level
          // itself is not selected.
          if (levelListItem.Name == Data.StartLevelName) break; // Abbruch bei der aktuellen Ebene, falls die falsche Reihenfolge von Start und Stop Ebene eingegebene wurde
          if (levelListItem.Name == Data.StopLevelName)
          {
            indexTmp = index;
          }
          index++;
          combolist.Add(levelListItem);
        }
        ComboBox_stopLevel.ItemsSource = combolist;
        ComboBox_stopLevel.DisplayMemberPath = "Name";
        // When the start level is first in the list, combolist is empty and SelectedIndex becomes
        // -1, leaving no stop level selected. Reading its Name in the OK handler then throws into
        // that handler's catch, and DialogResult is not set.
        ComboBox_stopLevel.SelectedIndex = indexTmp == -1 ? combolist.Count - 1 : indexTmp;

        // ComboBox Doors Family
        index = 0;
        // Unlike the level lookup, indexTmp starts at 0 here, so a stored family name missing from
        // the list selects the first entry; when Data.DoorsFamily is null no selection is set at
        // all.
        indexTmp = 0;
        ComboBox_doorFamily.ItemsSource = Data.DoorsFamilyNames; // Muss bereits im Start gesetzt sein
        if (Data.DoorsFamily != null)
        {
          foreach (string s in Data.DoorsFamilyNames)
          {
            if (s == Data.DoorsFamily.Name.ToString())
            {
              indexTmp = index;
              break;
            }
            index++;
          }
          ComboBox_doorFamily.SelectedIndex = indexTmp;
        }

        // ComboBox Doors FamilySymbol
        index = 0;
        indexTmp = 0;
        // The type list shown is whatever Data.DoorsFamilySymbolNames holds now; the door-family
        // handler replaces it only after a later selection change.
        ComboBox_doorType.ItemsSource = Data.DoorsFamilySymbolNames; // Muss bereits im Start gesetzt sein
        if (Data.DoorsFamilySymbol != null)
        {
          foreach (string s in Data.DoorsFamilySymbolNames)
          {
            if (s == Data.DoorsFamilySymbol.Name.ToString())
            {
              indexTmp = index;
              break;
            }
            index++;
          }
          ComboBox_doorType.SelectedIndex = indexTmp;
        }

        // ComboBox Window Family
        index = 0;
        indexTmp = 0;
        // This uses the same lookup as for doors: the first entry when nothing matches, and no
        // selection when the stored family is null.
        ComboBox_windowFamily.ItemsSource = Data.WindowsFamilyNames; // Muss bereits im Start gesetzt sein
        if (Data.WindowsFamily != null)
        {
          foreach (string s in Data.WindowsFamilyNames)
          {
            if (s == Data.WindowsFamily.Name.ToString())
            {
              indexTmp = index;
              break;
            }
            index++;
          }
          ComboBox_windowFamily.SelectedIndex = indexTmp;
        }

        // ComboBox Window FamilySymbol
        index = 0;
        indexTmp = 0;
        ComboBox_windowType.ItemsSource = Data.WindowsFamilySymbolNames; // Muss bereits im Start gesetzt sein
        if (Data.WindowsFamilySymbol != null)
        {
          foreach (string s in Data.WindowsFamilySymbolNames)
          {
            if (s == Data.WindowsFamilySymbol.Name.ToString())
            {
              indexTmp = index;
              break;
            }
            index++;
          }
          ComboBox_windowType.SelectedIndex = indexTmp;
        }

        // ComboBox Material
        index = 0;
        indexTmp = 0;
        // The OK handler later passes ComboBox_material.Text, so when nothing is selected here an
        // empty string reaches Data.ChooseMaterial.
        ComboBox_material.ItemsSource = Data.MaterialNames; // Muss bereits im Start gesetzt sein
        if (Data.Material != null)
        {
          foreach (string s in Data.MaterialNames)
          {
            if (s == Data.Material.Name.ToString())
            {
              indexTmp = index;
              break;
            }
            index++;
          }
          ComboBox_material.SelectedIndex = indexTmp;
        }

        // This is the factor from feet to the displayed unit; for any other unit it stays 1 and
        // values are shown as stored.
        double mFtFactor = 1;
        NumberFormatInfo provider = new NumberFormatInfo();
        // The document's decimal symbol setting is compared by its enum name. Only DST_DOT gives a
        // dot decimal with comma grouping; every other setting, or a null document, gives a comma
        // decimal with dot grouping.
        if (Data.Doc != null && Data.Doc.GetUnits().DecimalSymbol.ToString() == "DST_DOT")
        {
          provider.NumberDecimalSeparator = ".";
          provider.NumberGroupSeparator = ",";
        }
        else
        {
          provider.NumberDecimalSeparator = ",";
          provider.NumberGroupSeparator = ".";
        }

        if (Data.Unit == DisplayUnitType.DUT_METERS || Data.Unit == DisplayUnitType.DUT_METERS_CENTIMETERS)
        {
          mFtFactor = METERS_IN_FEET;
          // NumberDecimalDigits sets how many decimals the N format below prints: 3 for meters, 2
          // for centimeters, 1 for millimeters, and the NumberFormatInfo default of 2 otherwise.
          provider.NumberDecimalDigits = 3;
        }
        else if (Data.Unit == DisplayUnitType.DUT_CENTIMETERS)
        {
          mFtFactor = 30.48;
          provider.NumberDecimalDigits = 2;
        }
        else if (Data.Unit == DisplayUnitType.DUT_MILLIMETERS)
        {
          provider.NumberDecimalDigits = 1;
          mFtFactor = MM_IN_FEET;
        }

        // The N format adds group separators from the provider. Example in millimeters with
        // DST_DOT: a door height of 7 ft times 304.8 is 2133.6 and shows as "2,133.6"; with a
        // comma decimal symbol it shows as "2.133,6".
        string outputFormat = "{0:N}";
        TextBox_editHeight.Text = string.Format(provider, outputFormat, Data.WallHeight * mFtFactor);
        TextBox_editDoorHeight.Text = string.Format(provider, outputFormat, Data.DoorHeight * mFtFactor);
        TextBox_editFloorHeight.Text = string.Format(provider, outputFormat, Data.DoorFloorHeight * mFtFactor);
        TextBox_editWindowHeight.Text = string.Format(provider, outputFormat, Data.WindowHeight * mFtFactor);
        // TextBox_editSchwelle shows Data.DoorHeadheight and TextBox_editBruestung shows
        // Data.WindowHeadheight; the OK handler writes each box back to the same field.
        TextBox_editSchwelle.Text = string.Format(provider, outputFormat, Data.DoorHeadheight * mFtFactor);
        TextBox_editBruestung.Text = string.Format(provider, outputFormat, Data.WindowHeadheight * mFtFactor);

        // Wall 0 maps to RadioButton_2ElementsWall and 1 to RadioButton_3PointsWall. Door and
        // window 0, 1 and 2 map to the buttons in the order below. Any other value leaves the
        // buttons as the XAML set them.
        if (Data.WallSelectionType == 0)
        {
          RadioButton_2ElementsWall.IsChecked = true;
        }
        else if (Data.WallSelectionType == 1)
        {
          RadioButton_3PointsWall.IsChecked = true;
        }

        if (Data.DoorSelectionType == 0)
        {
          RadioButton1_LeibungDoor.IsChecked = true;
        }
        else if (Data.DoorSelectionType == 1)
        {
          RadioButton_ArcDoor.IsChecked = true;
        }
        else if (Data.DoorSelectionType == 2)
        {
          RadioButton_2PointsDoor.IsChecked = true;
        }

        if (Data.WindowSelectionType == 0)
        {
          RadioButton_LeibungWindow.IsChecked = true;
        }
        else if (Data.WindowSelectionType == 1)
        {
          RadioButton_centerLineWindow.IsChecked = true;
        }
        else if (Data.WindowSelectionType == 2)
        {
          RadioButton_2PointsWindow.IsChecked = true;
        }

        CheckBox_noPolylines.IsChecked = Data.NoPolylines;

        // Both buttons are set explicitly, so exactly one of the pair is checked whatever the XAML
        // default was.
        if (Data.InsideWall) // default inside
        {
          RadioButton_innenWand.IsChecked = true;
          RadioButton_aussenWand.IsChecked = false;
        }
        else
        {
          RadioButton_aussenWand.IsChecked = true;
          RadioButton_innenWand.IsChecked = false;
        }

        // eventhandlers activate
        ComboBox_startLevel.SelectionChanged += ComboBox_startLevel_SelectionChanged;
        // These handlers are attached only after all the SelectedIndex assignments above. If they
        // were attached earlier, setting the family index would run the family handler and reset
        // the type combo box to its first entry.
        ComboBox_doorFamily.SelectionChanged += ComboBox_doorFamily_SelectionChanged;
        ComboBox_windowFamily.SelectionChanged += ComboBox_windowFamily_SelectionChanged;
      }
      catch (Exception ex)
      {
        System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ ex.Message}");
        System.Diagnostics.Trace.Indent();
        System.Diagnostics.Trace.WriteLine(ex.StackTrace);
        System.Diagnostics.Trace.Unindent();
        System.Diagnostics.Trace.Flush();
      }
    }

    /// <summary>
    /// Copies the dialog's state into Data, then stores it per project in the configuration
    /// database and, when the key already exists, in the registry. It then closes the dialog with
    /// DialogResult true. Any exception stops the sequence at that point and leaves the dialog
    /// open, and the Data fields already assigned keep their new values.
    /// </summary>
    private void BtnDialogOk_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        // SelectedItem is null when nothing is selected, for example with an empty stop-level
        // list, and reading Name then throws into the catch below.
        Data.StartLevelName = (ComboBox_startLevel.SelectedItem as LevelListItem).Name;
        Data.StopLevelName = (ComboBox_stopLevel.SelectedItem as LevelListItem).Name;
        // The combo boxes' Text is passed, which for these lists is the selected name or an empty
        // string; each family is chosen before its type, the same order the family handlers use.
        Data.ChooseMaterial(Doc, ComboBox_material.Text);
        Data.ChooseWindowFamily(Doc, ComboBox_windowFamily.Text);
        Data.ChooseWindowFamilySymbol(ComboBox_windowType.Text);
        Data.ChooseDoorFamily(Doc, ComboBox_doorFamily.Text);
        Data.ChooseDoorFamilySymbol(ComboBox_doorType.Text);

        double mFtFactor = 1;
        // This uses the same provider and factor as the Loaded handler, so parsing accepts the
        // format the text boxes were filled with, including group separators.
        NumberFormatInfo provider = new NumberFormatInfo();
        if (Data.Doc != null && Data.Doc.GetUnits().DecimalSymbol.ToString() == "DST_DOT")
        {
          provider.NumberDecimalSeparator = ".";
          provider.NumberGroupSeparator = ",";
        }
        else
        {
          provider.NumberDecimalSeparator = ",";
          provider.NumberGroupSeparator = ".";
        }

        if (Data.Unit == DisplayUnitType.DUT_METERS || Data.Unit == DisplayUnitType.DUT_METERS_CENTIMETERS)
        {
          mFtFactor = METERS_IN_FEET;
          provider.NumberDecimalDigits = 3;
        }
        else if (Data.Unit == DisplayUnitType.DUT_CENTIMETERS)
        {
          mFtFactor = 30.48;
          provider.NumberDecimalDigits = 2;
        }
        else if (Data.Unit == DisplayUnitType.DUT_MILLIMETERS)
        {
          provider.NumberDecimalDigits = 1;
          mFtFactor = MM_IN_FEET;
        }
        
        // Empty text parses as 0, and dividing by the factor returns the value to feet. Example in
        // centimeters: "250,00" with a comma decimal symbol parses to 250, and 250 / 30.48 is
        // about 8.2021 ft. Text that does not parse throws FormatException, and the heights
        // assigned before it keep their new values.
        Data.WallHeight = double.Parse(TextBox_editHeight.Text != "" ? TextBox_editHeight.Text : "0", provider) / mFtFactor;
        Data.DoorHeight = double.Parse(TextBox_editDoorHeight.Text != "" ? TextBox_editDoorHeight.Text : "0", provider) / mFtFactor;
        Data.DoorFloorHeight = double.Parse(TextBox_editFloorHeight.Text != "" ? TextBox_editFloorHeight.Text : "0", provider) / mFtFactor;
        Data.WindowHeight = double.Parse(TextBox_editWindowHeight.Text != "" ? TextBox_editWindowHeight.Text : "0", provider) / mFtFactor;
        Data.DoorHeadheight = double.Parse(TextBox_editSchwelle.Text != "" ? TextBox_editSchwelle.Text : "0", provider) / mFtFactor;
        Data.WindowHeadheight = double.Parse(TextBox_editBruestung.Text != "" ? TextBox_editBruestung.Text : "0", provider) / mFtFactor;

        // If neither wall button is checked, the stored selection type is left unchanged; the door
        // and window chains below behave the same way.
        if (RadioButton_2ElementsWall.IsChecked == true)
        {
          Data.WallSelectionType = 0;
        }
        else if (RadioButton_3PointsWall.IsChecked == true)
        {
          Data.WallSelectionType = 1;
        }

        if (RadioButton1_LeibungDoor.IsChecked == true)
        {
          Data.DoorSelectionType = 0;
        }
        else if (RadioButton_ArcDoor.IsChecked == true)
        {
          Data.DoorSelectionType = 1;
        }
        else if (RadioButton_2PointsDoor.IsChecked == true)
        {
          Data.DoorSelectionType = 2;
        }

        if (RadioButton_LeibungWindow.IsChecked == true)
        {
          Data.WindowSelectionType = 0;
        }
        else if (RadioButton_centerLineWindow.IsChecked == true)
        {
          Data.WindowSelectionType = 1;
        }
        else if (RadioButton_2PointsWindow.IsChecked == true)
        {
          Data.WindowSelectionType = 2;
        }

        if (CheckBox_noPolylines.IsChecked == true)
        {
          Data.NoPolylines = true;
        }
        else
        {
          Data.NoPolylines = false;
        }

        // InsideWall and OutsideWall are each read from their own button, so both flags are
        // stored.
        if (RadioButton_innenWand.IsChecked == true)
          Data.InsideWall = true;
        else
          Data.InsideWall = false;

        if (RadioButton_aussenWand.IsChecked == true)
          Data.OutsideWall = true;
        else
          Data.OutsideWall = false;

      // attribute is the name passed to NamedGuidStorage.Get; the registry path is used further
      // down only if that key already exists.
      string subkey = "SOFTWARE\\RALDERIO\\REVIT\\2020\\MagicWall\\Parameter";
      string attribute = "GUID_project_identifier";
      // As an out parameter, ProjGuid is always assigned by NamedGuidStorage.Get; its string form
      // keys this project's row in MagicWallParameter.
      Guid ProjGuid = new Guid();

      // Get Name Guid of current project
            // Search for the guid of the current project
      NamedGuidStorage.Get(Doc, attribute, out ProjGuid, true);

      // These are the column values for the database row. The material, family and type names are
      // read through Data's objects, so a null Material, family or symbol throws here, before
      // anything is written.
      Dictionary<string, object> _params = new Dictionary<string, object>()
            {
            ["WallSelectionType"] = Data.WallSelectionType,
            ["DoorSelectionType"] = Data.DoorSelectionType,
            ["WindowSelectionType"] = Data.WindowSelectionType,
            ["DoorHeadheight"] = Data.DoorHeadheight,
            ["DoorFloorHeight"] = Data.DoorFloorHeight,
            ["WindowHeadheight"] = Data.WindowHeadheight,
            ["WallHeight"] = Data.WallHeight,
            ["DoorHeight"] = Data.DoorHeight,
            ["WindowHeight"] = Data.WindowHeight,
            ["StartLevelName"] = Data.StartLevelName,
            ["StopLevelName"] = Data.StopLevelName,
            ["MaterialName"] =Data.Material.Name,
            ["WindowsFamilyName"] = Data.WindowsFamily.Name,
            ["WindowsFamilySymbolName"] = Data.WindowsFamilySymbol.Name,
            ["DoorsFamilyName"] = Data.DoorsFamily.Name,
            ["DoorsFamilySymbolName"] = Data.DoorsFamilySymbol.Name,
            ["InsideWall"] = Data.InsideWall,
            ["OutsideWall"] = Data.OutsideWall,
            ["NoPolylines"] = Data.NoPolylines,
            };

                  // This is an update-or-insert in one transaction. Only when Update on
                  // projectGuid returns 0 is a new row inserted, with projectGuid and docPathName
                  // added, so an existing row keeps the path name it was inserted with.
                  string pathName = Doc.PathName;
                  global::VelvaTro.DatabaseHelper dB = new global::VelvaTro.DatabaseHelper(App.ConfigDBFilePath);
                  dB.BeginTransaction();
                  if (dB.Update("MagicWallParameter", _params, "projectGuid", ProjGuid.ToString()) == 0)
                  {
                    _params["projectGuid"] = ProjGuid.ToString();
                    _params["docPathName"] = pathName;
                    dB.Insert("MagicWallParameter", _params, false);
                  }
                  // If Update or Insert throws, Commit is not reached and the exception goes to
                  // the catch below.
                  dB.Commit();

            // OpenSubKey only tests whether the key exists under HKEY_CURRENT_USER, opening it
            // read-only; CreateSubKey then opens the same key for writing. When the key is
            // missing, nothing is written to the registry.
            using (RegistryKey existingKey = Registry.CurrentUser.OpenSubKey(subkey))
            if (existingKey != null)
            {
              using (RegistryKey regkey = Registry.CurrentUser.CreateSubKey(subkey))
              {
                // Lengths go to the registry in feet, as strings formatted with the thread's
                // current culture. Selection types are written as ints, and the two wall flags are
                // written explicitly as DWORD 0 or 1.
                regkey.SetValue("decimalSymbolType", Data.Doc.GetUnits().DecimalSymbol.ToString());

                regkey.SetValue("wallSelectionType", Data.WallSelectionType);
                regkey.SetValue("doorSelectionType", Data.DoorSelectionType);
                regkey.SetValue("windowSelectionType", Data.WindowSelectionType);
                regkey.SetValue("doorHeadheight", Data.DoorHeadheight.ToString());
                regkey.SetValue("doorFloorHeight", Data.DoorFloorHeight.ToString());
                regkey.SetValue("windowHeadheight", Data.WindowHeadheight.ToString());
                regkey.SetValue("wallHeight", Data.WallHeight.ToString());
                regkey.SetValue("doorHeight", Data.DoorHeight.ToString());
                regkey.SetValue("windowHeight", Data.WindowHeight.ToString());
                regkey.SetValue("startLevelName", Data.StartLevelName);
                regkey.SetValue("stopLevelName", Data.StopLevelName);
                regkey.SetValue("materialName", Data.Material.Name.ToString());
                regkey.SetValue("windowsFamilyName", Data.WindowsFamily.Name.ToString());
                regkey.SetValue("windowsFamilySymbolName", Data.WindowsFamilySymbol.Name.ToString());
                regkey.SetValue("doorsFamilyName", Data.DoorsFamily.Name.ToString());
                regkey.SetValue("doorsFamilySymbolName", Data.DoorsFamilySymbol.Name.ToString());
                regkey.SetValue("insideWall", Data.InsideWall ? 1 : 0, RegistryValueKind.DWord);
                regkey.SetValue("outsideWall", Data.OutsideWall ? 1 : 0, RegistryValueKind.DWord);
              }
            }
            // The same three handlers are removed as in Cancel, so selection changes after this
            // point no longer call Data.ChooseDoorFamily or Data.ChooseWindowFamily.
            ComboBox_startLevel.SelectionChanged -= ComboBox_startLevel_SelectionChanged;
            ComboBox_doorFamily.SelectionChanged -= ComboBox_doorFamily_SelectionChanged;
            ComboBox_windowFamily.SelectionChanged -= ComboBox_windowFamily_SelectionChanged;
            // Setting DialogResult closes a window shown with ShowDialog and makes that call
            // return true; it is reached only when every step above succeeded.
            DialogResult = true;
      }
      catch (Exception ex)
      {
        System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ ex.Message}");
        System.Diagnostics.Trace.Indent();
        System.Diagnostics.Trace.WriteLine(ex.StackTrace);
        System.Diagnostics.Trace.Unindent();
        System.Diagnostics.Trace.Flush();
      }
    }

    private void Window_ContentRendered(object sender, EventArgs e)
    {
    }

    /// <summary>
    /// Cancel leaves Data's lengths and selection types untouched. The family handlers, however,
    /// call Data.ChooseDoorFamily and Data.ChooseWindowFamily directly, and whatever those calls
    /// changed in Data is not undone here.
    /// </summary>
    private void Button_cancelForm_Click(object sender, RoutedEventArgs e)
    {
      ComboBox_startLevel.SelectionChanged -= ComboBox_startLevel_SelectionChanged;
      ComboBox_doorFamily.SelectionChanged -= ComboBox_doorFamily_SelectionChanged;
      ComboBox_windowFamily.SelectionChanged -= ComboBox_windowFamily_SelectionChanged;

      DialogResult = false;
    }

    /// <summary>
    /// The data in the Second comboBox gets dynamicaly adapted to the data in the first comboBox
    /// </summary>
    public void ComboBox_startLevel_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      try
      {
        /// Call on every changed event
        ComboBox cB = sender as ComboBox;

        if (cB != null && cB.ItemsSource != null && cB.SelectedItem != null)
        {
          #region Startebene wurde geändert
          // The sender is the start-level combo box, whose items are LevelListItem objects.
          string stB = (cB.SelectedItem as LevelListItem).Name;

          if (stB != null && stB != string.Empty)
          {
            // Die gewünschte Stopp Ebene bleibt enthalten falls dies möglich ist
            ComboBox_stopLevel.ItemsSource = null;
            int index = 0;
            int indexTmp = -1;
            List<LevelListItem> combolist = new List<LevelListItem>();
            foreach (LevelListItem levelListItem in cB.ItemsSource)
            {
              if (levelListItem.Name == stB) break; // Abbruch bei der aktuellen Ebene, falls der User Start- und Stopp Level vertauscht 
              // cB.ItemsSource is Data.LevelList, bound in the Loaded handler, so
              // Data.LevelList[index] is the same level as levelListItem. The match is against the
              // stored Data.StopLevelName, not the current stop selection. Example: with levels
              // [L0, L1, L2, L3] and stored stop L1, a new start L3 gives [L0, L1, L2] with L1
              // selected, while a new start L1 gives [L0] and selects L0.
              if (Data.LevelList[index].Name == Data.StopLevelName)
              {
                indexTmp = index;
              }
              index++;
              combolist.Add(levelListItem);
            }
            ComboBox_stopLevel.ItemsSource = combolist;
            ComboBox_stopLevel.DisplayMemberPath = "Name";
            // Setze die gewünschte Ebene
            ComboBox_stopLevel.SelectedIndex = indexTmp == -1 ? combolist.Count - 1 : indexTmp;
          }
          #endregion
        }
      }
      catch (Exception ex)
      {
        System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ ex.Message}");
        System.Diagnostics.Trace.Indent();
        System.Diagnostics.Trace.WriteLine(ex.StackTrace);
        System.Diagnostics.Trace.Unindent();
        System.Diagnostics.Trace.Flush();
      }
    }

    /// <summary>
    /// The data in the Second comboBox gets dynamicaly adapted to the data in the first comboBox
    /// </summary>
    public void ComboBox_doorFamily_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      try
      {
        /// Call on every changed event
        ComboBox cB = sender as ComboBox;

        if (cB != null && cB.ItemsSource != null && cB.SelectedItem != null)
        {
          #region Door Familie geändert

          // Family items are plain strings from Data.DoorsFamilyNames, so the as-cast yields the
          // family name.
          string fN = cB.SelectedItem as string;

          if (fN != null && fN != string.Empty)
          {
            // Lese die Typen der Familie neu ein
            Data.ChooseDoorFamily(Doc, fN);

            // Setting null first makes the combo box rebind even when Data.DoorsFamilySymbolNames
            // is the same list object it already showed; the first type is then selected.
            ComboBox_doorType.ItemsSource = null;
            ComboBox_doorType.ItemsSource = Data.DoorsFamilySymbolNames;
            ComboBox_doorType.SelectedIndex = 0;
          }
          #endregion
        }
      }
      catch (Exception ex)
      {
        System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ ex.Message}");
        System.Diagnostics.Trace.Indent();
        System.Diagnostics.Trace.WriteLine(ex.StackTrace);
        System.Diagnostics.Trace.Unindent();
        System.Diagnostics.Trace.Flush();
      }
    }

    private static void ComboBox_doorType_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      try
      {
        /// Call on every changed event
        ComboBox cB = sender as ComboBox;

        if (cB != null && cB.ItemsSource != null)
        {
          _ = cB.SelectedItem;
        }
      }
      catch (Exception ex)
      {
        System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ ex.Message}");
        System.Diagnostics.Trace.Indent();
        System.Diagnostics.Trace.WriteLine(ex.StackTrace);
        System.Diagnostics.Trace.Unindent();
        System.Diagnostics.Trace.Flush();
      }
    }

    /// <summary>
    /// The data in the Second comboBox gets dynamicaly adapted to the data in the first comboBox
    /// </summary>
    public void ComboBox_windowFamily_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      try
      {
        /// Call on every changed event
        ComboBox cB = sender as ComboBox;

        if (cB != null && cB.ItemsSource != null && cB.SelectedItem != null)
        {
          #region WindowsFamily geändert

          string fN = cB.SelectedItem as string;

          if (fN != null && fN != string.Empty)
          {
            // Lese die Typen der Familie neu ein
            Data.ChooseWindowFamily(Doc, fN);

            // This is the same rebind and first-type selection as for doors, applied to the window
            // type list.
            ComboBox_windowType.ItemsSource = null;
            ComboBox_windowType.ItemsSource = Data.WindowsFamilySymbolNames;
            ComboBox_windowType.SelectedIndex = 0;
          }
          #endregion
        }
      }
      catch (Exception ex)
      {
        System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ ex.Message}");
        System.Diagnostics.Trace.Indent();
        System.Diagnostics.Trace.WriteLine(ex.StackTrace);
        System.Diagnostics.Trace.Unindent();
        System.Diagnostics.Trace.Flush();
      }
    }

    public static void ComboBox_windowType_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      try
      {
        /// Call on every changed event
        ComboBox cB = sender as ComboBox;

        if (cB != null && cB.ItemsSource != null)
        {
          _ = cB.SelectedItem;
        }
      }
      catch (Exception ex)
      {
        System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ ex.Message}");
        System.Diagnostics.Trace.Indent();
        System.Diagnostics.Trace.WriteLine(ex.StackTrace);
        System.Diagnostics.Trace.Unindent();
        System.Diagnostics.Trace.Flush();
      }
    }
  }
}
