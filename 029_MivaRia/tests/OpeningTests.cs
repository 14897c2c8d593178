/*
 * Drives the opening add-in's commands, updaters and event handlers against a Revit model read
 * from openings.xml, then checks the family instances or Revit openings they place and the channel
 * ids each one stores. Each test calls Open first: it clears the add-in's registry settings, loads
 * the model into a new session, starts the licensing add-in once, then starts this add-in and
 * resets the aligned flag and the recorded dialogs and boxes. Picks and PointPick queue the
 * references a command will pick, in order, so they must be called before the command runs.
 * OpenFile writes an extended copy of the model to a temporary project file and opens it, so the
 * add-in's document events run on it. Dispose shuts the add-in down and deletes its registry
 * settings again.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Microsoft.Win32;
using Xunit;

// App, Data and the updater registry are static: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MivaRia.Tests
{
    /// <summary>
    /// xUnit creates a new instance for each test and calls Dispose after it, so doc, data and uic
    /// belong to one test only.
    /// </summary>
    public class OpeningTests : IDisposable
    {
        /// <summary>
        /// Three folders up from the test assembly's folder. openings.xml and
        /// bin\Debug\ConfigurationData.db3 are looked up from there, so this depends on the build
        /// output sitting three levels below that folder.
        /// </summary>
        static readonly string Source = Path.Combine(Path.GetDirectoryName(typeof(OpeningTests).Assembly.Location), "..", "..", "..");
        /// <summary>
        /// Key under HKEY_CURRENT_USER that holds the add-in's settings. The tests delete it before
        /// startup and after each test, and one test reads its Parameter subkey.
        /// </summary>
        const string Settings = @"SOFTWARE\RALDERIO\REVIT\2019\Openings";

        /// <summary>The titles of the WinForms message boxes the commands showed; each is answered with its default button.</summary>
        static readonly List<string> Boxes = new List<string>();

        /// <summary>
        /// Registers one handler for the whole test process. It runs when the WinForms message loop
        /// goes idle, so a modal box a command opens is recorded and closed there instead of
        /// blocking the test.
        /// </summary>
        static OpeningTests()
        {
            System.Windows.Forms.Application.Idle += (s, e) =>
            {
                // ToList copies the modal forms first, because closing a form changes OpenForms
                // while it is being enumerated.
                foreach (var form in System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().Where(f => f.Modal).ToList())
                {
                    Boxes.Add(form.Text);
                    form.Close();
                }
            };
        }

        /// <summary>
        /// The model of the current test. The floor-plan test replaces it with the project OpenFile
        /// opened, so Openings() then searches that project.
        /// </summary>
        Document doc;
        /// <summary>
        /// Passed to each command. Its active UI document holds the pick queue that Picks and
        /// PointPick fill.
        /// </summary>
        ExternalCommandData data;
        /// <summary>
        /// Handed to OnStartup and OnShutdown, and queried for the ribbon panels the add-in
        /// created.
        /// </summary>
        UIControlledApplication uic;
        /// <summary>
        /// A new App for each test, but the App and Data members the tests read and set are static,
        /// so their values carry over from one test to the next.
        /// </summary>
        readonly App app = new App();
        /// <summary>003's add-in, started once in a session of its own: it sets where the licence check looks.</summary>
        static readonly DalroMex.App licensing = new DalroMex.App();

        /// <summary>
        /// Starts the add-in with its default settings on the test model and queues the picks
        /// (element ids; null finishes a multiple pick).
        /// </summary>
        void Open(string model = "openings.xml")
        {
            // With false, the deletion passes when the key does not exist, as on a first run.
            // Removing the key before startup makes OnStartup read default settings.
            Registry.CurrentUser.DeleteSubKeyTree(Settings, false);
            // Each test gets its own session, so models loaded in earlier tests are not part of
            // it.
            Application session = new Application();
            doc = Document.FromXml(File.ReadAllText(Path.Combine(Source, model)), session);
            // The model is wrapped as the active UI document, which is where the commands find it
            // and their picks.
            UIApplication uiapp = new UIApplication(session) { ActiveUIDocument = new UIDocument(doc) };
            data = new ExternalCommandData(uiapp);
            uic = new UIControlledApplication(uiapp);
            // Only the first Open in the process starts the licensing add-in, in a session
            // separate from the model's. Once RaldeRioPath is set, later calls reuse the static
            // instance as it is.
            if (DalroMex.App.RaldeRioPath == null)
                Assert.Equal(Result.Succeeded, licensing.OnStartup(new UIControlledApplication(new UIApplication(new Application()))));
            // Startup must succeed before any command runs, because it builds the ribbon and
            // registers the updaters the tests depend on.
            Assert.Equal(Result.Succeeded, app.OnStartup(uic));
            // Reset after startup because the flag is static and the aligned test sets it to true.
            App.CreateAlignedOpenings = false;
            // Cleared after startup, so only the dialogs and boxes from the test's own commands
            // remain.
            TaskDialog.Shown.Clear();
            Boxes.Clear();
        }

        public void Dispose()
        {
            // Pairs each OnStartup in Open with a shutdown. In the settings test this shuts down
            // the add-in that test restarted.
            app.OnShutdown(uic);
            // Deleted again so the settings a test changed, and the add-in stored, are not read by
            // the next startup.
            Registry.CurrentUser.DeleteSubKeyTree(Settings, false);
        }

        /// <summary>
        /// Each id becomes one queued pick with no point, and null becomes id -1. For example,
        /// Picks(31, null, 40, null) queues host 31, an end marker, duct 40 and another end marker.
        /// </summary>
        void Picks(params int?[] ids)
        {
            foreach (int? id in ids)
                data.Application.ActiveUIDocument.Selection.Picks.Enqueue(new Reference(new ElementId(id ?? -1), null));
        }

        /// <summary>
        /// Queues a pick on an element at the point (x, y, 0). The floor-plan test picks three
        /// points on an import instance this way.
        /// </summary>
        void PointPick(int id, double x, double y)
        {
            data.Application.ActiveUIDocument.Selection.Picks.Enqueue(new Reference(new ElementId(id), new XYZ(x, y, 0)));
        }

        /// <summary>
        /// Collects every family instance in doc. The tests count each one as an opening a command
        /// placed, which is why the licence test expects none.
        /// </summary>
        List<FamilyInstance> Openings()
        {
            return new FilteredElementCollector(doc).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>().ToList();
        }

        /// <summary>
        /// Reads the ElementIdList field from the element's entity of the schema that
        /// ElementSchemaHelper returns. The field name must match the one the commands write.
        /// </summary>
        static IList<ElementId> Channels(Element opening)
        {
            return opening.GetEntity(ElementSchemaHelper.GetElementSchema()).Get<IList<ElementId>>("ElementIdList");
        }

        /// <summary>
        /// Converts a length parameter from feet to whole millimetres: 1 ft × 304.8 = 304.8 mm.
        /// </summary>
        static double Mm(Element e, string parameter) { return Math.Round(e.LookupParameter(parameter).AsDouble() * 304.8); }

        /// <summary>
        /// Location point of a point-placed element. For an element with another kind of location
        /// the cast gives null and the access throws.
        /// </summary>
        static XYZ Point(Element e) { return (e.Location as LocationPoint).Point; }

        [Fact]
        public void Startup_builds_the_ribbon_and_registers_the_updaters_and_the_commands_stop_at_the_licence_check()
        {
            Open();
            // Single fails if startup added a panel of this name twice.
            RibbonPanel panel = uic.GetRibbonPanels("RALDERIO").Single(p => p.Name == "MagicOpening");
            // The order is checked too: the split button comes first, then the two channel buttons
            // and the configuration button.
            Assert.Equal(new[] { "SplitGroup1", "AddChannel", "RemoveChannel", "ConfigOpenings" }, panel.GetItems().Select(i => i.Name));
            Assert.Equal(new[] { "CreateOpeningNormal", "CreateOpeningAligned" }, ((SplitButton)panel.GetItems()[0]).GetItems().Select(i => i.Name));
            Assert.True(UpdaterRegistry.IsUpdaterRegistered(App.FamilyInstUpdater.GetUpdaterId()));

            string message = "";
            // The picks are queued, but Execute runs the licence check first and returns
            // Cancelled, so neither command places an opening.
            Picks(31, null, 40, null);
            Assert.Equal(Result.Cancelled, new CreateOpening().Execute(data, ref message, new ElementSet()));
            Assert.Equal(Result.Cancelled, new AddChannel().Execute(data, ref message, new ElementSet()));
            Assert.Empty(Openings());
        }

        [Fact]
        public void Create_opening_in_a_wall_around_the_picked_duct_in_stepped_sizes()
        {
            Open();
            // Wall 31 is picked first, then duct 40. Run skips the licence check that Execute
            // performs.
            Picks(31, null, 40, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            FamilyInstance opening = Openings().Single();
            Assert.Equal("_HLSE_CAx WD_Bezug_UKD_OKB", opening.Symbol.Family.Name);
            // The opening's point is at z = 0, on EG; the duct axis height goes into OKB_zu_Achse
            // instead.
            Assert.True(Point(opening).IsAlmostEqualTo(new XYZ(10, 0, 0), 1e-6));
            // 1 ft wide = 304.8 mm, next step 400 mm; 0.5 ft high = 152.4 mm, within 0.01 ft of 150 mm.
            Assert.Equal(400, Mm(opening, "Trassenbreite"));
            Assert.Equal(150, Mm(opening, "Trassenhöhe"));
            // OKB_zu_Achse is the duct axis height above the opening's level: an axis at z = 5
            // with EG at 0 gives 5.
            Assert.Equal(5, opening.LookupParameter("OKB_zu_Achse").AsDouble(), 6);
            Assert.Equal(0.82, opening.LookupParameter("Tiefe").AsDouble(), 6);
            // The opening stores only the duct that was picked as its channel.
            Assert.Equal(new[] { 40 }, Channels(opening).Select(i => i.IntegerValue));
        }

        /// <summary>The opening that the create command makes around duct 40.</summary>
        FamilyInstance OpeningAroundDuct40()
        {
            // Single fails if doc already holds another family instance, so callers must make this
            // the first opening in doc.
            Picks(31, null, 40, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            return Openings().Single();
        }

        [Fact]
        public void First_run_on_a_project_without_the_opening_families_loads_them_and_makes_the_opening()
        {
            Open();
            using (Transaction t = new Transaction(doc, "no opening families"))
            {
                t.Start();
                // Removing these elements leaves the project without the opening families, so the
                // command has to load them before it can place the opening.
                doc.Delete(new[] { 50, 51, 52, 53, 54, 55 }.Select(i => new ElementId(i)).ToList());
                t.Commit();
            }
            Assert.Equal("_HLSE_CAx WD_Bezug_UKD_OKB", OpeningAroundDuct40().Symbol.Family.Name);
        }

        [Fact]
        public void A_project_with_a_single_level_takes_it_as_start_and_stop_level()
        {
            Open();
            using (Transaction t = new Transaction(doc, "one level"))
            {
                t.Start();
                // Element 2 is OG, the level the OG drawing uses, and 36 is the floor the floor
                // test picks. With both gone, EG is the only level left.
                doc.Delete(new[] { 36, 2 }.Select(i => new ElementId(i)).ToList());
                t.Commit();
            }
            // A first start: no level names kept from before.
            Data.StartLevelNameWD = Data.StopLevelNameWD = Data.StartLevelNameDD = Data.StopLevelNameDD = null;
            // With no level names kept, the command still finds a level and places the opening.
            Assert.Equal(new[] { 40 }, Channels(OpeningAroundDuct40()).Select(i => i.IntegerValue));
            // The one remaining level is used as the stop level as well.
            Assert.Equal("EG", Data.StopLevelWD.Name);
        }

        [Fact]
        public void Common_opening_for_two_ducts_spans_both()
        {
            Open();
            // Magic mode makes one common opening for all picked ducts instead of one opening per
            // duct.
            Data.OpeningCommonType = (int)ApplicationMode.Magic;
            Picks(31, null, 40, 41, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            FamilyInstance opening = Openings().Single();
            Assert.Equal(new[] { 40, 41 }, Channels(opening).Select(i => i.IntegerValue).OrderBy(i => i));
            // Centred between the two ducts: duct 40 at x = 10 and duct 41 at x = 20 give 15.
            Assert.Equal(15, Point(opening).X, 6);
        }

        [Fact]
        public void Revit_openings_in_the_wall_one_per_duct_or_one_common_hold_their_channels()
        {
            Open();
            // The command makes Revit's own wall openings instead of family instances, and each
            // one still carries the channel entity.
            Data.OpeningSelectionType = Data.OpeningType.RevitOpening;
            Picks(31, null, 40, 41, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            List<Opening> openings = new FilteredElementCollector(doc).OfClass(typeof(Opening)).Cast<Opening>().ToList();
            // In the default mode each duct gets its own opening, so only the union of both holds
            // 40 and 41.
            Assert.Equal(new[] { 40, 41 }, openings.SelectMany(o => Channels(o)).Select(i => i.IntegerValue).OrderBy(i => i));
            foreach (Opening opening in openings)
            {
                Assert.Equal(31, opening.Host.Id.IntegerValue);
                // The rectangle (400 x 150 mm) is centred on its duct's axis.
                XYZ middle = (opening.BoundaryRect[0] + opening.BoundaryRect[1]) / 2;
                // Each rectangle's middle matches its own duct: x = 10 for duct 40 and x = 20 for
                // duct 41, with the axis height z = 5.
                Assert.Equal(Channels(opening).Single().IntegerValue == 40 ? 10 : 20, middle.X, 6);
                Assert.Equal(5, middle.Z, 6);
                // A 1 ft duct gives 304.8 mm, which steps up to 400 mm, the same as for the family
                // opening.
                Assert.Equal(400, Math.Round(Math.Abs(opening.BoundaryRect[1].X - opening.BoundaryRect[0].X) * 304.8));
            }

            Data.OpeningCommonType = (int)ApplicationMode.Magic;
            Picks(31, null, 40, 41, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            // The common opening is the one Revit opening that was not in the first list.
            Opening common = new FilteredElementCollector(doc).OfClass(typeof(Opening)).Cast<Opening>().Single(o => !openings.Any(p => p.Id == o.Id));
            Assert.Equal(new[] { 40, 41 }, Channels(common).Select(i => i.IntegerValue).OrderBy(i => i));
            Assert.Equal(15, (common.BoundaryRect[0] + common.BoundaryRect[1]).X / 2, 6);
            // Neither mode placed a family instance.
            Assert.Empty(Openings());
        }

        [Fact]
        public void Add_channel_to_an_opening_and_remove_it_again()
        {
            Open();
            FamilyInstance opening = OpeningAroundDuct40();
            // The opening is picked first, then the end marker, then the duct to add.
            Picks(opening.Id.IntegerValue, null, 41, null);
            Assert.Equal(Result.Succeeded, new AddChannel().Run(data));
            Assert.Equal(new[] { 40, 41 }, Channels(opening).Select(i => i.IntegerValue));
            // The opening is re-centred to 15, between ducts 40 and 41. After 41 is removed it
            // moves back to 10.
            Assert.Equal(15, Point(opening).X, 6);

            Picks(opening.Id.IntegerValue, null, 41, null);
            Assert.Equal(Result.Succeeded, new RemoveChannel().Run(data));
            Assert.Equal(new[] { 40 }, Channels(opening).Select(i => i.IntegerValue));
            Assert.Equal(10, Point(opening).X, 6);
        }

        [Fact]
        public void Recalculation_skips_a_channel_that_misses_the_opening_and_goes_on_with_the_next_opening()
        {
            Open();
            FamilyInstance first = OpeningAroundDuct40();
            Picks(31, null, 41, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            FamilyInstance second = Openings().Single(o => o.Id != first.Id);
            using (Transaction t = new Transaction(doc, "stale size"))
            {
                t.Start();
                // The width is set by hand to 0.1 ft, so the later recalculation can be seen
                // setting it back to 400 mm.
                second.LookupParameter("Trassenbreite").Set(0.1);
                t.Commit();
            }
            Assert.Equal(0.1, second.LookupParameter("Trassenbreite").AsDouble(), 6);

            // Duct 44 (x = 55) lies outside the probe around either opening.
            Picks(first.Id.IntegerValue, second.Id.IntegerValue, null, 44, null);
            Assert.Equal(Result.Succeeded, new AddChannel().Run(data));
            // The width is back at 400 mm, so the loop went on to the second opening after
            // skipping the channel at the first, and the first stays at x = 10.
            Assert.Equal(400, Mm(second, "Trassenbreite"));
            Assert.Equal(10, Point(first).X, 6);
        }

        [Fact]
        public void OpeningUtil_recalculation_sizes_and_places_the_opening_from_its_channel()
        {
            Open();
            FamilyInstance opening = OpeningAroundDuct40();
            using (Transaction t = new Transaction(doc, "recalc"))
            {
                t.Start();
                opening.LookupParameter("Trassenbreite").Set(0.1);
                // EG raised to 2 ft: the duct's axis (z = 5) is now 3 ft above the opening's level.
                ((Level)doc.GetElement(new ElementId(1))).Elevation = 2;
                // Runs inside the test's open transaction with null as its second argument. The id
                // list names the openings that are recomputed from their stored channels.
                OpeningUtil.recalcOpening(doc, null, new List<ElementId> { opening.Id });
                t.Commit();
            }
            Assert.True(new XYZ(10, 0, 3).IsAlmostEqualTo(Point(opening), 1e-6), Point(opening).ToString());
            Assert.Equal(3, opening.LookupParameter("OKB_zu_Achse").AsDouble(), 6);
            // 1 ft wide: 400 mm; the 0.5 ft height is measured on the probe's polygonal front face here.
            Assert.Equal(400, Mm(opening, "Trassenbreite"));
            Assert.InRange(Mm(opening, "Trassenhöhe"), 150, 250);
        }

        [Fact]
        public void Updaters_follow_a_moved_duct_and_delete_the_opening_of_a_deleted_one()
        {
            Open();
            FamilyInstance opening = OpeningAroundDuct40();
            using (Transaction t = new Transaction(doc, "move"))
            {
                t.Start();
                // Moving duct 40 by 2 ft in x fires the updater at commit, and the updater moves
                // the opening from x = 10 to 12.
                ElementTransformUtils.MoveElement(doc, new ElementId(40), new XYZ(2, 0, 0));
                t.Commit();
            }
            Assert.Equal(12, Point(opening).X, 6);
            using (Transaction t = new Transaction(doc, "delete"))
            {
                t.Start();
                // Deleting the duct removes the opening's only channel, and the updater then
                // deletes the opening.
                doc.Delete(new ElementId(40));
                t.Commit();
            }
            Assert.Empty(Openings());
        }

        [Fact]
        public void Updater_fills_the_parameters_of_a_modified_duct_fitting_without_a_level_and_keeps_a_value_the_user_sets()
        {
            Open();
            // Fitting 61 has no level attribute and empty CAx parameters, while duct 62 already
            // has a CAx_Gewerk value.
            Document opened = OpenFile("<Category id=\"-2008016\" name=\"Luftkanäle\" />" +
                "<Element id=\"61\" class=\"FamilyInstance\" type=\"51\" category=\"-2008016\" point=\"0,20,0\">" +
                "<Parameter name=\"CAx_Trassenbezugsebene\" type=\"String\" value=\"\" /><Parameter name=\"CAx_Gewerk\" type=\"String\" value=\"\" /></Element>" +
                "<Element id=\"62\" class=\"Duct\" category=\"-2008016\"><Location><Line p0=\"0,30,0\" p1=\"10,30,0\" /></Location>" +
                "<Parameter name=\"CAx_Gewerk\" type=\"String\" value=\"Sanitär\" /></Element>");
            Element fitting = opened.GetElement(new ElementId(61));
            Element duct = opened.GetElement(new ElementId(62));
            using (Transaction t = new Transaction(opened, "modify"))
            {
                t.Start();
                // Moving the fitting counts as a change, and the updater fills the fitting's empty
                // CAx_Gewerk with HLS.
                ElementTransformUtils.MoveElement(opened, fitting.Id, new XYZ(1, 0, 0));
                t.Commit();
            }
            Assert.Equal("HLS", fitting.LookupParameter("CAx_Gewerk").AsString());
            using (Transaction t = new Transaction(opened, "edit"))
            {
                t.Start();
                // The user sets the fitting's value and moves the duct in the same transaction.
                // The user's value must survive the updater, and the duct keeps its own value.
                fitting.LookupParameter("CAx_Gewerk").Set("Sanitär");
                ElementTransformUtils.MoveElement(opened, duct.Id, new XYZ(1, 0, 0));
                t.Commit();
            }
            Assert.Equal("Sanitär", fitting.LookupParameter("CAx_Gewerk").AsString());
            Assert.Equal("Sanitär", duct.LookupParameter("CAx_Gewerk").AsString());
        }

        [Fact]
        public void Points_sorted_with_the_point_comparer_come_in_order()
        {
            var points = new List<XYZ> { new XYZ(2, 0, 0), new XYZ(1, 5, 0), new XYZ(1, 0, 3), new XYZ(3, 0, 0) };
            // The comparer orders by X first and by Y on a tie. The two points at x = 1 are
            // ordered by Y, 0 before 5, even though the first one has the larger Z.
            points.Sort(new CreateOpening.XyzComparer());
            Assert.Equal(new[] { "1,0,3", "1,5,0", "2,0,0", "3,0,0" }, points.Select(p => p.X + "," + p.Y + "," + p.Z));
        }

        [Fact]
        public void Aligned_opening_for_a_duct_that_crosses_the_wall_at_an_angle()
        {
            Open();
            Data.OpeningCommonType = (int)ApplicationMode.Magic;
            App.CreateAlignedOpenings = true;
            // Duct 42 crosses wall 31 at an angle. Because the flag is static, it stays set until
            // the next Open resets it.
            Picks(31, null, 42, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            FamilyInstance opening = Openings().Single();
            // The duct crosses the wall's axis at x = 30 and its back face at x = 29.754.
            Assert.InRange(Point(opening).X, 29.7, 30.3);
            Assert.Equal(new[] { 42 }, Channels(opening).Select(i => i.IntegerValue));
        }

        [Fact]
        public void Opening_between_two_levels_and_at_level_and_height_is_a_slab_opening_where_the_duct_meets_the_start_level()
        {
            Open();
            // In between-two-levels mode the command needs only the duct pick, ended by null, with
            // no host pick.
            Data.Between2Levels = true;
            Picks(43, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            FamilyInstance opening = Openings().Single();
            Assert.Equal("_HLSE_CAx DD_Bezug_UKD_OKB", opening.Symbol.Family.Name);
            // Placed at the middle height between EG (0) and OG (10).
            Assert.True(new XYZ(5, 10, 5).IsAlmostEqualTo(Point(opening), 1e-6), Point(opening).ToString());
            Assert.Equal(new[] { 43 }, Channels(opening).Select(i => i.IntegerValue));

            Data.Between2Levels = false;
            Data.LevelAndHeight = true;
            // Level-and-height mode with a height of 3 places a second opening, so the count rises
            // to 2.
            Data.OpeningHeight = 3;
            Picks(43, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            Assert.Equal(2, Openings().Count);
        }

        [Fact]
        public void Opening_in_a_picked_floor_around_the_duct_through_it()
        {
            Open();
            // Floor 36 is picked first, then duct 45. A floor gets the DD family, placed at z =
            // 10, on OG.
            Picks(36, null, 45, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            FamilyInstance opening = Openings().Single();
            Assert.Equal("_HLSE_CAx DD_Bezug_UKD_OKB", opening.Symbol.Family.Name);
            Assert.True(new XYZ(5, 10, 10).IsAlmostEqualTo(Point(opening), 1e-6), Point(opening).ToString());
            Assert.Equal(new[] { 45 }, Channels(opening).Select(i => i.IntegerValue));

            Data.OpeningSelectionType = Data.OpeningType.RevitOpening;
            Picks(36, null, 45, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            // Single counts only Revit openings. The family instance from the first run is not an
            // Opening.
            Opening revitOpening = new FilteredElementCollector(doc).OfClass(typeof(Opening)).Cast<Opening>().Single();
            Assert.Equal(36, revitOpening.Host.Id.IntegerValue);
            Assert.Equal(new[] { 45 }, Channels(revitOpening).Select(i => i.IntegerValue));
        }

        [Fact]
        public void Opening_a_project_gives_it_a_guid_moves_channel_lists_to_the_new_schema_and_lists_the_references()
        {
            Open();
            // Element 60 keeps its channel list in an entity of another schema. Opening the
            // project must move the list into the current schema and leave the old entity invalid.
            Document opened = OpenFile("<Element id=\"60\" class=\"FamilyInstance\" type=\"51\" level=\"1\" category=\"OST_GenericModel\" point=\"10,0,0\">" +
                "<Entity schema=\"34E74344-122A-4FAC-B51E-1D6ED528ECF7\" name=\"ElementIdList\">" +
                "<Field name=\"ElementIdList\" type=\"Autodesk.Revit.DB.ElementId\" kind=\"Array\" value=\"40\" /></Entity></Element>");
            Element opening = opened.GetElement(new ElementId(60));
            Assert.Equal(new[] { 40 }, Channels(opening).Select(i => i.IntegerValue));
            Assert.False(opening.GetEntity(Schema.Lookup(new Guid("34E74344-122A-4FAC-B51E-1D6ED528ECF7"))).IsValid());
            // This assertion requires the open event to have stored a project identifier guid on
            // the document.
            Assert.True(DalroMex.NamedGuidStorage.Get(opened, "GUID_project_identifier", out Guid project, false));
            // IdReference maps the project guid, then the duct id, to the openings that reference
            // it: duct 40 maps to opening 60.
            Assert.Equal(60, App.IdReference[project][40].Single().OpeningId);

            // Rebuilding the references of another project keeps this project's.
            OpeningAroundDuct40();
            Assert.Equal(60, App.IdReference[project][40].Single().OpeningId);
        }

        [Fact]
        public void Closing_a_project_keeps_the_settings_in_the_registry_for_the_next_start()
        {
            Open();
            // An empty addition opens the plain model as a project file, so closing it fires the
            // add-in's close handling.
            Document opened = OpenFile("");
            Data.OpeningSelectionType = Data.OpeningType.RevitOpening;
            Data.OpeningCommonType = (int)ApplicationMode.Magic;
            opened.Close(false);
            // After the close, the Parameter subkey must hold RevitOpening stored as 0.
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(Settings + @"\Parameter"))
                Assert.Equal(0, key.GetValue("openingSelectionType"));

            // The statics are changed between shutdown and startup, so the assertions pass only if
            // startup reads the registry back.
            app.OnShutdown(uic);
            Data.OpeningSelectionType = Data.OpeningType.HlsOpening;
            Data.OpeningCommonType = (int)ApplicationMode.Standard;
            Assert.Equal(Result.Succeeded, app.OnStartup(uic));
            Assert.Equal(Data.OpeningType.RevitOpening, Data.OpeningSelectionType);
            Assert.Equal((int)ApplicationMode.Magic, Data.OpeningCommonType);
        }

        [Fact]
        public void Opening_in_a_wall_drawn_in_the_floor_plan_by_three_points()
        {
            Open();
            Data.GroundPlanWall = true;
            // With GroundPlanWall set and selection type 1, the wall is defined by three picked
            // points on the drawing instead of a picked wall.
            Data.GroundPlanSelectionType = 1;
            // Two points on y = -0.41 and one on y = 0.41 give a wall 0.82 ft thick from x = 50 to
            // 60. Duct 44 at x = 55 passes through it.
            PointPick(70, 50, -0.41);
            PointPick(70, 60, -0.41);
            PointPick(70, 50, 0.41);
            Picks(44, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            FamilyInstance opening = Openings().Single();
            Assert.Equal("_HLSE_CAx WD_Bezug_UKD_OKB", opening.Symbol.Family.Name);
            Assert.Equal(55, Point(opening).X, 6);
            Assert.Equal(new[] { 44 }, Channels(opening).Select(i => i.IntegerValue));

            // The same drawing on OG, 10 ft above the start level EG: the points are taken at EG.
            doc = OpenFile("<Element id=\"71\" class=\"ImportInstance\" name=\"plan.dwg\" level=\"2\"><Geometry><Instance origin=\"0,0,0\">" +
                "<Line p0=\"50,-0.41,0\" p1=\"60,-0.41,0\" /><Line p0=\"50,0.41,0\" p1=\"60,0.41,0\" /></Instance></Geometry></Element>");
            // The picks and the command now go to the new project's UI document.
            data.Application.ActiveUIDocument = new UIDocument(doc);
            PointPick(71, 50, -0.41);
            PointPick(71, 60, -0.41);
            PointPick(71, 50, 0.41);
            Picks(44, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            Assert.Equal(55, Point(Openings().Single()).X, 6);
        }

        [Fact]
        public void Settings_saved_for_a_project_in_the_database_come_back_when_its_view_is_activated()
        {
            Open();
            // A temporary copy of the configuration database, so the inserted row never changes
            // the file in the build output.
            App.ConfigDBFilePath = Path.Combine(Path.GetTempPath(), "openings-" + Guid.NewGuid() + ".db3");
            File.Copy(Path.Combine(Source, "bin", "Debug", "ConfigurationData.db3"), App.ConfigDBFilePath);
            try
            {
                // The project's guid is the key of the row inserted below.
                DalroMex.NamedGuidStorage.Get(doc, "GUID_project_identifier", out Guid project, true);
                // What the settings dialog writes for a project (a row of MagicOpeningParameter).
                var db = new VelvaTro.DatabaseHelper(app, App.ConfigDBFilePath);
                db.BeginTransaction();
                db.Insert("MagicOpeningParameter", new Dictionary<string, object>
                {
                    { "projectGuid", project.ToString() }, { "OpeningCommonType", 1 }, { "Autoupdate", false },
                    { "OpeningSelectionType", Data.OpeningType.RevitOpening }, { "OpeningOffsetX_WD", 0.1 }, { "OpeningOffsetY_WD", 0.2 },
                    { "OpeningOffsetX_DD", 0.0 }, { "OpeningOffsetY_DD", 0.0 }, { "LinkedWalls", false }, { "GroundPlanWall", false },
                    { "Between2Levels", true }, { "LevelAndHeight", false }, { "OpeningHeight", 3.0 },
                    { "StartLevelNameDD", "EG" }, { "StopLevelNameDD", "OG" }, { "StartLevelNameWD", "EG" }, { "StopLevelNameWD", "OG" },
                    { "OpeningsFamilyName_WD_straightWall", "_HLSE_CAx WD_Bezug_UKD_OKB" }, { "OpeningsFamilySymbolName_WD_straightWall", "Standard" },
                    { "OpeningsFamilyName_WD_curvedWall", "_HLSE_CAx WD_RuWand_Bezug_UKD_OKB" }, { "OpeningsFamilySymbolName_WD_curvedWall", "Standard" },
                    { "OpeningsFamilyName_DD", "_HLSE_CAx DD_Bezug_UKD_OKB" }, { "OpeningsFamilySymbolName_DD", "Standard" }
                }, false);
                db.Commit();

                // Activating a view loads the active project's row from the database into Data.
                AppEventHandler.AppEvent_ViewActivated_Handler(null, new Autodesk.Revit.UI.Events.ViewActivatedEventArgs(doc, null, doc.ActiveView));
                // The row's OpeningCommonType of 1 comes back as ApplicationMode.Magic.
                Assert.Equal((int)ApplicationMode.Magic, Data.OpeningCommonType);
                Assert.Equal(Data.OpeningType.RevitOpening, Data.OpeningSelectionType);
                Assert.True(Data.Between2Levels);
                Assert.False(Data.Autoupdate);
                Assert.Equal(0.2, Data.OpeningOffsetY_WD, 6);
            }
            finally
            {
                // Runs even when an assertion fails, so the copied database is always removed.
                File.Delete(App.ConfigDBFilePath);
            }
        }

        /// <summary>Opens the test model, with more elements, as a project file (.rvt) in the session; the add-in's document events run.</summary>
        Document OpenFile(string elements)
        {
            // A unique name for each call, so several opens in one test do not collide.
            string file = Path.Combine(Path.GetTempPath(), "openings-" + Guid.NewGuid() + ".rvt");
            // The extra elements are inserted just before the model's closing root tag.
            File.WriteAllText(file, File.ReadAllText(Path.Combine(Source, "openings.xml")).Replace("</RevitModel>", elements + "</RevitModel>"));
            try
            {
                return data.Application.Application.OpenDocumentFile(file);
            }
            finally
            {
                // In finally, so the temporary file is removed whether the open succeeds or
                // throws.
                File.Delete(file);
            }
        }
    }
}
