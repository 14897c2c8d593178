/*
 * Runs the add-in's commands end to end against small test models. Open loads a model file from
 * the project folder and queues the element picks, which a command consumes first in, first out.
 * It keeps the document in doc for Added, which counts elements with ids of 1000 and above as
 * created by the test. Each test sets the static Data options a command reads, runs it through
 * Execute or its internal Run, then checks positions, lengths, connections or parameter values.
 * App startup and shutdown are tested with the registry key they write removed before and after.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using Xunit;

// Data, the updater registry and the ribbon are static: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SOLNENIA.Tests
{
    public class SolneniaTests
    {
        /// <summary>
        /// Three folders up from the test assembly's folder; the model files named in the tests are
        /// looked up there.
        /// </summary>
        static readonly string Source = Path.Combine(Path.GetDirectoryName(typeof(SolneniaTests).Assembly.Location), "..", "..", "..");
        /// <summary>
        /// Queued as ElementId -1, the same id as ElementId.InvalidElementId, which one test also
        /// queues directly to end a pick.
        /// </summary>
        const int Finish = -1;

        /// <summary>
        /// Set by each Open and read by Added, so Open must run first; a second Open in one test
        /// replaces it.
        /// </summary>
        Document doc;

        /// <summary>Opens a test model with the user's picks queued (Finish ends a multiple pick).</summary>
        ExternalCommandData Open(string model, params int[] picks)
        {
            UIApplication uiapp = new UIApplication(new Application());
            UIDocument uidoc = uiapp.OpenAndActivateDocument(Path.Combine(Source, model));
            doc = uidoc.Document;
            foreach (int id in picks)
                uidoc.Selection.Picks.Enqueue(new Reference(new ElementId(id), null));
            return new ExternalCommandData(uiapp);
        }

        List<T> Added<T>() where T : Element
        {
            // Model elements the tests refer to have ids below 1000, such as 20, 42 or 71, so
            // anything at 1000 or above counts as created by the command under test.
            return new FilteredElementCollector(doc).OfClass(typeof(T)).Cast<T>().Where(e => e.Id.IntegerValue >= 1000).ToList();
        }

        static Result Execute(IExternalCommand command, ExternalCommandData data)
        {
            string message = "";
            return command.Execute(data, ref message, new ElementSet());
        }

        [Fact]
        public void Startup_builds_the_ribbon_and_the_updater_writes_the_system_type_comments_into_added_pipes()
        {
            ExternalCommandData data = Open("heating.xml");
            UIControlledApplication uic = new UIControlledApplication(data.Application);
            // Startup writes the settings with their defaults, shutdown saves them: the test removes them again.
            const string Settings = @"SOFTWARE\RALDERIO\REVIT\2020\HZK";
            // Passing false means no exception when the key is absent, so a fresh machine starts
            // the same as one left over from a failed run.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(Settings, false);
            App app = new App();
            Assert.Equal(Result.Succeeded, app.OnStartup(uic));
            try
            {
                // Item names follow the order of the AddButton calls; the panel names are the
                // settings' defaults written at startup.
                Assert.Equal(new[] { "CopyElements", "CopyHeatingWithLink2Pipe", "ConfigDialog" }, uic.GetRibbonPanels("RALDERIO").Single(p => p.Name == "MagicHeating").GetItems().Select(i => i.Name));
                Assert.Equal(new[] { "BypassMEPCurve", "PipeRerouting", "ConfigBypassDialog" }, uic.GetRibbonPanels("RALDERIO").Single(p => p.Name == "MagicSidestep").GetItems().Select(i => i.Name));

                using (Transaction t = new Transaction(doc, "copy"))
                {
                    t.Start();
                    // Copying pipe 71 by 5 along X adds a pipe inside a committed transaction,
                    // which is when the registered updater fills CAx_Trasse_Medium.
                    ElementTransformUtils.CopyElement(doc, new ElementId(71), new XYZ(5, 0, 0));
                    t.Commit();
                }
                Assert.Equal("RL", Added<Pipe>().Single().LookupParameter("CAx_Trasse_Medium").AsString());
            }
            finally
            {
                app.OnShutdown(uic);
                // Without the false flag a missing key throws here, so the test also fails when
                // shutdown did not save the settings.
                Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(Settings);
            }
        }

        [Fact]
        public void CopyElements_puts_a_copy_of_the_heating_on_the_inner_wall_face_under_each_linked_window()
        {
            // Pick 42 is the heating to copy; the windows are found in the model because
            // SelectAllWindows is set.
            ExternalCommandData data = Open("copyheating.xml", 42);
            Data.SelectAllWindows = true;
            Data.SelectedFamilyNames.Clear();
            Data.AdjustLength = true;
            Data.Offset = 0.5;
            Assert.Equal(Result.Succeeded, Execute(new CopyElements(), data));
            List<FamilyInstance> copies = Added<FamilyInstance>();
            Assert.Equal(new[] { 10.0, 25.0 }, copies.Select(c => System.Math.Round(((LocationPoint)c.Location).Point.X, 6)));
            Assert.All(copies, c => Assert.True(((LocationPoint)c.Location).Point.IsAlmostEqualTo(new XYZ(((LocationPoint)c.Location).Point.X, 0.5, 0), 1e-9)));
            // Turned to run along the window, its length the window's width (else its type's) less the offset on both sides.
            Assert.All(copies, c => Assert.True(c.HandOrientation.IsAlmostEqualTo(new XYZ(-1, 0, 0), 1e-9)));
            // With the offset 0.5 taken off both ends, 3.28 becomes 2.28 and 4 becomes 3; rounding
            // to 9 places absorbs floating error.
            Assert.Equal(new[] { 3.28 - 1, 4 - 1 }, copies.Select(c => System.Math.Round(c.LookupParameter("Länge").AsDouble(), 9)));
        }

        [Fact]
        public void CopyElements_with_picked_linked_windows_copies_under_those_only()
        {
            ExternalCommandData data = Open("copyheating.xml", 42);
            // A pick of element 61 inside link instance 71, followed by the invalid id that ends
            // the multiple pick.
            data.Application.ActiveUIDocument.Selection.Picks.Enqueue(new Reference(new ElementId(71), new ElementId(61), null));
            data.Application.ActiveUIDocument.Selection.Picks.Enqueue(new Reference(ElementId.InvalidElementId, null));
            Data.SelectAllWindows = false;
            Data.SelectMultiple = true;
            Data.LinkedWindows = true;
            Data.AdjustLength = false;
            Assert.Equal(Result.Succeeded, Execute(new CopyElements(), data));
            // Only the picked linked window gets a copy, the one at x 25 in the previous test.
            Assert.True(((LocationPoint)Added<FamilyInstance>().Single().Location).Point.IsAlmostEqualTo(new XYZ(25, 0.5, 0), 1e-9));
        }

        [Fact]
        public void BypassMEPCurve_leads_the_duct_over_the_crossing_pipe_with_four_elbows()
        {
            // Pipe 30 is picked and the multiple pick is ended before duct 20 is picked.
            ExternalCommandData data = Open("bypass.xml", 30, Finish, 20);
            Assert.Equal(Result.Succeeded, Execute(new BypassMEPCurve(), data));

            Assert.Equal(4, Added<FamilyInstance>().Count);
            Assert.All(Added<FamilyInstance>(), e => Assert.True(e.MEPModel.ConnectorManager.Connectors.Cast<Connector>().All(c => c.IsConnected)));
            // The duct is cut before the pipe; the rest continues after it; three pieces run above.
            Line first = (Line)((LocationCurve)doc.GetElement(new ElementId(20)).Location).Curve;
            // The kept part of duct 20 ends short of x 19.5.
            Assert.True(first.GetEndPoint(1).X < 20 - 0.5);
            List<Line> pieces = Added<Duct>().Select(d => (Line)((LocationCurve)d.Location).Curve).ToList();
            Assert.Equal(4, pieces.Count);
            Assert.Equal(40, pieces.Max(l => l.GetEndPoint(1).X), 9);
            // Some piece starts above z 10 + 0.25 + 0.25 = 10.5.
            Assert.True(pieces.Max(l => l.GetEndPoint(0).Z) > 10 + 0.5 / 2 + 0.5 / 2);

            // A fitting picked among the runs is passed over; the duct still gets its bypass.
            data = Open("bypass.xml", 30, Finish, 40, 20);
            Assert.Equal(Result.Succeeded, Execute(new BypassMEPCurve(), data));
            Assert.Equal(4, Added<FamilyInstance>().Count);
        }

        [Fact]
        public void PipeRerouting_follows_the_walls_and_changes_nothing()
        {
            ExternalCommandData data = Open("rerouting.xml", 20);
            Assert.Equal(Result.Succeeded, Execute(new PipeRerouting(), data));
            // An empty ChangeLog is the check that the command left the model as it was.
            Assert.Empty(doc.ChangeLog);
            // The detour reached the wall faces until its limit of 20 turns.
            Assert.Equal(21, typeof(PipeRerouting).GetField("testcount", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null));
        }

        [Fact]
        public void CopyHeatingWithLink2Pipe_copies_the_supply_and_return_runs_to_the_target_heating()
        {
            ExternalCommandData data = Open("heating.xml", 42, 43);
            Data.ConnectMultiselect = false;
            Data.AutoFindPipe = true;
            Data.WithBypass = false;
            // Run is internal and reachable here through InternalsVisibleTo, unlike the Execute
            // used for the other commands.
            Assert.Equal(Result.Succeeded, new CopyHeatingWithLink2Pipe().Run(data));

            Assert.Equal(new[] { 9.5, 10.5 }, Added<Pipe>().Select(p => ((LocationCurve)p.Location).Curve.GetEndPoint(0).X).OrderBy(x => x).Select(x => System.Math.Round(x, 9)));
            Assert.Equal(2, Added<FamilyInstance>().Count);
            FamilyInstance target = (FamilyInstance)doc.GetElement(new ElementId(43));
            // Every connector of the target heating 43 must end up joined to a copied run.
            Assert.All(target.MEPModel.ConnectorManager.Connectors.Cast<Connector>(), c => Assert.True(c.IsConnected));
        }

        [Fact]
        public void CopyHeatingWithLink2Pipe_puts_a_bypass_into_an_upward_run_without_a_tee_where_it_crosses_a_pipe()
        {
            ExternalCommandData data = Open("heating-bypass.xml", 42, 43);
            Data.ConnectMultiselect = false;
            Data.AutoFindPipe = true;
            Data.WithBypass = true;
            Data.BypassOnTop = true;
            Data.SelectedBypassFamilyName = "Überbogen";
            Assert.Equal(Result.Succeeded, new CopyHeatingWithLink2Pipe().Run(data));

            // The copied supply pipe is cut at the crossing with pipe 80 (z 4.5) and the bypass joins both halves.
            FamilyInstance bypass = Added<FamilyInstance>().Single(f => f.Symbol.Id.IntegerValue == 91);
            Assert.All(bypass.MEPModel.ConnectorManager.Connectors.Cast<Connector>(), c => Assert.True(c.IsConnected));
            // Only the copied pipes at x 10.5 are compared. The halves run z 3 to 4 and 5 to 6,
            // leaving the gap 4 to 5 around the crossing at 4.5 for the bypass. The strings are
            // sorted as text.
            Assert.Equal(new[] { "3-4", "5-6" }, Added<Pipe>().Select(p => ((LocationCurve)p.Location).Curve).Where(c => System.Math.Abs(c.GetEndPoint(0).X - 10.5) < 1e-9)
                .Select(c => System.Math.Round(c.GetEndPoint(0).Z, 9) + "-" + System.Math.Round(c.GetEndPoint(1).Z, 9)).OrderBy(z => z));
        }

        [Fact]
        public void A_pipe_through_a_wall_meets_it_in_a_disc_of_the_wall_thickness()
        {
            Open("rerouting.xml");
            List<Solid> solids = BrarinixSolidUtils.GetSolidIntersections(doc.Application, doc.GetElement(new ElementId(21)), (Wall)doc.GetElement(new ElementId(8)));
            // A cylinder of radius 0.25 through a wall 1 thick gives π × 0.0625 × 1 ≈ 0.196,
            // compared to 2 decimal places.
            Assert.Equal(0.25 * 0.25 * System.Math.PI * 1, solids.Single().Volume, 2);
        }

        [Fact]
        public void Line_line_intersection_gives_the_closest_points_and_refuses_parallel_lines()
        {
            XYZ a, b;
            // The x axis and a line along y at x 4, z 2 are skew; their closest points are (4, 0,
            // 0) and (4, 0, 2).
            Assert.True(CAx_Util.CalculateLineLineIntersection(Line.CreateBound(XYZ.Zero, new XYZ(10, 0, 0)), Line.CreateBound(new XYZ(4, -5, 2), new XYZ(4, 5, 2)), out a, out b));
            Assert.True(a.IsAlmostEqualTo(new XYZ(4, 0, 0), 1e-6) && b.IsAlmostEqualTo(new XYZ(4, 0, 2), 1e-6));
            // Lines at y 0 and y 1, both along x, are parallel, so there is no closest pair and
            // the result is false.
            Assert.False(CAx_Util.CalculateLineLineIntersection(Line.CreateBound(XYZ.Zero, new XYZ(10, 0, 0)), Line.CreateBound(new XYZ(0, 1, 0), new XYZ(10, 1, 0)), out a, out b));
        }
    }
}
