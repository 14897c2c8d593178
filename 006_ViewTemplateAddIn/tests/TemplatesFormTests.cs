/*
 * Drives the view template tool end to end. Each test loads project.xml into a new Revit
 * application, starts the tool through its command, clicks the form's buttons and runs the raised
 * external events by hand with ExternalEvent.RunPending. A chain of timers in Watch catches each
 * modal dialog the handlers open, answers it with the test's action for its place in the sequence,
 * and records it as type name plus text. Results are then checked on the project: which templates
 * exist, their filters with visibility, and override patterns.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ViewTemplate_Add_In.Forms;
using Xunit;
using Application = Autodesk.Revit.ApplicationServices.Application;
using View = Autodesk.Revit.DB.View;

// Windows Forms and the ribbon are one per process: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ViewTemplate_Add_In.Tests
{
    /// <summary>
    /// xUnit makes a new instance per test, so every test starts from an untouched project and
    /// Dispose tears it down again.
    /// </summary>
    public class TemplatesFormTests : IDisposable
    {
        /// <summary>
        /// Three folders up from the test assembly is where project.xml and external.xml are read
        /// from.
        /// </summary>
        static readonly string Dir = Path.Combine(Path.GetDirectoryName(typeof(TemplatesFormTests).Assembly.Location), "..", "..", "..");
        static readonly string External = Path.GetFullPath(Path.Combine(Dir, "external.xml"));

        readonly UIApplication uiapp;
        readonly Document doc;
        readonly TemplatesForm form;

        /// <summary> project.xml open, the tool started by its command </summary>
        public TemplatesFormTests()
        {
            var app = new Application();
            doc = Document.FromXml(File.ReadAllText(Path.Combine(Dir, "project.xml")), app);
            uiapp = new UIApplication(app) { ActiveUIDocument = new UIDocument(doc) };
            string message = "";
            Assert.Equal(Result.Succeeded, new Command().Execute(new ExternalCommandData(uiapp), ref message, new ElementSet()));
            // Execute does not return the form it shows, so the test takes it from the open forms;
            // Last picks the newest.
            form = Application_OpenForms().OfType<TemplatesForm>().Last();
        }

        /// <summary>
        /// Closing the form raises the deselect event when an external file is open. DoEvents lets
        /// pending window messages run, and RunPending then runs whatever event was raised.
        /// </summary>
        public void Dispose()
        {
            form.Close();
            System.Windows.Forms.Application.DoEvents();
            ExternalEvent.RunPending(uiapp);
        }

        static IEnumerable<Form> Application_OpenForms() { return System.Windows.Forms.Application.OpenForms.Cast<Form>(); }

        /// <summary>
        /// Searches nested controls too and demands exactly one match, so a missing or duplicated
        /// control name fails the test at once.
        /// </summary>
        T Find<T>(Form f, string name) where T : Control { return (T)f.Controls.Find(name, true).Single(); }
        void Click(Form f, string name) { Find<Button>(f, name).PerformClick(); }

        /// <summary> Clicks the form's button and runs the raised events; each modal dialog they show is answered in turn
        /// (the rest closed); returns the dialogs' type names and texts </summary>
        List<string> Run(string button, params Action<Form>[] answers)
        {
            var seen = new List<string>();
            Watch(seen, answers, null);
            // Watch is started before the click because the handlers' dialogs are modal and block
            // RunPending until answered. The finally disposes the last waiting timer even if the
            // click throws.
            try { Click(form, button); ExternalEvent.RunPending(uiapp); }
            finally { watching.Dispose(); }
            return seen;
        }

        /// <summary>
        /// The timer currently waiting for the next dialog.
        /// </summary>
        Timer watching;

        /// <summary> A new timer for each dialog: a timer does not tick again while its Tick (the answer that opens the next dialog) runs </summary>
        void Watch(List<string> seen, Action<Form>[] answers, Form last)
        {
            var timer = watching = new Timer { Interval = 30 };
            timer.Tick += (s, e) =>
            {
                // Picks the newest visible modal form. Skipping last keeps the dialog just
                // answered from being counted again while it is still closing.
                Form f = Application_OpenForms().LastOrDefault(x => x.Modal && x.Visible);
                if (f == null || f == last) return;
                // This timer is done once it has found its dialog; the one created by Watch below
                // waits for the next.
                timer.Dispose();
                // A ConfirmationForm is recorded by its report text, any other dialog by its
                // title.
                seen.Add(f.GetType().Name + ": " + (f is ConfirmationForm ? Find<TextBox>(f, "tbInfo").Text : f.Text));
                Watch(seen, answers, f);
                // The n-th dialog gets the n-th answer, and any dialog beyond the answers is
                // closed. With one answer, the first dialog is answered and a following report is
                // closed.
                if (seen.Count <= answers.Length) answers[seen.Count - 1](f); else f.Close();
            };
            timer.Start();
        }

        /// <summary>
        /// Uses the form's own entry point, then runs the select event so the reference list
        /// switches to the external templates.
        /// </summary>
        void OpenExternal() { form.SelectExternalFile(External); ExternalEvent.RunPending(uiapp); }
        void Choose(string reference, string[] filters, params string[] targets)
        {
            var lb = Find<ListBox>(form, "lbReferenceTemplates");
            lb.SelectedItem = lb.Items.Cast<View>().Single(v => v.Name == reference);
            var clb = Find<CheckedListBox>(form, "clbFilters");
            // Checks exactly the named filters and unchecks the rest. The filter list is only
            // filled once the reference selection above has raised SelectedIndexChanged.
            for (int i = 0; i < clb.Items.Count; i++) clb.SetItemChecked(i, filters.Contains(((Element)clb.Items[i]).Name));
            clb = Find<CheckedListBox>(form, "clbTargets");
            for (int i = 0; i < clb.Items.Count; i++) clb.SetItemChecked(i, targets.Contains(((Element)clb.Items[i]).Name));
        }

        /// <summary>
        /// Null when no template has that name, so a missing template shows up as a failed assert.
        /// </summary>
        View Template(string name) { return new FilteredElementCollector(doc).OfClass(typeof(View)).Cast<View>().SingleOrDefault(v => v.IsTemplate && v.Name == name); }
        /// <summary>
        /// Lists a view's filters in their order and marks the invisible ones, e.g. "Ducts
        /// (hidden), Walls".
        /// </summary>
        string Filters(View v) { return string.Join(", ", v.GetFilters().Select(id => doc.GetElement(id).Name + (v.GetFilterVisibility(id) ? "" : " (hidden)"))); }
        string Pattern(ElementId id) { return doc.GetElement(id).GetType().Name + " " + doc.GetElement(id).Name; }

        [Fact]
        public void Startup_puts_the_button_on_the_RALDERIO_tab()
        {
            // Runs against the same application as the tool, so the ViewTemplates panel must
            // appear under the RALDERIO tab holding just the command's button.
            Assert.Equal(Result.Succeeded, new App().OnStartup(new UIControlledApplication(uiapp)));
            var button = (PushButton)uiapp.GetRibbonPanels("RALDERIO").Single(p => p.Name == "ViewTemplates").GetItems().Single();
            Assert.Equal("ViewTemplate_Add_In.Command", button.ClassName);
        }

        [Fact]
        public void The_external_file_opens_lists_its_templates_and_closes()
        {
            OpenExternal();
            Assert.Equal("external", form.ExternalFileDocument.Title);
            Assert.Equal(new[] { "Mechanical Plan", "Plumbing Plan" }, Find<ListBox>(form, "lbReferenceTemplates").Items.Cast<View>().Select(v => v.Name));
            Assert.Equal(1, uiapp.Application.Documents.Size);

            Run("bClearFile");
            Assert.Null(form.ExternalFileDocument);
            Assert.True(uiapp.Application.Documents.IsEmpty);
            // The list is back to the project's own three templates once the external file is
            // gone.
            Assert.Equal(3, Find<ListBox>(form, "lbReferenceTemplates").Items.Count);
        }

        [Fact]
        public void Import_copies_the_template_with_its_filters_and_patterns()
        {
            OpenExternal();
            Choose("Plumbing Plan", new string[0]);
            // The import report is the only dialog, because the project has no template named
            // Plumbing Plan.
            Assert.Equal(new[] { "ConfirmationForm: ViewTemplateImportSucceed: Plumbing Plan" }, Run("bImport"));
            View copy = Template("Plumbing Plan");
            // The copy keeps the external filter together with its hidden state.
            Assert.Equal("Ducts (hidden)", Filters(copy));
            // the project's own "Solid fill" stands for the external one
            Assert.Equal(new ElementId(30), copy.GetFilterOverrides(copy.GetFilters().Single()).CutFillPatternId);
        }

        [Fact]
        public void Apply_copies_new_filters_and_asks_about_a_filter_of_the_same_name()
        {
            OpenExternal();
            Choose("Mechanical Plan", new[] { "Ducts", "Walls" }, "Structural Plan", "Architectural Plan");
            // Walls on the first target only: the one of this file, reused with the copied Ducts for the second
            var dialogs = Run("bApply", f => Click(f, "bReplace"));
            // Architectural Plan already has Walls, so only Ducts is new there (1 of 2).
            // Structural Plan had no filters, so both are new (2 of 2).
            Assert.Equal(new[] { "CommunicationForm: Caution",
                "ConfirmationForm: ApplyFiltersReport: Architectural Plan: 1 / 2\r\nApplyFiltersReport: Structural Plan: 2 / 2".Replace("\r\n", Environment.NewLine) }, dialogs);
            View target = Template("Structural Plan");
            Assert.Equal("Ducts (hidden), Walls", Filters(target));
            // Walls on Structural Plan is the project's element 20, placed after the copied Ducts
            // and keeping its own line pattern.
            Assert.Equal(new ElementId(20), target.GetFilters().Last());
            Assert.Equal("LinePatternElement Dot", Pattern(target.GetFilterOverrides(new ElementId(20)).ProjectionLinePatternId));
            // Ducts is copied once and shared by both targets.
            Assert.Equal(1, new FilteredElementCollector(doc).OfClass(typeof(FilterElement)).Count(f => f.Name == "Ducts"));
        }

        [Fact]
        public void Apply_copies_an_external_filter_whose_id_is_taken_here()
        {
            // the external Ducts filter gets the id of this file's Structural Plan
            string file = Path.Combine(Path.GetTempPath(), "external-ids.xml");
            // The temporary copy differs from external.xml only in that id, and it is deleted once
            // the apply has run.
            File.WriteAllText(file, File.ReadAllText(External).Replace("\"510\"", "\"11\""));
            form.SelectExternalFile(file);
            ExternalEvent.RunPending(uiapp);
            Choose("Mechanical Plan", new[] { "Ducts" }, "Structural Plan");
            Run("bApply");
            File.Delete(file);
            Assert.Equal("Ducts (hidden)", Filters(Template("Structural Plan")));
        }
        /// <summary>
        /// One string for all project templates sorted by name, e.g. "Architectural Plan: Walls;
        /// Structural Plan: ". A template without filters ends after its colon.
        /// </summary>
        string Templates()
        {
            return string.Join("; ", new FilteredElementCollector(doc).OfClass(typeof(View)).Cast<View>().Where(v => v.IsTemplate).OrderBy(v => v.Name).Select(v => v.Name + ": " + Filters(v)));
        }

        /// <summary> Answers the clash dialog by its button; a rename types the given names, one per rename dialog </summary>
        Action<Form>[] Answers(string button, params string[] names)
        {
            // The first dialog, the clash dialog, gets the button click. Each later dialog gets
            // the next name typed in and Rename clicked, so ("bAddRename", "Walls", "Walls 2")
            // answers three dialogs.
            return new Action<Form>[] { f => Click(f, button) }.Concat(names.Select(n => (Action<Form>)(f =>
            {
                Find<TextBox>(f, "tbNewName").Text = n;
                Click(f, "bRename");
            }))).ToArray();
        }

        [Theory]
        [InlineData("bReplace", "ViewTemplateReplaceSucceed: Mechanical Plan", "Architectural Plan: Walls; Mechanical Plan: Ducts (hidden), Walls; Structural Plan: ")]
        [InlineData("bAddAutoRename", "ViewTemplateImportSucceed: Mechanical Plan 1", "Architectural Plan: Walls; Mechanical Plan: Walls; Mechanical Plan 1: Ducts (hidden), Walls; Structural Plan: ")]
        [InlineData("bAddRename", "ViewTemplateImportSucceed: HVAC", "Architectural Plan: Walls; HVAC: Ducts (hidden), Walls; Mechanical Plan: Walls; Structural Plan: ")]
        [InlineData("bCancel", null, "Architectural Plan: Walls; Mechanical Plan: Walls; Structural Plan: ")]
        public void A_template_of_the_same_name_is_replaced_imported_renamed_or_left(string button, string report, string templates)
        {
            OpenExternal();
            Choose("Mechanical Plan", new string[0]);
            var dialogs = Run("bImport", Answers(button, "HVAC"));
            // The report comes after the clash dialog, or after the clash and rename dialogs for
            // bAddRename. For Cancel no further dialog is expected, so SingleOrDefault yields
            // null.
            Assert.Equal(report == null ? null : "ConfirmationForm: " + report, dialogs.Skip(button == "bAddRename" ? 2 : 1).SingleOrDefault());
            Assert.Equal(templates, Templates());
        }

        [Fact]
        public void Replace_without_an_external_file_only_reports_the_error()
        {
            Choose("Mechanical Plan", new string[0]);
            // Without an external file the reference Mechanical Plan comes from the project
            // itself. Replace then ends in an error box as the second and last dialog.
            var dialogs = Run("bImport", Answers("bReplace"));
            Assert.Equal(2, dialogs.Count);
            Assert.EndsWith("ErrorMessageTitle", dialogs[1]);
        }

        [Theory]
        [InlineData("bAddAutoRename", "Walls1")]
        [InlineData("bAddRename", "Own walls", "Own walls")]
        // a taken name brings the rename dialog back
        [InlineData("bAddRename", "Walls 2", "Walls", "Walls 2")]
        [InlineData("bCancel", "")]
        public void A_filter_of_the_same_name_is_replaced_renamed_or_skipped(string button, string filters, params string[] names)
        {
            OpenExternal();
            // Structural Plan starts with no filters, so afterwards it shows only what the clash
            // answer let through.
            Choose("Mechanical Plan", new[] { "Walls" }, "Structural Plan");
            var dialogs = Run("bApply", Answers(button, names));
            Assert.Equal(filters, Filters(Template("Structural Plan")));
            // The clash dialog, one rename dialog per typed name, then the report. For "Walls"
            // then "Walls 2" that is 2 + 2 = 4; with no names it is 2.
            Assert.Equal(2 + names.Length, dialogs.Count);
        }
    }
}
