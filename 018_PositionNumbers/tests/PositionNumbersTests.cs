/*
 * Tests that drive the position-number add-in against a small duct model built from an XML file,
 * so they run without a Revit session. Open builds a fresh document and UI application, starts the
 * add-in once per test run, rebuilds the static dictionaries, and seeds both the view selection
 * and App.SelectedPlantElements. Send passes a request to the shared handler, raises the external
 * event and runs the pending events at once, so the handler's effects are visible before the
 * assertions. Open must come before Send, and tests that start the tooltip or the updater stop
 * them in finally so no static state leaks into later tests.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Xunit;

// App, ManagePosNumbers and the handler keep their state in statics: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PositionNumbers.Tests
{
    /// <summary>
    /// The add-in's back end on a small duct model. The WPF dialog does not load here: the requests
    /// it sends go to the handler through the external event, and its own calls fail after the work.
    /// </summary>
    public class PositionNumbersTests
    {
        /// <summary>
        /// Dir is the test assembly's folder, and Source is three parent folders above it, where
        /// positionnumbers.xml is read from.
        /// </summary>
        static readonly string Dir = Path.GetDirectoryName(typeof(PositionNumbersTests).Assembly.Location);
        static readonly string Source = Path.Combine(Dir, "..", "..", "..");
        /// <summary>
        /// Static so that OnStartup runs only on the first Open of the whole run, and later tests
        /// reuse the started add-in.
        /// </summary>
        static App app;

        /// <summary>
        /// doc and uiapp are replaced on every Open, and Send always reads the current uiapp.
        /// </summary>
        Document doc;
        UIApplication uiapp;
        /// <summary>
        /// xUnit creates a new class instance for each test, so each test gets its own handler and
        /// request.
        /// </summary>
        readonly RequestHandler handler = new RequestHandler();
        ExternalEvent exEvent;

        /// <summary>Opens the test model, starts the add-in once and builds its dictionaries.</summary>
        void Open(params int[] selected)
        {
            // The model is reread from the XML each time, so parameter edits from earlier tests
            // are not in the new document.
            doc = Document.FromXml(File.ReadAllText(Path.Combine(Source, "positionnumbers.xml")), new Application());
            uiapp = new UIApplication(doc.Application) { ActiveUIDocument = new UIDocument(doc) };
            // Only the first test to call Open builds the ribbon, and that work is skipped on
            // every later call.
            if (app == null)
            {
                app = new App();
                var uic = new UIControlledApplication(uiapp);
                // As in Revit: the licence manager's add-in has started, and the RALDERIO panel
                // that this one joins exists.
                Assert.Equal(Result.Succeeded, new DalroMex.App().OnStartup(uic));
                uic.CreateRibbonTab("RALDERIO");
                uic.CreateRibbonPanel("RALDERIO", "RALDERIO");
                // Creates the MagicPositionNumbers panel with a single CreatePosNumbers button,
                // which the first test checks.
                Assert.Equal(Result.Succeeded, app.OnStartup(uic));
            }
            // Rebuilds the static dictionaries from this document, so lookups such as
            // PosNumbersDict["A1"]["ZUL"]["01"] match it.
            ManagePosNumbers.UpdateMainDict(uiapp);
            Select(selected);
            // Each selected id becomes an App.SelectedElement with the fixed strings "A1" and
            // "ZUL", whatever the element holds; Open() with no ids leaves the list empty.
            App.SelectedPlantElements = selected.Select(i => new App.SelectedElement("A1", "ZUL", new ElementId(i))).ToList();
            // A new event is made on every Open, and it binds the handler of this test instance.
            exEvent = ExternalEvent.Create(handler);
        }

        /// <summary>
        /// Replaces the whole current selection with the given ids.
        /// </summary>
        void Select(params int[] ids) { uiapp.ActiveUIDocument.Selection.SetElementIds(ids.Select(i => new ElementId(i)).ToList()); }

        /// <summary>
        /// Returns ids in the selection's own order, so callers that compare sets sort first.
        /// </summary>
        int[] Selected() { return uiapp.ActiveUIDocument.Selection.GetElementIds().Select(i => i.IntegerValue).ToArray(); }

        string Value(int id, string name) { return doc.GetElement(new ElementId(id)).LookupParameter(name).AsString(); }

        /// <summary>
        /// dn carries the main value, such as "strand", "INC"/"DEC", a number or a plant name, and
        /// fn carries the confirmation "true"/"false". RunPending makes the raised event run
        /// synchronously here.
        /// </summary>
        void Send(RequestId id, string dn = null, string fn = null, IList<object> items = null)
        {
            handler.Request.MakeXRequest(new ExchangeRequest { ReqId = id, DnValue = dn, FnValue = fn, SelListe = items });
            exEvent.Raise();
            ExternalEvent.RunPending(uiapp);
        }

        [Fact]
        public void Startup_adds_the_button_and_the_manager_is_refused_at_the_licence_check()
        {
            Open();
            // Single fails if startup added more than one panel of that name, or more than one
            // item to it.
            RibbonPanel panel = new UIControlledApplication(uiapp).GetRibbonPanels("RALDERIO").Single(p => p.Name == "MagicPositionNumbers");
            Assert.Equal("CreatePosNumbers", panel.GetItems().Single().Name);
            // The licence manager's message box is closed as a user would.
            System.Windows.Forms.Application.Idle += (s, e) =>
            {
                foreach (var form in System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().Where(f => f.Modal).ToList())
                    form.Close();
            };
            string message = "";
            Assert.Equal(Result.Cancelled, new ManagePosNumbers().Execute(new ExternalCommandData(uiapp), ref message, new ElementSet()));
        }

        [Fact]
        public void The_manager_builds_plant_system_and_number_dictionaries()
        {
            Open();
            // PosNumbersDict nests plant, then abbreviation, then number, and ends in the element
            // ids.
            Assert.Equal(new[] { new ElementId(10) }, ManagePosNumbers.PosNumbersDict["A1"]["ZUL"]["01"]);
            Assert.Equal(new[] { new ElementId(12) }, ManagePosNumbers.PosNumbersDict["A1"]["ZUL"]["03"]);
            // ElementIdsMainDict nests plant, abbreviation and system name, and ends in items with
            // an ElId. The ids are sorted because order is not part of the contract.
            Assert.Equal(new[] { 10, 11, 12, 20 }, ManagePosNumbers.ElementIdsMainDict["A1"]["ZUL"]["Zuluft 1"].Select(i => i.ElId.IntegerValue).OrderBy(i => i));
            Assert.Equal(new[] { "A1" }, ManagePosNumbers.ReverseSystemNameDict["Zuluft 1"]);
            // Element 13 is the one element of plant B1, which later tests use as the element that
            // A1 operations must leave alone.
            Assert.Equal("B1", ManagePosNumbers.ReverseElementIdDict[new ElementId(13)].PlantName);
            // An element without an abbreviation gets one from its system name.
            Assert.Equal("ZULU", doc.GetElement(new ElementId(14)).get_Parameter(BuiltInParameter.RBS_DUCT_PIPE_SYSTEM_ABBREVIATION_PARAM).AsString());
            Assert.Equal("ZULU", ManagePosNumbers.ReverseElementIdDict[new ElementId(14)].SystemAbbrev);
        }

        [Fact]
        public void Manual_numbering_walks_the_run_from_the_picked_start()
        {
            // The selection order 10, 20, 11, 12 differs from the walk order, which shows that the
            // walk follows connections and not the selection.
            Open(10, 20, 11, 12);
            // A second pick replaces the first start element.
            uiapp.ActiveUIDocument.Selection.Picks.Enqueue(new Reference(doc.GetElement(new ElementId(10))));
            Send(RequestId.InitializeSetManualPosNr, "strand");
            uiapp.ActiveUIDocument.Selection.Picks.Enqueue(new Reference(doc.GetElement(new ElementId(12))));
            Send(RequestId.InitializeSetManualPosNr, "strand");
            var walk = new List<int>();
            // Four INC steps from start 12 visit the three other elements and wrap back to 12.
            for (int i = 0; i < 4; i++)
            {
                Send(RequestId.HighlightIndexedPosNrElement, "INC");
                walk.Add(Selected().Single());
            }
            // 12 - 11 - elbow 20 - 10, then back to the start.
            Assert.Equal(new[] { 11, 20, 10, 12 }, walk);
            // From 12, DEC steps back to 10, and a second DEC reaches elbow 20, which then
            // receives "02".
            Send(RequestId.HighlightIndexedPosNrElement, "DEC");
            Assert.Equal(new[] { 10 }, Selected());
            Send(RequestId.HighlightIndexedPosNrElement, "DEC");
            Send(RequestId.ManuSetPosNumber, "02", "true");
            Assert.Equal("02", Value(20, "PosNrParamName"));
            Assert.Contains(new ElementId(20), ManagePosNumbers.PosNumbersDict["A1"]["ZUL"]["02"]);
            // Without the dialog's confirmation nothing is written.
            Send(RequestId.ManuSetPosNumber, "05", "false");
            Assert.Equal("02", Value(20, "PosNrParamName"));
            // A number that other elements already carry takes the element into its set.
            Select(11);
            Send(RequestId.ManuSetPosNumber, "01", "true");
            Assert.Equal(new[] { 10, 11 }, ManagePosNumbers.PosNumbersDict["A1"]["ZUL"]["01"].Select(i => i.IntegerValue).OrderBy(i => i));
        }

        [Fact]
        public void The_walk_stays_inside_the_selection()
        {
            // Element 10 is left out, so from 11 the walk goes 12, then 20, and wraps back to 11
            // instead of going on to 10.
            Open(20, 11, 12);
            uiapp.ActiveUIDocument.Selection.Picks.Enqueue(new Reference(doc.GetElement(new ElementId(11))));
            Send(RequestId.InitializeSetManualPosNr, "strand");
            Send(RequestId.HighlightIndexedPosNrElement, "INC");
            Assert.Equal(new[] { 12 }, Selected());
            Send(RequestId.HighlightIndexedPosNrElement, "INC");
            Assert.Equal(new[] { 20 }, Selected());
            Send(RequestId.HighlightIndexedPosNrElement, "INC");
            Assert.Equal(new[] { 11 }, Selected());
        }

        [Fact]
        public void The_manager_binds_missing_parameters_from_the_shared_parameter_file()
        {
            // The relative name resolves against the working directory. Deleting the file first
            // makes the test read only what this run wrote.
            string file = "PositionNumbers_SharedParameters.txt";
            File.Delete(file);
            var model = System.Xml.Linq.XElement.Parse(File.ReadAllText(Path.Combine(Source, "positionnumbers.xml")));
            // Strips the bindings and every named parameter, so neither PosNrParamName nor
            // PlantParamName exists in the model.
            System.Xml.Linq.Extensions.Remove(model.Elements("Binding"));
            System.Xml.Linq.Extensions.Remove(model.Descendants("Parameter").Where(p => p.Attribute("name") != null));
            doc = Document.FromXml(model.ToString(), new Application());
            // Called directly, not through Open, so this test needs neither the selection nor the
            // external event.
            ManagePosNumbers.UpdateMainDict(new UIApplication(doc.Application) { ActiveUIDocument = new UIDocument(doc) });
            Assert.NotNull(doc.GetElement(new ElementId(20)).LookupParameter("PosNrParamName"));
            Assert.NotNull(doc.GetElement(new ElementId(10)).LookupParameter("PlantParamName"));
            // The file is tab-separated, and the checks look for the "Trassen" group and both
            // parameters with type TEXT.
            string text = File.ReadAllText(file);
            Assert.Contains("\tTrassen", text);
            Assert.Contains("\tPlantParamName\tTEXT", text);
            Assert.Contains("\tPosNrParamName\tTEXT", text);
        }

        [Fact]
        public void Deleting_numbers_clears_those_of_the_selection()
        {
            Open(10, 12);
            // Only the selected 10 and 12 are cleared, while 13 of plant B1 keeps "01", and the
            // selection is emptied afterwards.
            Send(RequestId.DeletePosNumbers, "A1");
            Assert.Equal("", Value(10, "PosNrParamName"));
            Assert.Equal("", Value(12, "PosNrParamName"));
            Assert.Equal("01", Value(13, "PosNrParamName"));
            Assert.Empty(Selected());
        }

        [Fact]
        public void Changing_the_plant_name_renames_the_whole_system_of_the_selection()
        {
            // Only 11 is selected, yet all of system "Zuluft 1" is renamed, including 14, whose
            // abbreviation is ZULU; 13 stays B1.
            Open(11);
            Send(RequestId.ChangePlantName, "A2");
            foreach (int id in new[] { 10, 11, 12, 14, 20 })
                Assert.Equal("A2", Value(id, "PlantParamName"));
            Assert.Equal("B1", Value(13, "PlantParamName"));
        }

        [Fact]
        public void Highlighting_numbers_selects_and_shows_their_elements()
        {
            Open();
            // One item carries numbers 01 and 03 with their element sets. The string in the list
            // is skipped, so only 10 and 12 end up selected.
            var item = new PosNumberDataItem("01", ManagePosNumbers.PosNumbersDict["A1"]["ZUL"]["01"]);
            item.AddPosNumber("03", ManagePosNumbers.PosNumbersDict["A1"]["ZUL"]["03"]);
            Send(RequestId.HighlightPosNrElements, items: new List<object> { item, "not an item" });
            Assert.Equal(new[] { 10, 12 }, Selected().OrderBy(i => i));
        }

        [Fact]
        public void The_tooltip_describes_the_duct_under_the_cursor()
        {
            Open();
            // Sets App.TooltipForm, and the finally block closes it even when an assertion fails.
            Send(RequestId.CreateTooltipForm);
            try
            {
                // The 3D view shows the whole model from above in an 800 x 600 window: the bottom
                // edge is y = 0, where duct 10 runs from x = 0 to 10 of the model's 40 feet.
                System.Windows.Forms.Cursor.Position = new System.Drawing.Point(100, 600);
                // The idle event lets the add-in read the cursor position and fill and show the
                // tooltip.
                uiapp.RaiseIdling();
                Assert.True(App.TooltipForm.Visible);
                // The tooltip text is the plant and the number of duct 10, joined by " | ".
                Assert.Equal("A1 | 01", App.TooltipForm.Controls[0].Text);
            }
            finally
            {
                Send(RequestId.CloseTooltipForm);
            }
            // Closing the tooltip also sets the static App.TooltipForm back to null.
            Assert.Null(App.TooltipForm);
        }

        [Fact]
        public void Automatic_update_gives_changed_elements_the_plant_of_their_system()
        {
            Open();
            // Registers app.Updater_PosNumbers, which finally removes again (234 checks that it is
            // null).
            Send(RequestId.EnableAutoUpdate);
            try
            {
                using (var t = new Transaction(doc, "change"))
                {
                    t.Start();
                    // After the commit, the updater gives 14 the plant mapped to its system
                    // "Zuluft 1", which is A1 according to ReverseSystemNameDict.
                    doc.GetElement(new ElementId(14)).get_Parameter(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM).Set("ZUL");
                    t.Commit();
                }
                Assert.Equal("A1", Value(14, "PlantParamName"));
            }
            finally
            {
                Send(RequestId.DisableAutoUpdate);
            }
            Assert.Null(app.Updater_PosNumbers);
        }

        [Fact]
        public void Automatic_update_goes_on_past_an_element_without_a_system()
        {
            Open();
            Send(RequestId.EnableAutoUpdate);
            try
            {
                ICollection<ElementId> copies;
                using (var t = new Transaction(doc, "copy"))
                {
                    t.Start();
                    // The elbow's copy is connected to nothing and so has no system name.
                    copies = ElementTransformUtils.CopyElements(doc, new List<ElementId> { new ElementId(20), new ElementId(14) }, new XYZ(0, 50, 0));
                    t.Commit();
                }
                // The test takes the last returned id as the duct's copy, which is in "Zuluft 1"
                // and so gets A1.
                Assert.Equal("A1", Value(copies.Last().IntegerValue, "PlantParamName"));
                // A changed element without a system name comes before a changed duct of "Zuluft 1".
                using (var t = new Transaction(doc, "change"))
                {
                    t.Start();
                    // Both changes commit in one transaction with the systemless copy first, so A1
                    // on 14 shows that the updater did not stop at it.
                    doc.GetElement(copies.First()).get_Parameter(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM).Set("ZUL");
                    doc.GetElement(new ElementId(14)).get_Parameter(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM).Set("ZUL");
                    t.Commit();
                }
                Assert.Equal("A1", Value(14, "PlantParamName"));
            }
            finally
            {
                Send(RequestId.DisableAutoUpdate);
            }
        }

        [Fact]
        public void Automatic_update_names_an_unnamed_system_and_goes_on_to_the_next_element()
        {
            Open();
            // Duct 15 of system 31, which has no name yet: no dictionary knows it.
            var model = System.Xml.Linq.XElement.Parse(File.ReadAllText(Path.Combine(Source, "positionnumbers.xml")));
            // Adds system 31 with an empty name and duct 15 in it, which no dictionary can map to
            // a plant.
            model.Add(System.Xml.Linq.XElement.Parse("<Element id=\"31\" class=\"MechanicalSystem\" name=\"\"><Parameter bip=\"RBS_SYSTEM_NAME_PARAM\" type=\"String\" value=\"\" /></Element>"),
                System.Xml.Linq.XElement.Parse("<Element id=\"15\" class=\"Duct\" name=\"Kanal\" type=\"6\" system=\"31\"><Parameter bip=\"RBS_SYSTEM_ABBREVIATION_PARAM\" type=\"String\" value=\"\" /></Element>"));
            // Replaces the document and uiapp that Open made, and the dictionaries are rebuilt so
            // they include system 31.
            doc = Document.FromXml(model.ToString(), new Application());
            uiapp = new UIApplication(doc.Application) { ActiveUIDocument = new UIDocument(doc) };
            ManagePosNumbers.UpdateMainDict(uiapp);
            Send(RequestId.EnableAutoUpdate);
            try
            {
                using (var t = new Transaction(doc, "change"))
                {
                    t.Start();
                    doc.GetElement(new ElementId(15)).get_Parameter(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM).Set("ZUL");
                    doc.GetElement(new ElementId(14)).get_Parameter(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM).Set("ZUL");
                    t.Commit();
                }
                // Only the "ZUL" prefix of the new system name is checked, not the rest of the
                // name.
                Assert.StartsWith("ZUL", doc.GetElement(new ElementId(31)).get_Parameter(BuiltInParameter.RBS_SYSTEM_NAME_PARAM).AsString());
                Assert.Equal("A1", Value(14, "PlantParamName"));
            }
            finally
            {
                Send(RequestId.DisableAutoUpdate);
            }
        }
    }
}
