/*
 * Runs the add-in against a document loaded from ducts.xml in a test Revit application, checking
 * startup, the two fitting commands and the duct calculator form. Open builds the application in a
 * given language, loads the document into the doc field and queues element ids that the selection
 * hands back as the user's picks. Run then executes a command on that data, and FittingAt inspects
 * the connectors afterwards. The calculator tests drive the Schieber form through reflection under
 * a chosen thread culture, while ClosingMessageBoxes answers any modal box it shows and keeps the
 * box's texts in Shown.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Application = Autodesk.Revit.ApplicationServices.Application;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;
using Microsoft.Win32;
using Xunit;

// The updater registry, the ribbon and the registry key are shared: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Transitions.Tests
{
    public class TransitionsTests
    {
        /// <summary>
        /// Settings subkey under the current user's hive; the startup tests seed it and always
        /// delete it again in finally, so each run starts without it.
        /// </summary>
        const string Key = @"SOFTWARE\RALDERIO\REVIT\2019\Transitions";
        /// <summary>
        /// Three directories up from the test assembly's folder, where ducts.xml is read from.
        /// </summary>
        static readonly string Source = Path.Combine(Path.GetDirectoryName(typeof(TransitionsTests).Assembly.Location), "..", "..", "..");

        /// <summary>
        /// Set by every call to Open, so after each Run it holds the document that command changed;
        /// FittingAt and the assertions read it.
        /// </summary>
        Document doc;

        /// <summary>
        /// The ids go into a queue in argument order, so the first id is the first pick the command
        /// receives; with fewer ids than the command asks for, the picking runs out, which the
        /// tests treat as a cancel.
        /// </summary>
        ExternalCommandData Open(LanguageType language, params int[] picks)
        {
            Application app = new Application { Language = language };
            doc = Document.FromXml(File.ReadAllText(Path.Combine(Source, "ducts.xml")), app);
            UIApplication uiapp = new UIApplication(app) { ActiveUIDocument = new UIDocument(doc) };
            foreach (int id in picks)
                uiapp.ActiveUIDocument.Selection.Picks.Enqueue(new Reference(new ElementId(id), null));
            return new ExternalCommandData(uiapp);
        }

        /// <summary>
        /// The message the command may set is thrown away; only the Result is checked.
        /// </summary>
        static Result Run(IExternalCommand command, ExternalCommandData data)
        {
            string message = "";
            return command.Execute(data, ref message, new ElementSet());
        }

        /// <summary>The fitting joined to the given end (0 start, 1 end) of a run, or null.</summary>
        FamilyInstance FittingAt(int runId, int end)
        {
            // ElementAt relies on the connectors enumerating start first, then end.
            Connector c = ((MEPCurve)doc.GetElement(new ElementId(runId))).ConnectorManager.Connectors.Cast<Connector>().ElementAt(end);
            // Only owners that are family instances count, so a duct joined directly is ignored;
            // SingleOrDefault gives null when nothing is attached and throws when more than one
            // fitting is.
            return c.AllRefs.Cast<Connector>().Select(r => r.Owner).OfType<FamilyInstance>().SingleOrDefault();
        }

        [Fact]
        public void Startup_on_English_GB_builds_the_ribbon_resets_a_stale_key_and_ConfigDialog_stops_at_the_licence()
        {
            // A stale value and a one as timestamp, so the test can see that startup rebuilds the
            // key instead of merging into it.
            using (RegistryKey stale = Registry.CurrentUser.CreateSubKey(Key + @"\Parameter"))
            {
                stale.SetValue("timestamp", 1, RegistryValueKind.DWord);
                stale.SetValue("old", "x");
            }
            ExternalCommandData data = Open(LanguageType.English_GB);
            UIControlledApplication uic = new UIControlledApplication(data.Application);
            App app = new App();
            try
            {
                // The licence manager's add-in starts first, as in Revit (add-ins in name order).
                Assert.Equal(Result.Succeeded, new DalroMex.App().OnStartup(uic));
                // The add-in's own startup, which needs the other add-in already started on the
                // same UIControlledApplication.
                Assert.Equal(Result.Succeeded, app.OnStartup(uic));
                // English_GB now has a culture (en-US), so the updater and the buttons are made, with the English paths.
                Assert.NotNull(Data.Language);
                RibbonPanel panel = uic.GetRibbonPanels("RALDERIO").Single(p => p.Name == "Transitions");
                SplitButton split = (SplitButton)panel.GetItems().Single();
                // Checks both the three buttons of the split button and their order.
                Assert.Equal(new[] { "Transitions.CreateTransitionPiece", "Transitions.CreateOffsetPiece", "Transitions.RevitCommand" }, split.GetItems().Select(b => b.ClassName));
                using (RegistryKey rk = Registry.CurrentUser.OpenSubKey(Key + @"\Parameter"))
                {
                    // The seeded timestamp of one is replaced and the extra value is gone, so the
                    // key was reset.
                    Assert.Equal(20140902, (int)rk.GetValue("timestamp"));
                    Assert.Null(rk.GetValue("old"));
                    Assert.EndsWith("REVIT_TOOOLBOX_Handbuch_E.exe", (string)rk.GetValue("HandbookPath"));
                }
                // The updater id is the add-in's id together with this fixed Guid; the same pair
                // is checked in the fallback test.
                Assert.True(UpdaterRegistry.IsUpdaterRegistered(new UpdaterId(uic.ActiveAddInId, new Guid("FA00A4EE-DB38-4816-8F1B-20DF24C5C928"))));
                // Through Execute the dialog stops at the message box that ClosingMessageBoxes
                // answers and returns Cancelled, while calling Run directly gets past it.
                ClosingMessageBoxes(() => Assert.Equal(Result.Cancelled, Run(new ConfigDialog(), data)));
                Assert.Equal(Result.Succeeded, new ConfigDialog().Run(data));
                // Without the settings key the command fails, not succeeds.
                Registry.CurrentUser.DeleteSubKeyTree(Key, false);
                Assert.Equal(Result.Failed, new ConfigDialog().Run(data));
            }
            finally
            {
                // Shutdown runs before the key is deleted; passing false makes the delete quiet
                // when the key is already gone, as after the deletion above.
                app.OnShutdown(uic);
                Registry.CurrentUser.DeleteSubKeyTree(Key, false);
            }
        }

        [Fact]
        public void Startup_on_an_unlisted_language_falls_back_to_German_and_builds_the_updater_and_the_buttons()
        {
            // Unknown is a language with no culture of its own, so startup must take the German
            // fallback.
            UIControlledApplication uic = new UIControlledApplication(Open(LanguageType.Unknown).Application);
            App app = new App();
            try
            {
                Assert.Equal(Result.Succeeded, app.OnStartup(uic));
                Assert.Equal("de-DE", Data.Language.Name);
                Assert.True(UpdaterRegistry.IsUpdaterRegistered(new UpdaterId(uic.ActiveAddInId, new Guid("FA00A4EE-DB38-4816-8F1B-20DF24C5C928"))));
                // Exactly one item on the panel, the split button, just as on English.
                Assert.Single(uic.GetRibbonPanels("RALDERIO").Single(p => p.Name == "Transitions").GetItems());
                using (RegistryKey rk = Registry.CurrentUser.OpenSubKey(Key + @"\Parameter"))
                    Assert.EndsWith("REVIT_TOOOLBOX_Handbuch.exe", (string)rk.GetValue("HandbookPath"));
            }
            finally
            {
                app.OnShutdown(uic);
                Registry.CurrentUser.DeleteSubKeyTree(Key, false);
            }
        }

        [Fact]
        public void CreateTransitionPiece_joins_the_two_picked_ducts_with_the_transition_fitting()
        {
            // Ducts 10 and 11 lie on one axis and differ in size, so their facing ends are the end
            // of 10 and the start of 11.
            Assert.Equal(Result.Succeeded, Run(new CreateTransitionPiece(), Open(LanguageType.English_USA, 10, 11)));
            // The fixture's transition type is expected to be element 21.
            FamilyInstance fitting = FittingAt(10, 1);
            Assert.Equal(21, fitting.Symbol.Id.IntegerValue);
            // The same instance sits on both runs, so one fitting joins them rather than two
            // separate ones.
            Assert.Same(fitting, FittingAt(11, 0));
        }

        [Fact]
        public void CreateOffsetPiece_runs_a_duct_of_the_first_size_between_the_ends_with_an_elbow_at_each()
        {
            Assert.Equal(Result.Succeeded, Run(new CreateOffsetPiece(), Open(LanguageType.English_USA, 12, 13)));
            // The created duct is told apart by an id of 1000 or more, which relies on the
            // fixture's elements having lower ids and on exactly one new duct.
            Duct link = new FilteredElementCollector(doc).OfClass(typeof(Duct)).Cast<Duct>().Single(d => d.Id.IntegerValue >= 1000);
            // Width and height are expected to be copied from the first picked duct, 12, as
            // CreateOffsetPiece does for each writable size parameter.
            Assert.Equal(1.3123, link.get_Parameter(BuiltInParameter.RBS_CURVE_WIDTH_PARAM).AsDouble());
            Assert.Equal(0.9843, link.get_Parameter(BuiltInParameter.RBS_CURVE_HEIGHT_PARAM).AsDouble());
            // Element 23 is the elbow type the fixture's routing preferences are expected to give.
            Assert.Equal(23, FittingAt(12, 1).Symbol.Id.IntegerValue);
            // The elbow at the end of 12 is the one at the start of the link, and the elbow at the
            // start of 13 the one at its end, so the chain 12, elbow, link, elbow, 13 is closed.
            Assert.Same(FittingAt(12, 1), FittingAt(link.Id.IntegerValue, 0));
            Assert.Same(FittingAt(13, 0), FittingAt(link.Id.IntegerValue, 1));
        }

        [Fact]
        public void The_pieces_fail_on_runs_they_cannot_join_and_cancel_without_picks_leaving_the_model_as_it_was()
        {
            // Ducts 12 and 13 are offset: no transition fits between them; 10 and 11 lie on one axis: no offset needed.
            Assert.Equal(Result.Failed, Run(new CreateTransitionPiece(), Open(LanguageType.English_USA, 12, 13)));
            // An empty change log shows that the failed command left no partial elements behind.
            Assert.Empty(doc.ChangeLog);
            Assert.Equal(Result.Failed, Run(new CreateOffsetPiece(), Open(LanguageType.English_USA, 10, 11)));
            Assert.Empty(doc.ChangeLog);
            // A single pick cannot make a pair, so picking stops early and the command reports
            // Cancelled rather than Failed.
            Assert.Equal(Result.Cancelled, Run(new CreateTransitionPiece(), Open(LanguageType.English_USA, 10)));
            // The same duct twice has no pair of ends.
            Assert.Equal(Result.Failed, Run(new CreateOffsetPiece(), Open(LanguageType.English_USA, 10, 10)));
        }

        // ---- the duct calculator (Schieber) ----

        static T Field<T>(Form form, string name) { return (T)typeof(Schieber).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form); }

        /// <summary>
        /// Calls the private event handler as a click would, with a null sender and empty event
        /// arguments.
        /// </summary>
        static void Click(Form form, string handler) { typeof(Schieber).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { null, EventArgs.Empty }); }

        /// <summary>Ticks the named check and radio buttons, fills the named text boxes, presses the button and returns the text boxes.</summary>
        static Func<string, string> Calculate(string culture, string button, string[] checks, params string[] boxes)
        {
            // The form reads the culture while it parses and formats, so it is switched before the
            // form is made and set back in finally, even when a name is wrong.
            CultureInfo before = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo(culture);
            Schieber form = new Schieber();
            try
            {
                foreach (string c in checks)
                {
                    // A named field that is neither a check box nor a radio button makes the cast
                    // fail; a wrong name fails with a null reference.
                    if (Field<Control>(form, c) is CheckBox check) check.Checked = true;
                    else Field<RadioButton>(form, c).Checked = true;
                }
                // The boxes come in name and text pairs, so an odd count runs past the end of the
                // array.
                for (int i = 0; i < boxes.Length; i += 2) Field<TextBox>(form, boxes[i]).Text = boxes[i + 1];
                // A message box shown by the handler would block the call, so it is answered here.
                ClosingMessageBoxes(() => Click(form, button));
                // The reader closes over the form, so the texts stay readable after the culture is
                // set back.
                return name => Field<TextBox>(form, name).Text;
            }
            finally { Thread.CurrentThread.CurrentCulture = before; }
        }

        /// <summary>Runs the action; the message boxes it shows are closed (the user's OK) and their texts kept in Shown.</summary>
        static void ClosingMessageBoxes(Action action)
        {
            // Idle fires while a modal box runs its message loop, so this handler reaches the box
            // that would otherwise wait for the user.
            EventHandler close = (o, e) =>
            {
                // The list is copied first because closing a box changes OpenForms during the
                // loop.
                foreach (Form box in System.Windows.Forms.Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                {
                    // Mono's message box keeps its text in a private string field.
                    Shown.AddRange(box.GetType().GetFields(BindingFlags.NonPublic | BindingFlags.Instance).Where(f => f.FieldType == typeof(string)).Select(f => (string)f.GetValue(box)));
                    box.Close();
                }
            };
            // The handler is taken off again in finally, so a box shown by a later test is not
            // closed by it.
            System.Windows.Forms.Application.Idle += close;
            try { action(); }
            finally { System.Windows.Forms.Application.Idle -= close; }
        }

        /// <summary>
        /// Static and shared by every calculator test; the tests that inspect it clear it first,
        /// which works because the tests run one at a time.
        /// </summary>
        static readonly System.Collections.Generic.List<string> Shown = new System.Collections.Generic.List<string>();

        [Fact]
        public void Calculator_gives_area_flow_and_the_missing_side_from_flow_speed_and_height()
        {
            // With the length side fixed, the expected numbers fit together: 3600 / 3600 / 4 gives
            // an area of 0.250, 3600 / 3.6 gives 1000, 0.250 over a 0.5 side gives 500 for the
            // width, and a circle of area 0.250 has a diameter of about 0.564, shown as 564.
            var box = Calculate("en-US", "btnBH_Click", new[] { "Laenge" }, "boxVL", "3600", "boxSpeed", "4", "boxLaenge", "500");
            Assert.Equal("0.250", box("boxFlaeche"));
            Assert.Equal("1000", box("boxVLL"));
            Assert.Equal("500", box("boxBreite"));
            Assert.Equal("564", box("boxDurchmesser"));
        }

        [Fact]
        public void Calculator_on_a_German_keyboard_takes_commas_and_gives_the_height_from_the_width()
        {
            // With the width fixed, 1800 / 3600 / 2.5 gives 0.200, and 0.200 over 0.4 gives 500
            // for the other side, written with a comma under de-DE.
            var box = Calculate("de-DE", "btnBH_Click", new[] { "Breite" }, "boxVL", "1800", "boxSpeed", "2,5", "boxBreite", "400");
            Assert.Equal("0,200", box("boxFlaeche"));
            Assert.Equal("500", box("boxLaenge"));
        }

        [Fact]
        public void Calculator_in_reverse_gives_the_speed_from_width_height_and_flow_and_the_flow_from_diameter_and_speed()
        {
            // From the sides, 0.5 × 0.4 gives 0.200; 2880 / 3600 / 0.200 gives a speed of 4.0, and
            // 2880 / 3.6 gives 800.
            var box = Calculate("en-US", "btnVL_Click", new[] { "radVLS" }, "boxBreite", "500", "boxLaenge", "400", "boxVL", "2880");
            Assert.Equal("0.200", box("boxFlaeche"));
            Assert.Equal("4.0", box("boxSpeed"));
            Assert.Equal("800", box("boxVLL"));

            // A diameter of 400 gives π × 0.2² ≈ 0.126, and 0.1257 × 5 × 3600 ≈ 2262 for the flow.
            box = Calculate("en-US", "btnVL_Click", new[] { "radVLS", "radgesch", "Durchmesser" }, "boxDurchmesser", "400", "boxSpeed", "5");
            Assert.Equal("0.126", box("boxFlaeche"));
            Assert.Equal("2262", box("boxVL"));
        }

        [Fact]
        public void Calculator_follows_the_cultures_decimal_comma_stops_on_text_and_takes_a_speed_of_one()
        {
            // de-AT also uses a comma, so the culture decides, not the language tag alone.
            Assert.Equal("0,200", Calculate("de-AT", "btnBH_Click", new[] { "Breite" }, "boxVL", "1800", "boxSpeed", "2,5", "boxBreite", "400")("boxFlaeche"));
            // Text in the flow box leaves the result boxes empty instead of throwing.
            Assert.Equal("", Calculate("en-US", "btnBH_Click", new string[0], "boxVL", "abc", "boxSpeed", "4")("boxBreite"));
            // A speed of 1 is used as it is: 0.1257 × 1 × 3600 ≈ 452.
            Assert.Equal("452", Calculate("en-US", "btnVL_Click", new[] { "radVLS", "radgesch", "Durchmesser" }, "boxDurchmesser", "400", "boxSpeed", "1")("boxVL"));
        }

        [Fact]
        public void Calculator_refuses_the_other_keyboards_decimal_separator()
        {
            // Cleared so that the assertion below only sees boxes shown during this calculation.
            Shown.Clear();
            // A comma under en-US is refused, and the message names the point as the separator.
            var box = Calculate("en-US", "btnBH_Click", new string[0], "boxVL", "3600", "boxSpeed", "4,5");
            Assert.Equal("", box("boxFlaeche"));
            Assert.Contains(Shown, m => m.Contains("decimal separator: point"));
            Shown.Clear();
            // A point under de-DE is refused in the same way, and the message asks for a comma.
            box = Calculate("de-DE", "btnVL_Click", new[] { "radVLS" }, "boxBreite", "500", "boxLaenge", "400.5", "boxVL", "2880");
            Assert.Equal("", box("boxSpeed"));
            Assert.Contains(Shown, m => m.Contains("use a comma"));
        }
    }
}
