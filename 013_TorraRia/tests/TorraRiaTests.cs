/*
 * Drives the add-in end to end against a test model read from XML: each test first calls Open,
 * which rebuilds the document, the UI application, the selection and the per-session state (German
 * language, shown task dialogs, ribbon tabs), so no test depends on what an earlier one left
 * behind. Helpers write temporary family and parameter files from the fixtures. Requests go
 * through the static RequestHandler.Instance and run at once via Execute. Modeless dialogs are
 * driven by ExternalEvent.RunPending. Modal forms are shut by ClosingModalForms so a command can
 * return.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.ApplicationServices;
using Application = Autodesk.Revit.ApplicationServices.Application;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using FamilyLoader;
using Xunit;

// App, Data and the request handler are static: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TorraRia.Tests
{
    public class TorraRiaTests
    {
        /// <summary>
        /// Fixture folder, three directory levels above the test assembly; torraria.xml,
        /// family.rfa, shared-parameters.txt and parameters.xml are all read from here.
        /// </summary>
        static readonly string Source = Path.Combine(Path.GetDirectoryName(typeof(TorraRiaTests).Assembly.Location), "..", "..", "..");

        /// <summary>
        /// Set by Open and read by the tests and by Request, so every test must call Open before
        /// using them.
        /// </summary>
        Document doc;
        UIApplication uiapp;

        /// <summary>Opens the test model (German session) with the given elements selected.</summary>
        ExternalCommandData Open(params int[] selected)
        {
            Application app = new Application { Language = LanguageType.German };
            doc = Document.FromXml(File.ReadAllText(Path.Combine(Source, "torraria.xml")), app);
            uiapp = new UIApplication(app) { ActiveUIDocument = new UIDocument(doc) };
            // Each int becomes an ElementId; Open() with no arguments leaves the selection empty.
            uiapp.ActiveUIDocument.Selection.SetElementIds(selected.Select(i => new ElementId(i)).ToList());
            Data.Language = new CultureInfo("de-DE");
            // Cleared so that assertions on TaskDialog.Shown, such as the missing-file message,
            // see only this test's dialogs.
            TaskDialog.Shown.Clear();
            // Cleared because several tests call App.OnStartup, and the startup test expects
            // exactly the two panels that one run creates.
            Autodesk.Windows.ComponentManager.Ribbon.Tabs.Clear();
            return new ExternalCommandData(uiapp);
        }

        static string TempDir()
        {
            // A new GUID per call gives every test its own folder, so family and parameter files
            // never collide between tests.
            string dir = Path.Combine(Path.GetTempPath(), "torraria-" + Guid.NewGuid());
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>A copy of the family file, its family renamed.</summary>
        static void Family(string path, string name)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            // Each quoted "Halter" in the fixture is replaced by the new name; for example
            // Family(…, "Stütze") yields a family that is later listed as "Stütze", while the name
            // "Halter" gives an unchanged copy.
            File.WriteAllText(path, File.ReadAllText(Path.Combine(Source, "family.rfa")).Replace("\"Halter\"", "\"" + name + "\""));
        }

        /// <summary>The parameter file with the path of a fresh copy of the shared parameter file.</summary>
        static string ParameterFile(string dir, string sharedFile)
        {
            // Overwrite is on, so a second call with the same target restores the fixture's shared
            // file.
            File.Copy(Path.Combine(Source, "shared-parameters.txt"), sharedFile, true);
            string xml = Path.Combine(dir, "parameters.xml");
            // Each SHARED in the fixture XML becomes the path of the copy, so the parameter file
            // points at this test's own shared file.
            File.WriteAllText(xml, File.ReadAllText(Path.Combine(Source, "parameters.xml")).Replace("SHARED", sharedFile));
            return xml;
        }

        /// <summary>
        /// Reads a family file back from disk, letting tests check what was actually saved rather
        /// than what is still open.
        /// </summary>
        static FamilyManager Family(string path) { return Document.FromXml(File.ReadAllText(path)).FamilyManager; }

        void Request(RequestId id, params string[] values)
        {
            // The values land in StrValue in the order given, for example the family folder first
            // and the parameter XML second.
            RequestHandler.Instance.Request.MakeXRequest(new ExchangeRequest { ReqId = id, StrValue = values.ToList() });
            // Executes the handler directly on uiapp, with no external event, so the request's
            // work is done when this returns.
            RequestHandler.Instance.Execute(uiapp);
        }

        [Fact]
        public void Startup_builds_both_panels_and_the_commands_stop_at_the_licence_check()
        {
            ExternalCommandData data = Open();
            UIControlledApplication uic = new UIControlledApplication(data.Application);
            // As in Revit: the licence manager's add-in (003) has started first.
            Assert.Equal(Result.Succeeded, new DalroMex.App().OnStartup(uic));
            // Runs on the same UIControlledApplication as the licence manager's add-in, so both
            // register on one ribbon.
            Assert.Equal(Result.Succeeded, new App().OnStartup(uic));
            List<RibbonPanel> panels = uic.GetRibbonPanels("RALDERIO");
            // Order matters: FamilyLoader is expected before UpdateParameter on the RALDERIO tab.
            Assert.Equal(new[] { "FamilyLoader", "UpdateParameter" }, panels.Select(p => p.Name));
            SplitButton split = (SplitButton)panels.Single(p => p.Name == "FamilyLoader").GetItems().Single();
            Assert.Equal(new[] { "TorraRia.LoadFamilies", "TorraRia.UpdateFamilyParameter" }, split.GetItems().Select(b => b.ClassName));
            Assert.Equal("TorraRia.UpdateParameter", ((PushButton)panels.Single(p => p.Name == "UpdateParameter").GetItems().Single()).ClassName);

            // The licence manager's message (a modal form) is closed as it shows.
            ClosingModalForms(() =>
            {
                string message = "";
                // Each of the five commands must stop with Cancelled; the message passed by
                // reference is not checked.
                foreach (IExternalCommand c in new IExternalCommand[] { new LoadFamilies(), new UpdateFamilyParameter(), new UpdateParameter(), new GetGUID(), new TransmitParameter() })
                    Assert.Equal(Result.Cancelled, c.Execute(data, ref message, new ElementSet()));
            });
            // An empty change log shows that none of the cancelled commands touched the document.
            Assert.Empty(doc.ChangeLog);
        }

        /// <summary>Runs the action, closing each modal form once it shows (when the application is idle).</summary>
        static void ClosingModalForms(Action action)
        {
            EventHandler close = (s, e) =>
            {
                // ToList takes a snapshot first, because closing a form removes it from OpenForms
                // while the loop would still be enumerating it.
                foreach (Form form in System.Windows.Forms.Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                    form.Close();
            };
            System.Windows.Forms.Application.Idle += close;
            // The handler is removed in finally, so later tests do not have their own modal forms
            // closed even if the action throws.
            try { action(); }
            finally { System.Windows.Forms.Application.Idle -= close; }
        }

        [Fact]
        public void Load_families_loads_each_family_file_of_the_folder_chosen_in_the_update_dialog_once()
        {
            ExternalCommandData data = Open();
            new App().OnStartup(new UIControlledApplication(uiapp));   // creates the key the folder is kept under
            string dir = TempDir();
            Family(Path.Combine(dir, "Halter.rfa"), "Halter");
            Family(Path.Combine(dir, "Stützen", "Stütze.rfa"), "Stütze");
            // A non-.rfa file in the folder, which the *.rfa search must ignore.
            File.WriteAllText(Path.Combine(dir, "liesmich.txt"), "");
            // the folder chosen in 017's family update dialog, kept as its folder button keeps it
            FamilyLoader_Utils.Utils.KeepFamilyFolder(dir);
            // The fromPath value is deleted in finally so that later tests do not read this
            // temporary folder from the registry.
            try
            {
                // the status dialog loads the families as it shows
                ClosingModalForms(() => Assert.Equal(Result.Succeeded, new LoadFamilies().Run(data)));
            }
            finally { Microsoft.Win32.Registry.CurrentUser.OpenSubKey(FamilyLoader_Utils.Utils.ParameterKey, true).DeleteValue("fromPath"); }
            using (DialogShowStatus dialog = new DialogShowStatus(doc))
                Assert.Equal(0, dialog.LoadAll());
            // Ordinal order puts "Halter" (H) and "Stütze" (S) before "_OBRILIX…", since '_' sorts
            // after the capital letters.
            var families = new FilteredElementCollector(doc).OfClass(typeof(Family)).Select(f => f.Name).OrderBy(n => n, StringComparer.Ordinal);
            Assert.Equal(new[] { "Halter", "Stütze", "_OBRILIX_CAx WD_Bezug_UKD_OKB" }, families);
            // Exactly two symbols outside the model's own family: one per loaded file, so nothing
            // was loaded twice.
            Assert.Equal(2, new FilteredElementCollector(doc).OfClass(typeof(FamilySymbol)).Count(s => ((FamilySymbol)s).Family.Name != "_OBRILIX_CAx WD_Bezug_UKD_OKB"));
        }

        [Fact]
        public void Update_family_parameters_changes_each_family_of_the_folder_and_deletes_the_backups()
        {
            Open();
            // As the host loads every add-in: 003's DocumentOpened handler throws on family documents.
            new DalroMex.App().OnStartup(new UIControlledApplication(uiapp));
            string dir = TempDir(), shared = Path.Combine(dir, "shared.txt");
            string xml = ParameterFile(TempDir(), shared);
            // The .prb extension is kept: the test checks that no Halter.rfa appears and that the
            // parameters are written into Halter.prb itself.
            Family(Path.Combine(dir, "Halter.prb"), "Halter");
            Family(Path.Combine(dir, "Stützen", "Stütze.rfa"), "Stütze");
            // A numbered copy next to Stütze.rfa; the run must delete it, as checked below.
            Family(Path.Combine(dir, "Stützen", "Stütze.0003.rfa"), "Stütze");

            // Without the dialog (WPF) each step ends after its work, where it would show the progress.
            Request(RequestId.UpdateFamilyParameters, dir, xml);
            // The singular request is sent three times after the plural one; the assertions check
            // the files after the last of them.
            Request(RequestId.UpdateFamilyParameter, dir, xml);
            Request(RequestId.UpdateFamilyParameter, dir, xml);
            Request(RequestId.UpdateFamilyParameter, dir, xml);

            Assert.False(File.Exists(Path.Combine(dir, "Halter.rfa")));
            Assert.False(File.Exists(Path.Combine(dir, "Stützen", "Stütze.0003.rfa")));
            foreach (string file in new[] { Path.Combine(dir, "Halter.prb"), Path.Combine(dir, "Stützen", "Stütze.rfa") })
            {
                // Read back from disk, so these checks prove the changes were saved.
                FamilyManager fm = Family(file);
                Assert.All(new[] { "CAx_Breite", "CAx_Faktor", "CAx_Kennung" }, n => Assert.NotNull(fm.get_Parameter(n)));
                Assert.Equal("RALDERIO", fm.get_Parameter("CAx_Hersteller").Value);
            }
            // CAx_Kennung's definition went into the shared file's existing group "Data" (no second group)
            string[] rows = File.ReadAllLines(shared);
            // Only one GROUP row may remain, group 1 named Data, so the new definition reused it.
            Assert.Equal(new[] { "GROUP\t1\tData" }, rows.Where(r => r.StartsWith("GROUP\t")));
            // Shared parameter rows are tab-separated, and field 5 is the group id; "1" ties
            // CAx_Kennung to the Data group.
            Assert.Equal("1", rows.Single(r => r.StartsWith("PARAM\t") && r.Split('\t')[2] == "CAx_Kennung").Split('\t')[5]);
        }

        [Fact]
        public void Family_parameters_follow_the_attributes_of_the_xml_file()
        {
            ExternalCommandData data = Open();
            // "other" acts as the session's own shared parameter file, which UpdateParameters must
            // restore afterwards.
            string dir = TempDir(), shared = Path.Combine(dir, "shared.txt"), other = Path.Combine(dir, "other.txt");
            string xml = ParameterFile(dir, shared);
            File.Copy(Path.Combine(Source, "shared-parameters.txt"), other);
            uiapp.Application.SharedParametersFilename = other;
            Family(Path.Combine(dir, "Halter.rfa"), "Halter");
            Document family = uiapp.Application.OpenDocumentFile(Path.Combine(dir, "Halter.rfa"));

            // The project document is refused and yields false; only the family document is
            // updated.
            Assert.False(FamilyLoader_Utils.Utils.UpdateParameters(uiapp, doc, xml));
            Assert.True(FamilyLoader_Utils.Utils.UpdateParameters(uiapp, family, xml));
            FamilyManager fm = family.FamilyManager;
            Assert.Equal("RALDERIO", fm.get_Parameter("CAx_Hersteller").Value);                 // overwriteValue
            Assert.True(fm.get_Parameter("CAx_Breite").IsInstance);                              // isTypeParameter="false"
            Assert.Equal(0.5, fm.get_Parameter("CAx_Breite").Value);
            Assert.False(fm.get_Parameter("CAx_Faktor").IsInstance);
            Assert.Equal("CAx_Breite * 2", fm.get_Parameter("CAx_Faktor").Formula);              // isFormula
            FamilyParameter kennung = fm.get_Parameter("CAx_Kennung");                         // isSharedParameter
            Assert.True(kennung.IsShared);
            Assert.Contains(kennung.GUID.ToString(), File.ReadAllText(shared));
            Assert.Null(fm.get_Parameter("CAx_Fremd"));                                          // unknown group label
            // The session's shared parameter file is the same as before the update.
            Assert.Equal(other, uiapp.Application.SharedParametersFilename);

            // an existing parameter without overwriteValue keeps its value; a missing shared file is
            // reported and the session's shared parameter file takes the definition
            File.WriteAllText(xml, File.ReadAllText(xml).Replace(" overwriteValue=\"true\"", "").Replace("\"RALDERIO\"", "\"neu\"").Replace(shared, Path.Combine(dir, "fehlt.txt")).Replace("CAx_Kennung", "CAx_Code"));
            Assert.True(FamilyLoader_Utils.Utils.UpdateParameters(uiapp, family, xml));
            Assert.Equal("RALDERIO", fm.get_Parameter("CAx_Hersteller").Value);
            // The message is in German because Open sets a German session.
            Assert.Contains(TaskDialog.Shown, s => s.Contains("Datei existiert nicht"));
            Assert.Contains(fm.get_Parameter("CAx_Code").GUID.ToString(), File.ReadAllText(other));
        }

        [Fact]
        public void Family_parameter_numbers_of_the_xml_file_read_the_same_under_a_comma_culture()
        {
            Open();
            string dir = TempDir();
            string xml = ParameterFile(dir, Path.Combine(dir, "shared.txt"));
            Family(Path.Combine(dir, "Halter.rfa"), "Halter");
            Document family = uiapp.Application.OpenDocumentFile(Path.Combine(dir, "Halter.rfa"));
            CultureInfo culture = CultureInfo.CurrentCulture;
            // de-DE uses a comma as the decimal separator, so a culture-dependent parse of "0.5"
            // would not give 0.5.
            CultureInfo.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                Assert.True(FamilyLoader_Utils.Utils.UpdateParameters(uiapp, family, xml));      // a new parameter
                Assert.Equal(0.5, family.FamilyManager.get_Parameter("CAx_Breite").Value);
                // Sets a new value and adds overwriteValue, so the existing parameter must take
                // 1.25.
                File.WriteAllText(xml, File.ReadAllText(xml).Replace("value=\"0.5\"", "value=\"1.25\" overwriteValue=\"true\""));
                Assert.True(FamilyLoader_Utils.Utils.UpdateParameters(uiapp, family, xml));      // overwriteValue
                Assert.Equal(1.25, family.FamilyManager.get_Parameter("CAx_Breite").Value);
            }
            finally { CultureInfo.CurrentCulture = culture; }
        }

        [Fact]
        public void Change_family_parameter_name_replaces_CAx_testB_by_a_shared_CAx_testD()
        {
            Open();
            string dir = TempDir(), shared = Path.Combine(dir, "shared.txt"), file = Path.Combine(dir, "Halter.rfa");
            // The shared file's group is renamed to Modelleigenschaften, and a PARAM row for
            // CAx_testB with a fresh GUID in group 1 is appended.
            File.WriteAllText(shared, File.ReadAllText(Path.Combine(Source, "shared-parameters.txt")).Replace("\tData", "\tModelleigenschaften")
                + "PARAM\t" + Guid.NewGuid() + "\tCAx_testB\tTEXT\t\t1\t1\t\t1\n");
            // The family's CAx_Hersteller becomes CAx_testB, so the command has a parameter to
            // replace.
            File.WriteAllText(file, File.ReadAllText(Path.Combine(Source, "family.rfa")).Replace("CAx_Hersteller", "CAx_testB"));
            uiapp.Application.SharedParametersFilename = shared;
            uiapp.ActiveUIDocument = new UIDocument(uiapp.Application.OpenDocumentFile(file));

            string message = "";
            Assert.Equal(Result.Succeeded, new ChangeFamilyParameterName().Execute(new ExternalCommandData(uiapp), ref message, new ElementSet()));
            FamilyManager fm = uiapp.ActiveUIDocument.Document.FamilyManager;
            Assert.Null(fm.get_Parameter("CAx_testB"));
            Assert.True(fm.get_Parameter("CAx_testD").IsShared);
            // The value of the replaced CAx_testB carries over into CAx_testD.
            Assert.Equal("alt", fm.get_Parameter("CAx_testD").Value);
            Assert.Equal(shared, uiapp.Application.SharedParametersFilename);
        }

        [Fact]
        public void Update_element_parameters_writes_the_CAx_parameters_of_the_selected_element()
        {
            Open(10);
            // The plural request comes first and the singular one second, the same pairing used
            // for the other selected elements below.
            Request(RequestId.UpdateElementParameters);
            Request(RequestId.UpdateElementParameter);

            Element duct = doc.GetElement(new ElementId(10));
            Assert.Equal("X", duct.LookupParameter("CAx_Trasse_Medium").AsString());
            Assert.Equal("OKFF EG", duct.LookupParameter("CAx_Trassenbezugsebene").AsString());
            Assert.Equal(10, duct.LookupParameter("CAx_Ebenenhöhenwert").AsDouble());
            Assert.Equal(2.5, duct.LookupParameter("CAx_Versatzhöhe_Bauteil").AsDouble());
            // Expected 10 × (2·1 + 2·0.5) = 10 × 3 = 30, compared to nine decimal places.
            Assert.Equal(10 * (2 * 1 + 2 * 0.5), duct.LookupParameter("CAx_KA-Fläche").AsDouble(), 9);

            // a pipe on UG in a system without a medium: its medium is X, its unset trade takes the default,
            // and UG's unset reference gives way to the level name
            uiapp.ActiveUIDocument.Selection.SetElementIds(new List<ElementId> { new ElementId(30) });
            Request(RequestId.UpdateElementParameters);
            Request(RequestId.UpdateElementParameter);
            Element pipe = doc.GetElement(new ElementId(30));
            Assert.Equal("X", pipe.LookupParameter("CAx_Trasse_Medium").AsString());
            Assert.Equal("HLS", pipe.LookupParameter("CAx_Gewerk").AsString());
            Assert.Equal("UG", pipe.LookupParameter("CAx_Trassenbezugsebene").AsString());

            // a pipe without a level keeps its reference unset and still gets its medium and trade
            uiapp.ActiveUIDocument.Selection.SetElementIds(new List<ElementId> { new ElementId(31) });
            Request(RequestId.UpdateElementParameters);
            Request(RequestId.UpdateElementParameter);
            Element loose = doc.GetElement(new ElementId(31));
            Assert.Equal("X", loose.LookupParameter("CAx_Trasse_Medium").AsString());
            Assert.Equal("HLS", loose.LookupParameter("CAx_Gewerk").AsString());
            Assert.False(loose.LookupParameter("CAx_Trassenbezugsebene").HasValue);
        }

        [Fact]
        public void Parameter_transfer_lists_the_source_parameters_and_copies_the_checked_ones()
        {
            ExternalCommandData data = Open(10);
            // Startup creates App.m_thisApp, which holds the dialog that TransmitParameter opens.
            new App().OnStartup(new UIControlledApplication(uiapp));
            Assert.Equal(Result.Succeeded, new TransmitParameter().Run(data));
            ParameterTransferDlg dlg = App.m_thisApp.MyForm;
            try
            {
                // Runs the GetDataValues request raised when the dialog loaded, which fills the
                // list from element 10.
                ExternalEvent.RunPending(uiapp);
                List<string> listed = dlg.ListBox_parameter.Items.Cast<string>().ToList();
                Assert.Contains("Comments", listed);
                Assert.Contains("Mark", listed);
                Assert.DoesNotContain("CAx_Trassenbezugsebene", listed);   // empty text

                // The selection is switched to the targets only after the source was read, since
                // the transfer writes to the elements selected at click time.
                uiapp.ActiveUIDocument.Selection.SetElementIds(new List<ElementId> { new ElementId(11), new ElementId(12) });
                dlg.ListBox_parameter.SetItemChecked(listed.IndexOf("Comments"), true);
                ((Button)dlg.Controls.Find("Button_transfer", true).Single()).PerformClick();   // by name, as the host's --click
                // Runs the SetDataValues request queued by the click.
                ExternalEvent.RunPending(uiapp);
            }
            finally { dlg.Close(); }
            foreach (int id in new[] { 11, 12 })
            {
                // The checked Comments value comes from element 10 and is copied to each target.
                Assert.Equal("Zuluft", doc.GetElement(new ElementId(id)).LookupParameter("Comments").AsString());
                // Mark was not checked, so each target keeps its own value: element 11 stays K-2
                // and element 12 stays K-3.
                Assert.Equal("K-" + (id - 9), doc.GetElement(new ElementId(id)).LookupParameter("Mark").AsString());
            }
        }

        [Fact]
        public void The_GUID_dialog_needs_its_family()
        {
            Open();
            // The shared Data must be filled from the document before the dialog is built.
            Assert.True(Data.ObtainData(doc));
            using (DialogGetGUID dlg = new DialogGetGUID(uiapp))
            {
                dlg.Show();
                Button getGuid = (Button)dlg.Controls.Find("m_button_getGUID", true).Single();
                Assert.Equal("selectFolder", getGuid.Text);
                // The first click runs while element 20 is still in the document.
                getGuid.PerformClick();
                using (Transaction t = new Transaction(doc, "remove"))
                {
                    t.Start();
                    doc.Delete(new ElementId(20));
                    t.Commit();
                }
                getGuid.PerformClick();   // without its family the click does nothing
            }
        }
    }
}
