/*
 * Exercises the Referenced Element Planer add-in on a model read from planer.xml. Open queues
 * picks that the selection calls hand out in order. Click queues picks, presses a form button and
 * runs the external event that button raised. Place chains those clicks from reference to placing
 * and counts instances with an id of 1000 or more as the copies. An Application.Idle handler
 * records and closes each modal dialog, so commands that show one can finish inside a test.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Referenced_Element_Planer.Forms;
using Xunit;

// Data and the planer form are static: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Referenced_Element_Planer.Tests
{
    /// <summary>
    /// xUnit makes a new instance for each test and disposes it afterwards, so the Idle handler is
    /// added and removed once per test.
    /// </summary>
    public class PlanerTests : IDisposable
    {
        /// <summary>
        /// Three directories above the test assembly's folder; Open reads planer.xml from there.
        /// </summary>
        static readonly string Source = Path.Combine(Path.GetDirectoryName(typeof(PlanerTests).Assembly.Location), "..", "..", "..");

        Document doc;
        UIApplication uiapp;
        /// <summary>Captions of the message boxes and dialogs shown, answered as the user would (OK, Close).</summary>
        readonly List<string> shown = new List<string>();
        /// <summary>
        /// Runs on each modal form just before Answer closes it; the default leaves the form as it
        /// is, and the settings test swaps in one that ticks the alignment box.
        /// </summary>
        Action<Form> answer = f => { };

        /// <summary>
        /// Idle also fires while a modal dialog runs its own message loop, which is how Answer
        /// reaches dialogs opened inside a command.
        /// </summary>
        public PlanerTests() { System.Windows.Forms.Application.Idle += Answer; }

        public void Dispose()
        {
            // Idle is static, so a handler left on it would go on answering dialogs in later
            // tests.
            System.Windows.Forms.Application.Idle -= Answer;
            // ToList copies the forms first because each Close removes one from OpenForms; closing
            // the planer keeps its static form out of the next test.
            foreach (Form form in System.Windows.Forms.Application.OpenForms.OfType<ElementPlanerForm>().ToList()) form.Close();
        }

        void Answer(object sender, EventArgs e)
        {
            // Only modal forms are answered, so the modeless planer stays open; ToList again
            // shields the loop from the closes inside it.
            foreach (Form form in System.Windows.Forms.Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
            {
                shown.Add(form.Text);
                answer(form);
                form.Close();
            }
        }

        /// <summary>
        /// Each call opens the model afresh and replaces doc and uiapp; picks are queued in the
        /// order the command asks for them, e.g. element 101 and then the ends of each line.
        /// </summary>
        ExternalCommandData Open(params Reference[] picks)
        {
            var app = new Autodesk.Revit.ApplicationServices.Application();
            doc = app.OpenDocumentFile(Path.Combine(Source, "planer.xml"));
            uiapp = new UIApplication(app) { ActiveUIDocument = new UIDocument(doc) };
            foreach (Reference r in picks) uiapp.ActiveUIDocument.Selection.Picks.Enqueue(r);
            return new ExternalCommandData(uiapp);
        }

        /// <summary>
        /// An element pick has only an id; a point pick has an invalid id and a point at height 3,
        /// which does not reach the copy: the copy test finds it at z 0.
        /// </summary>
        static Reference Pick(int id) { return new Reference(new ElementId(id), null); }
        static Reference Point(double x, double y) { return new Reference(ElementId.InvalidElementId, new XYZ(x, y, 3)); }

        T Control<T>(Form form, string name) where T : System.Windows.Forms.Control { return (T)form.Controls.Find(name, true).Single(); }

        /// <summary>The user's click on a button of the planer form, with the picks it asks for (in the link 301 when asked); Revit then runs the raised event.</summary>
        void Click(Form form, string button, bool link, params int[] picks)
        {
            // With link set, each id goes in as the linked element inside link instance 301,
            // otherwise as a plain host pick.
            foreach (int id in picks) uiapp.ActiveUIDocument.Selection.Picks.Enqueue(link ? new Reference(new ElementId(301), null) { LinkedElementId = new ElementId(id) } : Pick(id));
            Control<Button>(form, button).PerformClick();
            // The click only raises the event; running it here makes the model change before the
            // next step.
            ExternalEvent.RunPending(uiapp);
        }

        /// <summary>Opens the planer on the model, picks reference 100, dependent 101 and the targets (host elements, or the link's), then places the copies.</summary>
        List<FamilyInstance> Place(bool mirror, bool link, params int[] targets)
        {
            Open();
            ElementPlanerForm form = ElementPlanerForm.Instance(doc);
            form.Show();
            // Reference and targets come together from the link or the host, while the dependent
            // is always picked in the host.
            Control<RadioButton>(form, link ? "rbRefLink" : "rbRefRevit").Checked = true;
            Control<RadioButton>(form, link ? "rbTarLink" : "rbTarRevit").Checked = true;
            Click(form, "bSelectReference", link, 100);
            Click(form, "bSelectDependents", false, 101);
            Click(form, "bSelectTargets", link, targets);
            Control<CheckBox>(form, "cbMirrorPosition").Checked = mirror;
            Click(form, "bPlaceCopies", false);
            // Instances with an id of 1000 or more are counted as the copies the placing created.
            return new FilteredElementCollector(doc).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>().Where(f => f.Id.IntegerValue >= 1000).ToList();
        }

        static void Near(XYZ expected, XYZ actual) { Assert.True(expected.IsAlmostEqualTo(actual, 1e-6), "expected " + expected + ", got " + actual); }

        [Fact]
        public void Startup_builds_the_panel_with_the_planer_copy_move_and_settings()
        {
            ExternalCommandData data = Open();
            var uic = new UIControlledApplication(uiapp);
            Assert.Equal(Result.Succeeded, ((IExternalApplication)new RevitApplication()).OnStartup(uic));
            RibbonPanel panel = uic.GetRibbonPanels("RALDERIO").Single(p => p.Name == "ReferencedElementPlaner");
            Assert.Equal(new[] { "RevitCommand", "CopyElements", "MoveElements", "ConfigDialog" }, panel.GetItems().Select(i => i.Name));
            string message = "";
            Assert.Equal(Result.Succeeded, new RevitCommand().Execute(data, ref message, new ElementSet()));
            Assert.True(ElementPlanerForm.Instance(doc).Visible);
        }

        [Fact]
        public void Place_copies_puts_a_copy_of_the_dependent_at_each_target_turned_with_it()
        {
            List<FamilyInstance> copies = Place(false, false, 102, 103);
            Assert.Equal(2, copies.Count);
            // Target 102 is turned by 90°: the offset (1,-2) and the facing turn with it.
            FamilyInstance turned = copies.Single(c => c.GetLocationPoint().Z == 0);
            // Dependent 101 stands at (1,-2,0) and the reference at the origin, so turning the
            // offset by 90° gives (2,1), and (22,1,0) places target 102 at (20,0).
            Near(new XYZ(22, 1, 0), turned.GetLocationPoint());
            Near(new XYZ(-1, 0, 0), turned.FacingOrientation);
            // Target 103 stands one level higher: the copy goes to that level.
            FamilyInstance upper = copies.Single(c => c.GetLocationPoint().Z == 10);
            Near(new XYZ(1, 28, 10), upper.GetLocationPoint());
            Assert.Equal("Level 1", upper.GetLevel().Name);
            Assert.All(copies, c => Assert.Equal(11, c.Symbol.Id.IntegerValue));
            Assert.All(copies, c => Assert.Equal("H1", c.get_Parameter(BuiltInParameter.ALL_MODEL_MARK).AsString()));
            Assert.All(copies, c => Assert.Equal(0.5, c.LookupParameter("Eckversatz").AsDouble()));
            Assert.Contains("Report", shown);
        }

        [Fact]
        public void Reference_and_targets_in_a_linked_model_place_the_copy_in_the_host()
        {
            FamilyInstance copy = Place(false, true, 102).Single();
            // The link stands at 0,100: the dependent's offset from the linked reference is (1,-102), turned by 90°.
            Near(new XYZ(122, 101, 0), copy.GetLocationPoint());
            Assert.Same(doc, copy.Document);
        }

        [Fact]
        public void A_mirrored_target_mirrors_the_position_and_the_offsets_only_when_asked()
        {
            // Target 104 is mirrored: with the box ticked the x part of the offset flips, so the
            // copy lands at (39,-2) against (41,-2) below, and Eckversatz turns from 0.5 to -0.5.
            FamilyInstance copy = Place(true, false, 104).Single();
            Near(new XYZ(39, -2, 0), copy.GetLocationPoint());
            Assert.Equal(-0.5, copy.LookupParameter("Eckversatz").AsDouble());
            ElementPlanerForm.Instance(doc).Close();

            copy = Place(false, false, 104).Single();
            Near(new XYZ(41, -2, 0), copy.GetLocationPoint());
            Assert.Equal(0.5, copy.LookupParameter("Eckversatz").AsDouble());
        }

        [Fact]
        public void Automatic_selection_takes_the_instances_of_the_reference_family_on_the_ticked_level()
        {
            Open();
            ElementPlanerForm form = ElementPlanerForm.Instance(doc);
            form.Show();
            Control<RadioButton>(form, "rbRefRevit").Checked = true;
            Control<RadioButton>(form, "rbTarRevit").Checked = true;
            Click(form, "bSelectReference", false, 100);
            Control<RadioButton>(form, "rbAutomatic").Checked = true;
            Control<CheckBox>(form, "cbActivateLevel").Checked = true;
            var levels = Control<ExtendedControls.ListCheckBoxPanel>(form, "lcbpLevel").Items;
            // Each level is listed with its height in metres: Level 1 at 3.048 m matches the z of
            // 10 feet found for the upper copy in the placing test.
            Assert.Equal(new[] { "Level 0 (0 m)", "Level 1 (3.048 m)" }, levels.Select(l => l.Text));
            levels[0].Checked = true;
            Click(form, "bSelectTargets", false);
            // Only Level 0 is ticked, so 103 on the level above is left out; 105 is taken by its
            // level here, though placing finds no level at its height.
            Assert.Equal(new[] { 102, 104, 105 }, form.TargetElements.Select(t => t.Id.IntegerValue).OrderBy(i => i));
        }

        [Fact]
        public void A_target_without_a_level_at_its_height_gets_no_copy()
        {
            FamilyInstance copy = Place(false, false, 102, 105).Single();
            Near(new XYZ(22, 1, 0), copy.GetLocationPoint());
        }

        [Fact]
        public void The_error_form_shows_the_missing_level_message_not_the_placeholder()
        {
            Open();
            Func<int, FamilyInstance> get = id => (FamilyInstance)doc.GetElement(new ElementId(id));
            // Built from reference 100, dependent 101 and target 105, the target that gets no
            // copy; using disposes the form after the check.
            using (var form = new ErrorMessageForm(get(100), get(101), get(105)))
            {
                Assert.Equal(Resources.VelvaTro.TheAssociatedLevelConNotBeFound, Control<Label>(form, "lErrorMessage2").Text);
            }
        }

        [Fact]
        public void Copy_places_a_copy_at_the_middle_of_the_picked_line_and_aligns_it()
        {
            Data.Align = true;
            // Picks: element 101, then the two ends of the line x = 10 from y 0 to y 4.
            ExternalCommandData data = Open(Pick(101), Point(10, 0), Point(10, 4));
            string message = "";
            Assert.Equal(Result.Succeeded, new CopyElements().Execute(data, ref message, new ElementSet()));
            FamilyInstance copy = new FilteredElementCollector(doc).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>().Single(f => f.Id.IntegerValue >= 1000);
            // The copy sits at the midpoint (10,2) and, with Align on, its hand follows the line
            // from (10,0) to (10,4), i.e. (0,1,0).
            Near(new XYZ(10, 2, 0), copy.GetLocationPoint());
            Near(new XYZ(0, 1, 0), copy.HandOrientation);
            Assert.Equal("H1", copy.get_Parameter(BuiltInParameter.ALL_MODEL_MARK).AsString());
            Near(new XYZ(1, -2, 0), ((FamilyInstance)doc.GetElement(new ElementId(101))).GetLocationPoint());
        }

        [Fact]
        public void Move_moves_the_element_to_each_picked_line_and_keeps_its_direction_unless_aligning()
        {
            Data.Align = false;
            // Two lines follow the element: x = 10 from y 0 to 4, then y = 0 from x 0 to -4; the
            // element is taken to each in turn.
            ExternalCommandData data = Open(Pick(101), Point(10, 0), Point(10, 4), Point(0, 0), Point(-4, 0));
            string message = "";
            Assert.Equal(Result.Succeeded, new MoveElements().Execute(data, ref message, new ElementSet()));
            var moved = (FamilyInstance)doc.GetElement(new ElementId(101));
            // It ends at (-2,0,0), the midpoint of the last line, with its hand unchanged at
            // (1,0,0) because Align is off.
            Near(new XYZ(-2, 0, 0), moved.GetLocationPoint());
            Near(new XYZ(1, 0, 0), moved.HandOrientation);
            // One change-log entry per line and no new instance: moving does not copy.
            Assert.Equal(2, doc.ChangeLog.Count);
            Assert.DoesNotContain(new FilteredElementCollector(doc).OfClass(typeof(FamilyInstance)).ToElements(), f => f.Id.IntegerValue >= 1000);
            // Aligning to a line opposite its hand turns it by 180°.
            Data.Align = true;
            // data and the document are reused, so these picks feed the second Execute, with the
            // element already at (-2,0,0).
            uiapp.ActiveUIDocument.Selection.Picks.Enqueue(Pick(101));
            uiapp.ActiveUIDocument.Selection.Picks.Enqueue(Point(0, 0));
            uiapp.ActiveUIDocument.Selection.Picks.Enqueue(Point(-4, 0));
            Assert.Equal(Result.Succeeded, new MoveElements().Execute(data, ref message, new ElementSet()));
            Near(new XYZ(-1, 0, 0), moved.HandOrientation);
        }

        [Fact]
        public void Settings_switch_the_alignment_and_the_command_succeeds_behind_the_licence_check()
        {
            ExternalCommandData data = Open();
            // The suite's licence manager (DalroMex) starts first, as Revit loads it.
            new DalroMex.App().OnStartup(new UIControlledApplication(uiapp));
            Data.Align = false;
            // The Settings dialog gets its box ticked before Answer closes it; the box's
            // CheckedChanged handler writes Data.Align.
            answer = f => { if (f is Settings s) s.cbAlign.Checked = true; };
            Assert.Equal(Result.Succeeded, new ConfigDialog().Run(data));
            Assert.True(Data.Align);
            string message = "";
            Assert.Equal(Result.Cancelled, new ConfigDialog().Execute(data, ref message, new ElementSet()));
        }
    }
}
