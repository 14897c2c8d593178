using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Type_Parameter_Overrider.Forms;
using Xunit;
using RevitApplication = Autodesk.Revit.ApplicationServices.Application;

// The form is a singleton and ExternalEvent's queue is static: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Type_Parameter_Overrider.Tests
{
    public class TypeParameterOverriderTests : IDisposable
    {
        static readonly string Source = Path.Combine(Path.GetDirectoryName(typeof(TypeParameterOverriderTests).Assembly.Location), "..", "..", "..");

        readonly List<string> messages = new List<string>();
        Document doc;
        UIApplication uiapp;

        public TypeParameterOverriderTests()
        {
            System.Windows.Forms.Application.Idle += AnswerMessageBoxes;
            TaskDialog.Shown.Clear();
        }

        public void Dispose()
        {
            System.Windows.Forms.Application.Idle -= AnswerMessageBoxes;
            foreach (Form form in System.Windows.Forms.Application.OpenForms.Cast<Form>().ToList())
                form.Close();
        }

        /// <summary>The user's answer to a message box: its text is kept and its default button pressed.</summary>
        void AnswerMessageBoxes(object sender, EventArgs e)
        {
            foreach (Form form in System.Windows.Forms.Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
            {
                messages.Add(string.Join(" ", form.GetType().GetFields(BindingFlags.NonPublic | BindingFlags.Instance)
                    .Where(f => f.FieldType == typeof(string)).Select(f => (string)f.GetValue(form))));
                if (form.AcceptButton != null) form.AcceptButton.PerformClick(); else form.Close();
            }
        }

        /// <summary>Opens the door model with the picks to come and shows the overrider form through its command.</summary>
        TypeAndParametersOverriderForm Show(params int[] picks)
        {
            doc = Document.FromXml(File.ReadAllText(Path.Combine(Source, "doors.xml")), new RevitApplication());
            uiapp = new UIApplication(doc.Application) { ActiveUIDocument = new UIDocument(doc) };
            foreach (int id in picks)
                uiapp.ActiveUIDocument.Selection.Picks.Enqueue(new Reference(doc.GetElement(new ElementId(id))));
            string message = "";
            Assert.Equal(Result.Succeeded, new CmdTypeAndParametersOverrider().Execute(new ExternalCommandData(uiapp), ref message, new ElementSet()));
            return TypeAndParametersOverriderForm.Instance;
        }

        /// <summary>Presses the button and lets Revit run the external event that it raised.</summary>
        void Click(Form form, string button)
        {
            ((Button)form.Controls.Find(button, true).Single()).PerformClick();
            ExternalEvent.RunPending(uiapp);
        }

        static DataGridView Grid(Form form) { return (DataGridView)form.Controls.Find("dgvOverridableParameters", true).Single(); }

        static void SelectRow(Form form, string parameter)
        {
            foreach (DataGridViewRow row in Grid(form).Rows)
                row.Selected = (string)row.Cells["Reference Parameter"].Value == parameter;
        }

        string Value(int id, string parameter)
        {
            Parameter p = doc.GetElement(new ElementId(id)).LookupParameter(parameter);
            return p == null ? null : p.AsString();
        }

        [Fact]
        public void Startup_puts_the_overrider_and_the_import_into_a_split_button_on_panel_MagicX()
        {
            Autodesk.Windows.ComponentManager.Ribbon.Tabs.Clear();
            UIControlledApplication uic = new UIControlledApplication(new UIApplication(new RevitApplication()));
            Assert.Equal(Result.Succeeded, new App().OnStartup(uic));

            // The lookup of 013's DocEventSubscriber: the first item of panel MagicX on tab RALDERIO.
            RibbonPanel panel = uic.GetRibbonPanels("RALDERIO").Single(p => p.Name == "MagicX");
            SplitButton split = (SplitButton)panel.GetItems().First();
            Assert.Equal(new[] { "TypeAndParametersOverrider", "ImportFamilyParameters" }, split.GetItems().Select(b => b.Name));
            Assert.Equal("Type_Parameter_Overrider.CmdImportFamilyParameters", split.GetItems()[1].ClassName);
        }

        [Fact]
        public void Transfer_copies_the_chosen_parameters_to_all_targets_adding_the_missing_one_to_their_family()
        {
            TypeAndParametersOverriderForm form = Show(100, 101, 102);
            Assert.True(form.Visible);
            Click(form, "bReference");
            Click(form, "bTarget");
            Click(form, "bMultipleTargets");
            Assert.Equal(100, form.ReferenceElement.Id.IntegerValue);
            Assert.Equal(new[] { 102 }, form.TargetElements.Select(e => e.Id.IntegerValue));

            Grid(form).ClearSelection();
            foreach (DataGridViewRow row in Grid(form).Rows)
                row.Selected = new[] { "Comments", "Fire Rating" }.Contains((string)row.Cells["Reference Parameter"].Value);
            Click(form, "bReplaceOnlyParams");

            // "Yes" to the question whether the other targets are edited too.
            foreach (int target in new[] { 101, 102 })
            {
                Assert.Equal("reference", Value(target, "Comments"));
                Assert.Equal("EI30", Value(target, "Fire Rating"));
            }
            Assert.Contains(messages, m => m.Contains("Target elements were edited."));
        }

        [Fact]
        public void Replace_gives_the_target_the_type_of_the_reference_and_then_its_parameters()
        {
            TypeAndParametersOverriderForm form = Show(100, 101);
            Click(form, "bReference");
            Click(form, "bTarget");
            SelectRow(form, "Comments");
            Click(form, "bReplace");

            Assert.Equal(41, ((FamilyInstance)doc.GetElement(new ElementId(101))).Symbol.Id.IntegerValue);
            Assert.Equal("reference", Value(101, "Comments"));
            Assert.Equal("", Value(102, "Comments"));
            Assert.Contains(messages, m => m.Contains("One element was replaced."));
        }

        [Fact]
        public void With_more_targets_the_questions_and_the_confirmation_of_a_replace_of_several_parameters_give_their_counts()
        {
            TypeAndParametersOverriderForm form = Show(100, 101, 102);
            Click(form, "bReference");
            Click(form, "bTarget");
            Click(form, "bMultipleTargets");
            SelectRow(form, "Comments");
            Click(form, "bReplaceOnlyParams");
            Assert.Contains(messages, m => m.Contains("The parameter was overridden in 2 target elements"));

            foreach (DataGridViewRow row in Grid(form).Rows)
                row.Selected = new[] { "Comments", "Fire Rating" }.Contains((string)row.Cells["Reference Parameter"].Value);
            Click(form, "bReplace");

            Assert.Contains(messages, m => m.Contains("Parameters were overridden in 2 target elements"));
            Assert.Equal(41, ((FamilyInstance)doc.GetElement(new ElementId(102))).Symbol.Id.IntegerValue);
            Assert.Equal("EI30", Value(102, "Fire Rating"));
            Assert.Contains(messages, m => m.Contains("4 parameters were overridden"));
        }

        [Fact]
        public void A_cancelled_pick_shows_the_form_again_without_a_reference_and_a_target_of_another_category_is_refused()
        {
            TypeAndParametersOverriderForm form = Show(103, 100);
            Click(form, "bTarget");
            Click(form, "bReference");
            Assert.True(form.Visible);
            Click(form, "bReference");
            Assert.True(form.Visible);
            Assert.Equal(100, form.ReferenceElement.Id.IntegerValue);

            Click(form, "bReplace");
            Assert.Contains(messages, m => m.Contains("must have the same category"));
            Assert.Equal(51, ((FamilyInstance)doc.GetElement(new ElementId(103))).Symbol.Id.IntegerValue);
        }

        /// <summary>
        /// Imports the XML text into the door family, in a session whose shared parameter file is a copy of the
        /// tests' one (sessionHasFile) or none; {shared} in the text names that copy.
        /// </summary>
        XElement Import(string xml, bool sessionHasFile, out RevitApplication app, out string shared)
        {
            shared = Path.Combine(Path.GetTempPath(), "shared-" + Guid.NewGuid() + ".txt");
            File.Copy(Path.Combine(Source, "shared-parameters.txt"), shared);
            string file = Path.Combine(Path.GetTempPath(), "family-parameters-" + Guid.NewGuid() + ".xml");
            File.WriteAllText(file, xml.Replace("{shared}", shared));
            app = new RevitApplication { SharedParametersFilename = sessionHasFile ? shared : "" };
            doc = Document.FromXml(File.ReadAllText(Path.Combine(Source, "door-family.rfa")), app);
            // The file's numbers read the same under a comma culture.
            System.Globalization.CultureInfo culture = System.Globalization.CultureInfo.CurrentCulture;
            System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try { CmdImportFamilyParameters.Import(app, doc, file); }
            finally { System.Globalization.CultureInfo.CurrentCulture = culture; }
            return XElement.Parse(doc.ToXml());
        }

        static XElement Row(XElement family, string name)
        {
            return family.Elements("FamilyParameter").SingleOrDefault(p => (string)p.Attribute("name") == name);
        }

        [Fact]
        public void Import_sets_and_adds_family_parameters_and_puts_the_users_shared_parameter_file_back()
        {
            RevitApplication app;
            string shared;
            XElement family = Import(File.ReadAllText(Path.Combine(Source, "family-parameters.xml")), false, out app, out shared);

            Assert.Equal("3", (string)Row(family, "Width").Attribute("value"));
            Assert.Equal("old", (string)Row(family, "Mark").Attribute("value"));
            Assert.Equal("Width / 10", (string)Row(family, "Frame Width").Attribute("formula"));
            Assert.Equal("false", (string)Row(family, "Frame Width").Attribute("instance"));
            Assert.Equal("PG_GENERAL", (string)Row(family, "Leaves").Attribute("group"));
            Assert.Equal("true", (string)Row(family, "Leaves").Attribute("instance"));
            Assert.Equal("aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee", (string)Row(family, "Fire Rating").Attribute("guid"));
            Assert.Equal("", app.SharedParametersFilename);
        }

        [Fact]
        public void Import_rules_of_overwriteValue_isFormula_isTypeParameter_a_missing_shared_file_and_an_existing_shared_group()
        {
            RevitApplication app;
            string shared;
            XElement family = Import(@"<FamilyParameterList>
  <FamilyParameter type=""Length"" groupName=""Dimensions"" name=""Width"" value=""4"" isFormula=""false"" overwriteValue=""false"" />
  <FamilyParameter type=""Text"" groupName=""Identity Data"" name=""Mark"" value=""&quot;M&quot;"" isFormula=""true"" overwriteValue=""true"" />
  <FamilyParameter type=""Length"" groupName=""Nowhere"" name=""Depth"" value=""1"" isFormula=""false"" isTypeParameter=""false"" isSharedParameter=""false"" />
  <FamilyParameter type=""Length"" groupName=""Construction"" name=""Leaf Thickness"" value=""0.2"" isFormula=""false"" isTypeParameter=""true"" isSharedParameter=""false"" />
  <FamilyParameter type=""Integer"" groupName=""Other"" name=""Count"" value=""1"" isFormula=""false"" isTypeParameter=""False"" isSharedParameter=""false"" />
  <FamilyParameter type=""Text"" groupName=""Data"" name=""Maker"" value=""ACME"" isFormula=""false"" isTypeParameter=""true"" isSharedParameter=""true"" sharedParameterFile=""/no/such/file.txt"" />
  <FamilyParameter type=""Text"" groupName=""Data"" name=""Supplier"" value=""BCME"" isFormula=""false"" isTypeParameter=""true"" isSharedParameter=""true"" sharedParameterFile=""{shared}"" />
</FamilyParameterList>", true, out app, out shared);

            // overwriteValue other than "true" keeps the value; a formula replaces it.
            Assert.Equal("2.9", (string)Row(family, "Width").Attribute("value"));
            Assert.Equal("\"M\"", (string)Row(family, "Mark").Attribute("formula"));
            // A row's group is found by its label; a label that is not known skips the row.
            Assert.Equal("PG_CONSTRUCTION", (string)Row(family, "Leaf Thickness").Attribute("group"));
            Assert.Equal("0.2", (string)Row(family, "Leaf Thickness").Attribute("value"));
            Assert.Null(Row(family, "Depth"));
            // Only the exact "false" makes an instance parameter.
            Assert.Equal("false", (string)Row(family, "Count").Attribute("instance"));
            // The missing file is reported and the session's file takes the new definition.
            Assert.Contains(TaskDialog.Shown, s => s.Contains("/no/such/file.txt"));
            Assert.NotNull(Row(family, "Maker").Attribute("guid"));
            Assert.Contains("\tMaker\t", File.ReadAllText(shared));
            Assert.Equal(shared, app.SharedParametersFilename);
            // The next new definition goes into the group of that name that is there now.
            string[] lines = File.ReadAllLines(shared);
            string data = lines.Single(l => l.StartsWith("GROUP\t") && l.EndsWith("\tData")).Split('\t')[1];
            Assert.Equal(new[] { "Maker", "Supplier" }, lines.Where(l => l.StartsWith("PARAM\t") && l.Split('\t')[5] == data).Select(l => l.Split('\t')[2]));
            Assert.NotNull(Row(family, "Supplier").Attribute("guid"));
        }
    }
}
