/*
 * Drives the add-in's commands, startup and event handlers against a model read from
 * magicwall.xml, checking the elements, dialogs, registry values and database rows they leave.
 * Open rebuilds everything shared: the document, the queued picks, the static Data settings, a
 * private copy of the configuration database, the recorded dialogs and the ribbon tabs. The
 * command tests call Run with picks queued in the order the command asks for them. They find what
 * it created through Added, which relies on the model's own elements having ids below 1000. The
 * other tests write settings through DatabaseHelper or the registry and read them back through
 * Data, App and the event handlers.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Microsoft.Win32;
using Xunit;

// Data, App and the database connection are static: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DalroMex.Tests
{
    public class MagicWallTests
    {
        /// <summary>
        /// Dir is the test assembly's folder; Source is three levels above it, where the model, the
        /// shared-parameter file and the XML data are read from.
        /// </summary>
        static readonly string Dir = Path.GetDirectoryName(typeof(MagicWallTests).Assembly.Location);
        static readonly string Source = Path.Combine(Dir, "..", "..", "..");

        Document doc;
        string message;

        /// <summary>
        /// Opens the test model with the given picks, resets the settings that Data keeps between
        /// commands and points the add-in at a fresh copy of the shipped database.
        /// </summary>
        ExternalCommandData Open(params Reference[] picks)
        {
            // The shared-parameter file is set before the document is built from XML.
            Application app = new Application { SharedParametersFilename = Path.Combine(Source, "shared-parameters.txt") };
            doc = Document.FromXml(File.ReadAllText(Path.Combine(Source, "magicwall.xml")), app);
            UIApplication uiapp = new UIApplication(app) { ActiveUIDocument = new UIDocument(doc) };
            // The picks are served first in, first out; a command that asks for more than were
            // queued gets none and, as the cancel test shows, returns Cancelled.
            foreach (Reference r in picks)
                uiapp.ActiveUIDocument.Selection.Picks.Enqueue(r);
            // Data is static and keeps its values between commands, so each test starts from these
            // defaults: inside wall, no height, no configured families or levels.
            Data.DoorsFamily = null; Data.DoorsFamilySymbol = null; Data.WindowsFamily = null; Data.WindowsFamilySymbol = null;
            Data.Material = null; Data.MaterialName = null; Data.MaterialNames = new List<string>();
            Data.StartLevelName = null; Data.StopLevelName = null;
            Data.WallHeight = 0; Data.InsideWall = true; Data.OutsideWall = false;
            // A new file name per call, so no test sees another test's rows.
            string db = Path.Combine(Path.GetTempPath(), "magicwall-" + Guid.NewGuid() + ".db3");
            File.Copy(Path.Combine(Dir, "..", "ConfigurationData.db3"), db);
            // The commands and every DatabaseHelper built below use this static path.
            App.ConfigDBFilePath = db;
            // TaskDialog.Shown collects the texts of the dialogs shown, so assertions on it see
            // only this test's dialogs.
            TaskDialog.Shown.Clear();
            // Startup creates the MagicWall tab, so tabs left by an earlier test are removed
            // first.
            Autodesk.Windows.ComponentManager.Ribbon.Tabs.Clear();
            return new ExternalCommandData(uiapp);
        }

        /// <summary>
        /// A pick on element id at (x, y, 0).
        /// </summary>
        static Reference Pick(int id, double x, double y) { return new Reference(new ElementId(id), new XYZ(x, y, 0)); }

        T Added<T>() where T : Element
        {
            // Single fails when the command created no element of the type, or more than one.
            return new FilteredElementCollector(doc).OfClass(typeof(T)).Cast<T>().Single(e => e.Id.IntegerValue >= 1000);
        }

        [Fact]
        public void Startup_builds_the_ribbon_and_CreateWall_is_refused_at_the_licence_check()
        {
            ExternalCommandData data = Open(Pick(60, 5, 20), Pick(60, 6, 20.5));
            // Written before startup so that OnStartup reads these values into Data.
            using (RegistryKey reg = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\RALDERIO\REVIT\2020\MagicWall\Parameter"))
            {
                reg.SetValue("timestamp", 20160211, RegistryValueKind.DWord);
                reg.SetValue("doorsFamilySymbolName", "885 x 2010");
                reg.SetValue("windowsFamilyName", "Fenster 1-flg - Variabel");
            }
            UIControlledApplication uic = new UIControlledApplication(data.Application);
            Assert.Equal(Result.Succeeded, new App().OnStartup(uic));
            // The saved names are read back under their own names.
            Assert.Equal("885 x 2010", Data.DoorsFamilySymbolName);
            Assert.Equal("Fenster 1-flg - Variabel", Data.WindowsFamilyName);
            RibbonPanel panel = uic.GetRibbonPanels("MagicWall").Single();
            // The names appear in the order of the AddButton calls in CreateRibbonPanel.
            Assert.Equal(new[] { "CreateWall", "CreateDoor", "CreateWindow", "ConfigDialog" }, panel.GetItems().Select(i => i.Name));

            // There is no valid licence here, so Execute returns Cancelled after the licence
            // dialog and the empty change log shows the document was left as it was; the other
            // tests call Run instead.
            Assert.False(Manager.Instance.IsValidLicense(true));
            string message = "";
            Assert.Equal(Result.Cancelled, new CreateWall().Execute(data, ref message, new ElementSet()));
            Assert.Contains(TaskDialog.Shown, s => s.Contains("License Instructions"));
            Assert.Empty(doc.ChangeLog);
        }

        [Fact]
        public void Startup_writes_default_lengths_that_read_back_as_written()
        {
            ExternalCommandData data = Open();
            // Removes the whole key, and does not throw when it is missing, so startup writes its
            // defaults.
            Registry.CurrentUser.DeleteSubKeyTree(@"SOFTWARE\RALDERIO\REVIT\2020\MagicWall", false);
            System.Globalization.CultureInfo culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            // The defaults are written and read under the invariant culture; the finally block
            // restores the thread's culture even if startup throws.
            System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture;
            try { Assert.Equal(Result.Succeeded, new App().OnStartup(new UIControlledApplication(data.Application))); }
            finally { System.Threading.Thread.CurrentThread.CurrentCulture = culture; }
            // 6.56167979002625 ft is 2000 mm / 304.8, and 429's 2.95275590551181 ft is 900 mm /
            // 304.8, compared to 12 digits.
            Assert.Equal(6.56167979002625, Data.DoorHeight, 12);
            Assert.Equal(2.95275590551181, Data.WindowHeadheight, 12);
        }

        [Fact]
        public void CreateWall_between_two_parallel_lines()
        {
            // Both picks are on element 60, at y 20 and y 20.5, half a foot apart.
            ExternalCommandData data = Open(Pick(60, 5, 20), Pick(60, 6, 20.5));
            // The small arc 0.4 ft below the first pick does not hold it, so the line stays picked.
            Data.WallSelectionType = 0;
            Assert.Equal(Result.Succeeded, new CreateWall().Run(data, ref message));

            Wall wall = Added<Wall>();
            Curve c = (wall.Location as LocationCurve).Curve;
            // The ends are sorted, so the assertion holds whichever way the wall was drawn.
            Assert.Equal(new[] { 0.0, 12.0 }, new[] { c.GetEndPoint(0).X, c.GetEndPoint(1).X }.OrderBy(x => x).Select(x => Math.Round(x, 6)));
            // 20.25 is midway between the picks at y 20 and y 20.5, and 446's 0.5 ft width is
            // their distance.
            Assert.Equal(20.25, c.GetEndPoint(0).Y, 6);
            // 0.5 ft = 152 mm, inside-wall prefix of magicWallData.xml; top at the stop level.
            Assert.Equal("IW_Generisch - 152 mm", wall.WallType.Name);
            Assert.Equal(0.5, wall.WallType.Width, 6);
            // The command sets the wall's mark, here with the number 1.
            Assert.Equal("CAX_autoWall_1", wall.get_Parameter(BuiltInParameter.ALL_MODEL_MARK).AsString());
            // The top constraint is the element with id 2, and 449 reads the unconnected height as
            // 9 ft.
            Assert.Equal(2, wall.get_Parameter(BuiltInParameter.WALL_HEIGHT_TYPE).AsElementId().IntegerValue);
            Assert.Equal(9, wall.get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM).AsDouble(), 6);
        }

        [Fact]
        public void CreateWall_from_three_points_with_a_height_on_one_level()
        {
            // The first two picks are on element 60 along y 20; the third, at y 20.5, lies on one
            // side of that line.
            ExternalCommandData data = Open(Pick(60, 1, 20), Pick(60, 9, 20), Pick(60, 3, 20.5));
            Data.WallSelectionType = 1;
            Data.StartLevelName = Data.StopLevelName = "EG";
            // With the start and stop level both "EG", this height becomes the wall's unconnected
            // height, as 466 checks.
            Data.WallHeight = 3;
            Assert.Equal(Result.Succeeded, new CreateWall().Run(data, ref message));

            Wall wall = Added<Wall>();
            Curve c = (wall.Location as LocationCurve).Curve;
            Assert.Equal(10, c.Length, 6);
            // The wall's line is at y 20.25, half the 0.5 ft width from the picked line toward the
            // third pick at y 20.5.
            Assert.Equal(20.25, c.GetEndPoint(1).Y, 6);
            Assert.Equal("IW_Generisch - 152 mm", wall.WallType.Name);
            Assert.Equal(3, wall.get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM).AsDouble(), 6);

            // A line in a block keeps its end point: the arc after the block does not hold the pick.
            data = Open(Pick(63, 31, 20));
            // The pick at (31, 20) on element 63 comes back as the point (30, 20, 0).
            Assert.True(new PickElements().PickOnePoint(data.Application.ActiveUIDocument, "").IsAlmostEqualTo(new XYZ(30, 20, 0)));
        }

        [Fact]
        public void CreateWall_on_one_level_without_a_height_keeps_its_unconnected_height()
        {
            // WallHeight stays 0 from Open, so the command has no height to set.
            ExternalCommandData data = Open(Pick(60, 1, 20), Pick(60, 9, 20), Pick(60, 3, 20.5));
            Data.WallSelectionType = 1;
            Data.StartLevelName = Data.StopLevelName = "EG";
            Assert.Equal(Result.Succeeded, new CreateWall().Run(data, ref message));
            // The top is not attached to the base level, which would give a wall of no height.
            Assert.NotEqual(0, Added<Wall>().get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM).AsDouble(), 6);
        }

        [Fact]
        public void CreateWall_between_two_concentric_arcs_and_a_missing_pick_cancels()
        {
            // Element 61 is picked at radius 10 and angle 0.7, then at radius 10.5 and angle 0.3,
            // both about (0, 40).
            ExternalCommandData data = Open(Pick(61, 10 * Math.Cos(0.7), 40 + 10 * Math.Sin(0.7)), Pick(61, 10.5 * Math.Cos(0.3), 40 + 10.5 * Math.Sin(0.3)));
            Data.WallSelectionType = 0;
            Data.OutsideWall = true;
            Data.InsideWall = false;
            Assert.Equal(Result.Succeeded, new CreateWall().Run(data, ref message));
            Wall wall = Added<Wall>();
            Arc arc = (wall.Location as LocationCurve).Curve as Arc;
            // 10.25 is midway between the radii 10 and 10.5, on the same centre.
            Assert.Equal(10.25, arc.Radius, 6);
            Assert.True(arc.Center.IsAlmostEqualTo(new XYZ(0, 40, 0)));
            // OutsideWall selects the "AW_" type name instead of the "IW_" one.
            Assert.Equal("AW_Generisch - 152 mm", wall.WallType.Name);

            // The second pick is missing (Esc): nothing is created.
            data = Open(Pick(60, 5, 20));
            // Only one pick was queued, so the second is missing and the command returns
            // Cancelled.
            Assert.Equal(Result.Cancelled, new CreateWall().Run(data, ref message));
            Assert.DoesNotContain(new FilteredElementCollector(doc).OfClass(typeof(Wall)).ToElements(), e => e.Id.IntegerValue >= 1000);
        }

        [Fact]
        public void CreateDoor_between_two_jamb_lines_takes_the_default_family_of_the_xml()
        {
            // The first reference selects the host wall 31 without a point; the two jamb picks on
            // element 60 are at x 5 and x 8.
            ExternalCommandData data = Open(new Reference(new ElementId(31), null), Pick(60, 5, 0.2), Pick(60, 8, 0.2));
            Data.DoorSelectionType = 0;
            Data.DoorHeight = 7;
            Data.DoorHeadheight = 0.1;
            Data.DoorFloorHeight = 0.2;
            Assert.Equal(Result.Succeeded, new CreateDoor().Run(data, ref message));

            FamilyInstance door = Added<FamilyInstance>();
            // No family is configured, so the door takes symbol 43.
            Assert.Equal(43, door.Symbol.Id.IntegerValue);
            Assert.Equal(31, door.Host.Id.IntegerValue);
            // 6.5 is midway between the jambs at x 5 and x 8, and 518's width 3 is 8 − 5.
            Assert.True((door.Location as LocationPoint).Point.IsAlmostEqualTo(new XYZ(6.5, 0, 0)));
            Assert.Equal(3, door.get_Parameter(BuiltInParameter.FAMILY_WIDTH_PARAM).AsDouble(), 6);
            Assert.Equal(7, door.get_Parameter(BuiltInParameter.FAMILY_HEIGHT_PARAM).AsDouble(), 6);
            // The parameter with this id reads 7.1, the sum of DoorHeight 7 and DoorHeadheight
            // 0.1.
            Assert.Equal(7.1, door.get_Parameter((BuiltInParameter)(-1001362)).AsDouble(), 6);
            // The floor parameter takes DoorFloorHeight, 0.2.
            Assert.Equal(0.2, door.LookupParameter("Fußbodenaufbau").AsDouble(), 6);
            // Picked in the wall's direction: the hand is flipped; lines give no side.
            Assert.True(door.HandFlipped);
            Assert.False(door.FacingFlipped);
        }

        [Fact]
        public void CreateDoor_on_a_swing_arc_right_of_the_wall_flips_the_facing()
        {
            // Element 62 is an arc of radius 3 about (20, 0), picked at angle −0.8, where y =
            // 3·sin(−0.8) ≈ −2.15.
            ExternalCommandData data = Open(new Reference(new ElementId(31), null), Pick(62, 20 + 3 * Math.Cos(-0.8), 3 * Math.Sin(-0.8)));
            Data.DoorSelectionType = 1;
            Assert.Equal(Result.Succeeded, new CreateDoor().Run(data, ref message));
            FamilyInstance door = Added<FamilyInstance>();
            // The door sits at x 21.5 with width 3.
            Assert.True((door.Location as LocationPoint).Point.IsAlmostEqualTo(new XYZ(21.5, 0, 0)));
            Assert.Equal(3, door.get_Parameter(BuiltInParameter.FAMILY_WIDTH_PARAM).AsDouble(), 6);
            Assert.True(door.FacingFlipped);
        }

        [Fact]
        public void CreateDoor_of_a_configured_type_without_the_floor_parameter_and_a_negative_height()
        {
            ExternalCommandData data = Open(new Reference(new ElementId(31), null), Pick(60, 5, 0.2), Pick(60, 8, 0.2));
            // The configured symbol 41 is used instead of the default 43.
            Data.DoorsFamilySymbol = doc.GetElement(new ElementId(41)) as FamilySymbol;
            Data.DoorSelectionType = 0;
            Data.DoorHeight = -1;
            Data.DoorHeadheight = 0.1;
            Assert.Equal(Result.Succeeded, new CreateDoor().Run(data, ref message));

            // "Holztür 1" has no Fußbodenaufbau; a negative height keeps the family's 6.5 ft.
            FamilyInstance door = Added<FamilyInstance>();
            Assert.Equal(41, door.Symbol.Id.IntegerValue);
            // 6.6 is the family's 6.5 ft plus DoorHeadheight 0.1.
            Assert.Equal(6.6, door.get_Parameter((BuiltInParameter)(-1001362)).AsDouble(), 6);
        }

        [Fact]
        public void CreateWindow_on_a_centre_line_sets_the_type_height_and_the_sill()
        {
            // The window is placed on host wall 31 from one pick on element 60 at x 11.
            ExternalCommandData data = Open(new Reference(new ElementId(31), null), Pick(60, 11, 0.3));
            Data.WindowSelectionType = 1;
            Data.WindowHeight = 4;
            Data.WindowHeadheight = 3;
            Assert.Equal(Result.Succeeded, new CreateWindow().Run(data));

            FamilyInstance window = Added<FamilyInstance>();
            // With no configured window family, symbol 51 is used.
            Assert.Equal(51, window.Symbol.Id.IntegerValue);
            // The window sits at x 11.5 with width 3.
            Assert.True((window.Location as LocationPoint).Point.IsAlmostEqualTo(new XYZ(11.5, 0, 0)));
            Assert.Equal(3, window.get_Parameter(BuiltInParameter.FAMILY_WIDTH_PARAM).AsDouble(), 6);
            // The instance height is 0, so the type's height is set.
            Assert.Equal(4, window.Symbol.get_Parameter(BuiltInParameter.FAMILY_HEIGHT_PARAM).AsDouble(), 6);
            // The parameter with this id reads 7, the sum of WindowHeight 4 and WindowHeadheight
            // 3.
            Assert.Equal(7, window.get_Parameter((BuiltInParameter)(-1001362)).AsDouble(), 6);
            Assert.True(window.HandFlipped);
            Assert.False(window.FacingFlipped);
        }

        /// <summary>
        /// Writes the row as the settings dialog's OK does, then reads it back as the commands do.
        /// </summary>
        [Fact]
        public void Settings_round_trip_through_the_database_keyed_by_the_project_guid()
        {
            Open();
            // With create true, the project GUID is made and stored if the document has none yet.
            Assert.True(NamedGuidStorage.Get(doc, "GUID_project_identifier", out Guid guid, true));
            Dictionary<string, object> row = new Dictionary<string, object>
            {
                ["WallSelectionType"] = 1, ["DoorSelectionType"] = 2, ["WindowSelectionType"] = 1,
                ["DoorHeadheight"] = 0.1, ["DoorFloorHeight"] = 0.2, ["WindowHeadheight"] = 3.0,
                ["WallHeight"] = 9.0, ["DoorHeight"] = 7.5, ["WindowHeight"] = 4.0,
                ["StartLevelName"] = "OG", ["StopLevelName"] = "EG", ["MaterialName"] = "Beton",
                ["WindowsFamilyName"] = "Fenster 1-flg - Variabel", ["WindowsFamilySymbolName"] = "1000 x 1250",
                ["DoorsFamilyName"] = "Holztür", ["DoorsFamilySymbolName"] = "Holztür 1",
                ["InsideWall"] = false, ["OutsideWall"] = true, ["NoPolylines"] = true,
            };
            // Pass one finds no row to update, so it inserts one with the key columns. Pass two
            // updates that row with DoorHeight 8.0.
            for (int i = 0; i < 2; i++)
            {
                global::VelvaTro.DatabaseHelper db = new global::VelvaTro.DatabaseHelper(App.ConfigDBFilePath);
                db.BeginTransaction();
                if (db.Update("MagicWallParameter", row, "projectGuid", guid.ToString()) == 0)
                {
                    row["projectGuid"] = guid.ToString();
                    row["docPathName"] = "";
                    db.Insert("MagicWallParameter", row, false);
                    // The key columns are removed again so pass two's update does not set them.
                    row.Remove("projectGuid");
                    row.Remove("docPathName");
                }
                db.Commit();
                // Changed after the commit, so only pass two writes 8.0.
                row["DoorHeight"] = 8.0;
            }
            // One row: pass two updated the row and did not insert a second one.
            Assert.Equal(1L, new global::VelvaTro.DatabaseHelper(App.ConfigDBFilePath).ExecuteScalar<long>("SELECT COUNT(*) FROM MagicWallParameter"));

            // ObtainData must succeed before SyncWithDatabase reads the row keyed by this
            // document's GUID.
            Assert.True(Data.ObtainData(doc));
            Data.SyncWithDatabase(doc, App.ConfigDBFilePath);
            Assert.Equal(1, Data.WallSelectionType);
            Assert.Equal(2, Data.DoorSelectionType);
            Assert.Equal(8.0, Data.DoorHeight);
            Assert.Equal(9.0, Data.WallHeight);
            Assert.Equal("OG", Data.StartLevelName);
            // The stored names are resolved to elements: "Holztür 1" gives symbol 41 and the
            // window names give symbol 51.
            Assert.Equal(41, Data.DoorsFamilySymbol.Id.IntegerValue);
            Assert.Equal(51, Data.WindowsFamilySymbol.Id.IntegerValue);
            Assert.False(Data.InsideWall);
            Assert.True(Data.OutsideWall && Data.NoPolylines);
        }

        [Fact]
        public void A_failed_statement_is_rolled_back_and_a_column_can_be_cleared()
        {
            Open();
            global::VelvaTro.DatabaseHelper db = new global::VelvaTro.DatabaseHelper(App.ConfigDBFilePath);
            db.Insert("MagicWallParameter", new Dictionary<string, object> { ["projectGuid"] = "p1", ["MaterialName"] = "Beton" }, false);
            // A failing statement returns −1 and leaves the connection usable for the next one,
            // which reports 1 row changed.
            Assert.Equal(-1, db.Execute("INSERT INTO NoSuchTable VALUES (1)"));
            Assert.Equal(1, db.Execute("UPDATE MagicWallParameter SET WallHeight = 3 WHERE projectGuid = 'p1'"));
            // The update is committed, so it outlives the connection.
            global::VelvaTro.DatabaseHelper.Connection.Close();
            // The value is read back after the static connection was closed.
            Assert.Equal(3.0, db.ExecuteScalar<double>("SELECT WallHeight FROM MagicWallParameter WHERE projectGuid = 'p1'"));
            // A null value in the row clears the column, and ExecuteScalar<string> then returns
            // null.
            Assert.Equal(1, db.Update("MagicWallParameter", new Dictionary<string, object> { ["MaterialName"] = null }, "projectGuid", "p1"));
            Assert.Null(db.ExecuteScalar<string>("SELECT MaterialName FROM MagicWallParameter WHERE projectGuid = 'p1'"));
        }

        [Fact]
        public void Document_events_keep_the_project_guid_and_load_and_save_the_settings()
        {
            ExternalCommandData data = Open();
            // Opening the document sets App.Named_guid to the project's GUID.
            AppEventHandler.AppEvent_DocumentOpened_Handler(null, new DocumentOpenedEventArgs(doc));
            Guid guid = App.Named_guid;
            Assert.NotEqual(Guid.Empty, guid);
            // The GUID is saved with the model and read back, not made again.
            Document reopened = Document.FromXml(doc.ToXml(), doc.Application);
            // With create false, this only reads, so a match with the handler's GUID proves the
            // GUID was stored.
            Assert.True(NamedGuidStorage.Get(reopened, "GUID_project_identifier", out Guid stored, false));
            Assert.Equal(guid, stored);

            // A row keyed by the project GUID, inserted after opening, so only the view activation
            // can load it.
            new global::VelvaTro.DatabaseHelper(App.ConfigDBFilePath).Insert("MagicWallParameter", new Dictionary<string, object>
            {
                ["projectGuid"] = guid.ToString(), ["WallSelectionType"] = 1, ["DoorSelectionType"] = 1, ["WindowSelectionType"] = 2,
                ["DoorHeadheight"] = 0.1, ["DoorFloorHeight"] = 0.0, ["WindowHeadheight"] = 3.0, ["WallHeight"] = 0.0,
                ["DoorHeight"] = 7.0, ["WindowHeight"] = 4.0, ["StartLevelName"] = "EG", ["StopLevelName"] = "OG", ["MaterialName"] = "Beton",
                ["DoorsFamilyName"] = "Drehflügel 1-flg - Variabel", ["DoorsFamilySymbolName"] = "885 x 2010",
                ["WindowsFamilyName"] = "Fenster 1-flg - Variabel", ["WindowsFamilySymbolName"] = "1000 x 1250",
                ["InsideWall"] = false, ["OutsideWall"] = false, ["NoPolylines"] = false,
            }, false);
            // Activating a view loads this row into Data, as the following assertions check.
            AppEventHandler.AppEvent_ViewActivated_Handler(null, new ViewActivatedEventArgs(doc, null, doc.ActiveView));
            Assert.Equal(1, Data.WallSelectionType);
            Assert.Equal(2, Data.WindowSelectionType);
            Assert.Equal(7.0, Data.DoorHeight);
            // The material name is resolved to the document's material "Beton".
            Assert.Equal("Beton", Data.Material.Name);
            // The row's wall sides are loaded too: the material names come from the XML, not from a command.
            Assert.False(Data.InsideWall);

            string key = @"SOFTWARE\RALDERIO\REVIT\2020\MagicWall\Parameter";
            using (RegistryKey reg = Registry.CurrentUser.CreateSubKey(key))
                reg.DeleteValue("stopLevelName", false);
            AppEventHandler.AppEvent_DocumentClosing_Handler(null, new DocumentClosingEventArgs(doc));
            using (RegistryKey reg = Registry.CurrentUser.OpenSubKey(key))
            {
                // The value is compared as text, whatever registry kind it was written with.
                Assert.Equal("1", reg.GetValue("wallSelectionType").ToString());
                Assert.Equal("OG", reg.GetValue("stopLevelName"));
                Assert.Equal("885 x 2010", reg.GetValue("doorsFamilySymbolName"));
            }
        }

        [Fact]
        public void DeleteEnergyAnalysisDetailModel_deletes_the_energy_models()
        {
            ExternalCommandData data = Open();
            Assert.Equal(Result.Succeeded, new DeleteEnergyAnalysisDetailModel().Run(data));
            Assert.Empty(new FilteredElementCollector(doc).OfClass(typeof(EnergyAnalysisDetailModel)).ToElementIds());
            // The model holds one energy analysis model, and the dialog reports the count deleted.
            Assert.Contains(TaskDialog.Shown, s => s.Contains("1 energy analysis model examined, 1 element in total were deleted."));
        }

        [Fact]
        public void GUID_check_reports_a_shared_parameter_whose_guid_differs_from_the_file()
        {
            ExternalCommandData data = Open();
            string message = "";
            Assert.Equal(Result.Succeeded, new CmdProjectParameterGuids().Execute(data, ref message, new ElementSet()));
            // The command copies tab-separated rows to the clipboard: a header and one row per
            // mismatch.
            string[] rows = System.Windows.Forms.Clipboard.GetText().Trim().Split('\n');
            Assert.Equal(2, rows.Length);
            // The row lists family, type, parameter name, two flags, the GUID in the project and
            // the different GUID in the shared-parameter file.
            Assert.Equal("Drehflügel 1-flg - Variabel\t885 x 2010\tFire Rating\tTrue\tTrue\t11111111-2222-3333-4444-555555555555\taaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee", rows[1].TrimEnd('\r'));
            Assert.Contains(TaskDialog.Shown, s => s.Contains("Ergebnisse sind im Clipboard"));

            // Same GUID in the file: nothing to report. No file: the header alone.
            string file = Path.GetTempFileName();
            // A copy of the shared-parameter file with its GUID replaced by the project's, so both
            // now agree.
            File.WriteAllText(file, File.ReadAllText(data.Application.Application.SharedParametersFilename).Replace("aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee", "11111111-2222-3333-4444-555555555555"));
            data.Application.Application.SharedParametersFilename = file;
            new CmdProjectParameterGuids().Execute(data, ref message, new ElementSet());
            // Only the header is left.
            Assert.Single(System.Windows.Forms.Clipboard.GetText().Trim().Split('\n'));
            // With no shared-parameter file, the command still returns Succeeded and copies the
            // header alone.
            data.Application.Application.SharedParametersFilename = "";
            Assert.Equal(Result.Succeeded, new CmdProjectParameterGuids().Execute(data, ref message, new ElementSet()));
            Assert.Single(System.Windows.Forms.Clipboard.GetText().Trim().Split('\n'));
        }
    }
}
