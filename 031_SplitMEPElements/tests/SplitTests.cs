/*
 * Loads a test model from split.xml, selects elements, fills the static Data settings the split
 * dialog would set, and then runs the startup code or Command.SplitElements on that document. Each
 * test first calls Open, which replaces the shared doc field that Lengths, Fittings and End query
 * afterwards. Results are read back in millimetres by multiplying Revit's internal feet by 304.8.
 * Expected piece lengths add up with a 100 mm union at each cut: 2000 + 100 + 2000 + 100 + 2000 +
 * 100 + 700 gives the 7000 mm duct run.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using Microsoft.Win32;
using Xunit;

// Data is static: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SplitMEPElements.Tests
{
    public class SplitTests
    {
        /// <summary>
        /// The model sits three folders above the test assembly's directory.
        /// </summary>
        static readonly string Model = Path.Combine(Path.GetDirectoryName(typeof(SplitTests).Assembly.Location), "..", "..", "..", "split.xml");
        /// <summary>
        /// Reassigned by every Open, so each test works on a freshly loaded document and sees no
        /// edits made by an earlier test.
        /// </summary>
        Document doc;

        /// <summary>
        /// The Idle handler closes every modal form, so a warning box cannot block a test. The
        /// ToList copy is needed because closing a form changes OpenForms while it is being
        /// enumerated.
        /// </summary>
        static SplitTests()
        {
            // Warnings are WinForms message boxes: close them as the user would.
            System.Windows.Forms.Application.Idle += (s, e) =>
            {
                foreach (var f in System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().Where(f => f.Modal).ToList()) f.Close();
            };
        }

        /// <summary>Opens the test model, selects the elements and sets the lengths (mm) that the dialog would.</summary>
        UIApplication Open(bool fromStart, double duct, double min, params int[] selected)
        {
            // A new Application and document on every call, so nothing is carried over from the
            // previous split.
            doc = Document.FromXml(File.ReadAllText(Model), new Application());
            var uiapp = new UIApplication(doc.Application) { ActiveUIDocument = new UIDocument(doc) };
            uiapp.ActiveUIDocument.Selection.SetElementIds(selected.Select(i => new ElementId(i)).ToList());
            // Data is static: these assignments overwrite whatever the previous test left, but
            // only for the fields set here.
            Data.FromStartPoint = fromStart;
            Data.LuftKanalSlaenge = duct; Data.LuftKanalSlaengeMin = min; Data.LuftKanalActive = true;
            Data.KabelKanalSlaenge = 1500; Data.KabelKanalActive = true;
            Data.WasserRohrSlaenge = 3000; Data.WasserRohrActive = true;
            return uiapp;
        }

        /// <summary>
        /// Both runs go along X from 0 to 7000 mm (22.9658… ft × 304.8), at 10 ft height, with y =
        /// 0 for the plain duct and y = 30 ft for the run with the takeoff.
        /// </summary>
        static readonly XYZ[] DuctRun = { new XYZ(0, 0, 10), new XYZ(22.965879265091864, 0, 10) }, TapRun = { new XYZ(0, 30, 10), new XYZ(22.965879265091864, 30, 10) };

        /// <summary>Lengths in mm of the curves of a class that lie on the run from p0 to p1, from p0 on.</summary>
        double[] Lengths<T>(params XYZ[] run) where T : MEPCurve
        {
            // Both ends of a curve must lie within 1e-6 ft of this bound segment, so only pieces
            // of the given run are kept. They are sorted by the distance of their start from
            // run[0] and rounded to 0.001 mm.
            var line = Line.CreateBound(run[0], run[1]);
            return new FilteredElementCollector(doc).OfClass(typeof(T)).Select(e => ((LocationCurve)e.Location).Curve)
                .Where(c => line.Distance(c.GetEndPoint(0)) < 1e-6 && line.Distance(c.GetEndPoint(1)) < 1e-6)
                .OrderBy(c => c.GetEndPoint(0).DistanceTo(run[0])).Select(c => Math.Round(c.Length * 304.8, 3)).ToArray();
        }

        List<FamilyInstance> Fittings(int symbol)
        {
            // Fittings are told apart only by their symbol's integer id.
            return new FilteredElementCollector(doc).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>().Where(f => f.Symbol.Id.IntegerValue == symbol).ToList();
        }

        /// <summary>
        /// Single throws unless exactly one connector has the id, so this also checks that the id
        /// exists.
        /// </summary>
        static Connector End(Element e, int i) { return ((MEPCurve)e).ConnectorManager.Connectors.Cast<Connector>().Single(c => c.Id == i); }

        /// <summary>Every curve of the run meets a fitting at each cut, end on connector.</summary>
        void AssertChained(IEnumerable<FamilyInstance> fittings)
        {
            // Every connector of every fitting must have exactly one partner, owned by an MEPCurve
            // and lying at the same point within 1e-9 ft.
            foreach (var f in fittings)
                foreach (Connector c in f.MEPModel.ConnectorManager.Connectors)
                {
                    var other = c.AllRefs.Cast<Connector>().Single();
                    Assert.True(other.Owner is MEPCurve && other.Origin.IsAlmostEqualTo(c.Origin, 1e-9));
                }
        }

        [Fact]
        public void Startup_builds_the_ribbon_reads_the_settings_and_the_command_is_refused_at_the_licence_check()
        {
            // These values are read at startup; the key is deleted again once the settings have
            // been checked.
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\RALDERIO\REVIT\2020\SplitMEPElements\Parameter"))
            {
                key.SetValue("timestamp", 20150412, RegistryValueKind.DWord);
                key.SetValue("kabelKanalSlaenge", "1200");
                key.SetValue("kabelDurchfSlaenge", "900");
                key.SetValue("kabelDurchfActive", 1, RegistryValueKind.DWord);
                key.SetValue("wasserRohrActive", 0, RegistryValueKind.DWord);
            }
            // Element 50 is selected, so that a command run would have something to act on.
            var uiapp = Open(true, 2000, 0, 50);
            var uic = new UIControlledApplication(uiapp);
            // MagicWall (DalroMex) starts first, as Revit loads the manifests in name order.
            Assert.Equal(Result.Succeeded, new DalroMex.App().OnStartup(uic));
            // The order matters: the RALDERIO tab is created by the first add-in, and the second
            // must find it and add only its panel.
            Assert.Equal(Result.Succeeded, new App().OnStartup(uic));
            var panel = uic.GetRibbonPanels("RALDERIO").Single(p => p.Name == "MagicSplitter");
            Assert.Equal("SplitMEPElements.Command", ((PushButton)panel.GetItems().Single()).ClassName);
            // Each value lands in its own setting.
            Assert.Equal(1200, Data.KabelKanalSlaenge);
            Assert.Equal(900, Data.KabelDurchfSlaenge);
            Assert.True(Data.KabelDurchfActive);
            Assert.False(Data.WasserRohrActive);
            // Deleting the key keeps these values away from later runs.
            Registry.CurrentUser.DeleteSubKeyTree(@"SOFTWARE\RALDERIO\REVIT\2020\SplitMEPElements");

            string message = "";
            // An empty change log shows that a refused command leaves the document untouched.
            Assert.Equal(Result.Cancelled, new Command().Execute(new ExternalCommandData(uiapp), ref message, new ElementSet()));
            Assert.Empty(doc.ChangeLog);
        }

        [Fact]
        public void Split_cuts_ducts_cable_trays_and_pipes_into_their_lengths_joined_by_unions()
        {
            // Elements 50, 60 and 70 are selected: a duct, a cable tray and a pipe.
            var uiapp = Open(true, 2000, 0, 50, 60, 70);
            Command.SplitElements(uiapp);

            // 100 mm unions between the pieces; the rest is the last piece.
            Assert.Equal(new[] { 2000.0, 2000, 2000, 700 }, Lengths<Duct>(DuctRun));
            // The cable tray runs along Y for 5000 mm: 1500 + 100 + 1500 + 100 + 1500 + 100 + 200.
            Assert.Equal(new[] { 1500.0, 1500, 1500, 200 }, Lengths<CableTray>(new XYZ(0, 10, 12), new XYZ(0, 26.404199475065617, 12)));
            // The pipe is measured from its x = 4500 mm end: 3000 + 100 + 1400 = 4500.
            Assert.Equal(new[] { 3000.0, 1400 }, Lengths<Pipe>(new XYZ(14.763779527559056, 20, 8), new XYZ(0, 20, 8)));
            // The unions are turned to each run's direction, connector on connector.
            var ductUnions = Fittings(11).Where(f => Math.Abs(f.GetTransform().Origin.Y) < 1e-6).ToList();
            Assert.Equal(3, ductUnions.Count);
            // The parameter b is stored in feet, so it is converted to mm before it is compared.
            Assert.All(ductUnions, f => Assert.Equal(400, Math.Round(f.LookupParameter("b").AsDouble() * 304.8, 6)));
            AssertChained(Fittings(11).Concat(Fittings(15)));
            Assert.Equal(50, Math.Round(Fittings(15).Single().LookupParameter("r1").AsDouble() * 304.8, 6));
            // The duct after the run is joined to the last piece.
            var last = End(doc.GetElement(new ElementId(51)), 0).AllRefs.Cast<Connector>().Single();
            Assert.Equal(700, Math.Round(((LocationCurve)last.Owner.Location).Curve.Length * 304.8, 3));
        }

        [Fact]
        public void A_length_that_divides_the_run_exactly_leaves_no_empty_piece()
        {
            // 3450 + 100 + 3450 = 7000, so a single cut and a single union are enough.
            Command.SplitElements(Open(true, 3450, 0, 50));
            Assert.Equal(new[] { 3450.0, 3450 }, Lengths<Duct>(DuctRun));
            Assert.Single(Fittings(11));
            // Element 51 is still joined at X = 7000 mm, the end of the run.
            Assert.Equal(7000, Math.Round(End(doc.GetElement(new ElementId(51)), 0).AllRefs.Cast<Connector>().Single().Origin.X * 304.8, 3));
        }

        [Fact]
        public void From_the_end_the_remainder_is_the_first_piece()
        {
            // Elements 50 (duct) and 70 (pipe) are split measuring from their end points.
            Command.SplitElements(Open(false, 2000, 0, 50, 70));
            Assert.Equal(new[] { 700.0, 2000, 2000, 2000 }, Lengths<Duct>(DuctRun));
            // The valve at the pipe's start makes its split run from the start.
            Assert.Equal(new[] { 3000.0, 1400 }, Lengths<Pipe>(new XYZ(14.763779527559056, 20, 8), new XYZ(0, 20, 8)));
        }

        [Fact]
        public void Curves_shorter_than_their_length_or_of_an_inactive_kind_stay_whole_and_joined()
        {
            // 8000 mm is longer than the 7000 mm duct; the pipe is left out because its kind is
            // switched off.
            var uiapp = Open(true, 8000, 0, 50, 70);
            Data.WasserRohrActive = false;
            Command.SplitElements(uiapp);
            Assert.Equal(new[] { 7000.0 }, Lengths<Duct>(DuctRun));
            Assert.Equal(new[] { 4500.0 }, Lengths<Pipe>(new XYZ(14.763779527559056, 20, 8), new XYZ(0, 20, 8)));
            // Element 50 still ends on element 51's start connector, so a curve left whole is not
            // disconnected.
            Assert.True(End(doc.GetElement(new ElementId(50)), 1).IsConnectedTo(End(doc.GetElement(new ElementId(51)), 0)));
            Assert.Empty(Fittings(11).Concat(Fittings(15)));
        }

        [Fact]
        public void A_cut_keeps_clear_of_a_takeoff_which_moves_to_its_new_piece()
        {
            // Takeoff 200 mm wide at 2050 mm, 200 mm clearance: no cut between 1750 and 2350 mm.
            Command.SplitElements(Open(true, 2000, 200, 80));
            // Cut at 1650 mm, union up to 1750, then 1750 + 2000 = 3750, union, 3850 to 5850,
            // union, and 5950 to 7000 leaves 1050.
            Assert.Equal(new[] { 1650.0, 2000, 2000, 1050 }, Lengths<Duct>(TapRun));
            var takeoff = Fittings(13).Single();
            // The partners of the takeoff's connectors: the main-run piece first, then the branch.
            var onMain = takeoff.MEPModel.ConnectorManager.Connectors.Cast<Connector>().Select(c => c.AllRefs.Cast<Connector>().Single()).ToList();
            Assert.Equal(1750, Math.Round(((LocationCurve)onMain[0].Owner.Location).Curve.GetEndPoint(0).X * 304.8, 3));
            Assert.Equal(2050, Math.Round(onMain[0].Origin.X * 304.8, 3));
            Assert.Equal(82, onMain[1].Owner.Id.IntegerValue);
            // The takeoff with id 81 no longer exists; its symbol 13 instance now sits on the
            // piece that starts at 1750 mm.
            Assert.Null(doc.GetElement(new ElementId(81)));
            AssertChained(Fittings(11));
            // The duct after the run (83) is still joined to the last piece.
            Assert.True(End(doc.GetElement(new ElementId(83)), 0).IsConnected);
        }

        [Fact]
        public void A_takeoff_in_the_first_piece_stays_on_the_shortened_curve()
        {
            // From the start the first piece (0 to 3000 mm) holds the takeoff at 2050 mm.
            Command.SplitElements(Open(true, 3000, 0, 80));
            // 3000 + 100 + 3000 + 100 + 800 = 7000, so the takeoff at 2050 mm lies in the first
            // piece, which keeps id 80.
            Assert.Equal(new[] { 3000.0, 3000, 800 }, Lengths<Duct>(TapRun));
            Assert.Equal(new[] { 80, 82 }, ((FamilyInstance)doc.GetElement(new ElementId(81))).MEPModel.ConnectorManager.Connectors.Cast<Connector>().Select(c => c.AllRefs.Cast<Connector>().Single().Owner.Id.IntegerValue));

            // From the end, 3400 mm and the union divide the run exactly: the piece reaching the start holds it.
            Command.SplitElements(Open(false, 3400, 0, 80));
            // Measured from the end: 3400, union, 3400, and the remaining 100 mm is merged into
            // the first piece, giving 3500.
            Assert.Equal(new[] { 3500.0, 3400 }, Lengths<Duct>(TapRun));
            Assert.Equal(new[] { 80, 82 }, ((FamilyInstance)doc.GetElement(new ElementId(81))).MEPModel.ConnectorManager.Connectors.Cast<Connector>().Select(c => c.AllRefs.Cast<Connector>().Single().Owner.Id.IntegerValue));
        }

        [Fact]
        public void A_cut_keeps_the_cable_tray_clearance_from_a_tap()
        {
            // Tap 200 mm wide at 1550 mm, cable tray clearance 300 mm (ducts 0): no cut between 1150 and 1950 mm.
            var uiapp = Open(true, 2000, 0, 100);
            Data.KabelKanalSlaengeMin = 300;
            Command.SplitElements(uiapp);
            // Cut at 1050, union to 1150, 1150 to 2650, union, 2750 to 4250, union, and 4350 to
            // 5000 gives 650.
            Assert.Equal(new[] { 1050.0, 1500, 1500, 650 }, Lengths<CableTray>(new XYZ(40, 10, 12), new XYZ(40, 26.404199475065617, 12)));
        }

        [Fact]
        public void A_takeoff_clearance_longer_than_a_piece_leaves_the_curve_whole_and_selected()
        {
            // A clearance of 1000 mm around the takeoff at 1950 to 2150 mm leaves no cut between
            // 950 and 3150 mm, a span of 2200 mm, longer than a 2000 mm piece.
            var uiapp = Open(true, 2000, 1000, 80);
            Command.SplitElements(uiapp);
            Assert.Equal(new[] { 7000.0 }, Lengths<Duct>(TapRun));
            Assert.Empty(Fittings(11));
            Assert.True(End(doc.GetElement(new ElementId(80)), 1).IsConnectedTo(End(doc.GetElement(new ElementId(83)), 0)));
            // The curve that could not be split stays selected.
            Assert.Equal(new[] { new ElementId(80) }, uiapp.ActiveUIDocument.Selection.GetElementIds());

            // The same at an open end: the curve selected after it is still split.
            uiapp = Open(true, 2000, 1000, 80, 50);
            // Deleting element 83 leaves element 80's end unconnected; the transaction is needed
            // because the document is only changed inside one.
            using (Transaction t = new Transaction(doc, "open end")) { t.Start(); doc.Delete(new ElementId(83)); t.Commit(); }
            Command.SplitElements(uiapp);
            Assert.Equal(new[] { 7000.0 }, Lengths<Duct>(TapRun));
            Assert.Equal(new[] { 2000.0, 2000, 2000, 700 }, Lengths<Duct>(DuctRun));
        }
    }
}
