/*
 * Example console entry point that opens one library dialog, chosen by the first command-line
 * argument compared case-insensitively, fills it with sample data and prints the outcome to the
 * console. Each case builds its dialog, wires any events, shows it modally and returns 0. An
 * unknown or missing argument prints the usage line and returns 1. The nested SamplePage and
 * SampleWizard classes give WizardForm a fixed two-page sequence.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon;
using FenroNor.PlantToolsCommon.Sort;
using FenroNor.PlantToolsCommon.Wizard;

namespace PlantToolsCommon.Example
{
    /// <summary>
    /// Opens the dialog named on the command line with sample content:
    /// taskbox | about | findreplace | sort | wizard | signin | connection
    /// </summary>
    static class Program
    {
        /// <summary>
        /// Windows Forms needs the UI thread to run in a single-threaded apartment.
        /// </summary>
        [STAThread]
        static int Main(string[] args)
        {
            // Must run before any control is created so the dialogs get themed rendering.
            Application.EnableVisualStyles();
            // Set once before any dialog is shown, since it is static state on GenericDialog.
            GenericDialog.OverallTitle = "Plant Tools example";
            switch (args.Length > 0 ? args[0].ToLowerInvariant() : "")
            {
                case "taskbox":
                    // The '|'-separated string yields three task buttons with index 0 as the
                    // default. The returned value is printed as the task button, and
                    // VerificationChecked is read afterwards from GenericDialog's static state.
                    int task = GenericDialog.ShowTaskBox(null, null, "Project is locked", "Another user has the project open.",
                        GenericDialogIcons.Warning, "Locked by: alice", "Read-only access is always possible.", GenericDialogIcons.Information,
                        true, "Open read-only|Wait and retry|Cancel opening", 0, true);
                    Console.WriteLine("Task button: " + task + ", do not show again: " + GenericDialog.VerificationChecked);
                    break;
                case "about":
                    new AboutBox("About", "Plant Tools", "1.0.0", "SN-0000-EXAMPLE", "Sample description of the product.",
                        "Expires: 2030-12-31", null, null, "AutoCAD Plant 3D 2018 - 2020").ShowDialog();
                    break;
                case "findreplace":
                    // Mono's Windows Forms shrinks this AutoSize form around its docked tab control to nothing.
                    FindReplaceForm find = new FindReplaceForm { AutoSize = Type.GetType("Mono.Runtime") == null };
                    find.FindNextEvent += (s, e) => Console.WriteLine("Find next: " + find.FindInfo.FindString + " options " + find.FindInfo.Options);
                    find.ReplaceAllEvent += (s, e) => Console.WriteLine("Replace all: " + find.FindInfo.FindString + " -> " + find.FindInfo.ReplaceString);
                    find.ShowDialog();
                    break;
                case "sort":
                    // Keys are column names and values their display captions. One level is preset
                    // on Tag, so the form opens with a sort already defined.
                    SortInfo sortInfo = new SortInfo(new Dictionary<string, string> { { "Tag", "Tag" }, { "Size", "Nominal size" }, { "Spec", "Spec" } });
                    sortInfo.AddLevel().Column = "Tag";
                    // The sort string is built from the edited levels only when the user confirms
                    // with OK.
                    if (new SortColumnsForm(sortInfo).ShowDialog() == DialogResult.OK)
                        Console.WriteLine("Sort: " + FilterUtils.CreateSortString(sortInfo.SortLevels));
                    break;
                case "wizard":
                    Console.WriteLine("Wizard: " + new WizardForm(new SampleWizard()).ShowDialog());
                    break;
                case "signin":
                    string user = Environment.UserName, password = "";
                    // user and password are passed by reference so Do can hand back the entered
                    // values. The name is printed only when Do returns true.
                    if (new SignIn().Do("Sample project", ref user, ref password))
                        Console.WriteLine("Signed in as " + user);
                    break;
                case "connection":
                    ConnectionSettingsControl control = new ConnectionSettingsControl { Dock = DockStyle.Fill, ConnectionSettings = new ConnectionSettings() };
                    Form form = new Form { Text = "Connection settings", Width = 450, Height = 300 };
                    form.Controls.Add(control);
                    // Validation runs on every close, including the title-bar close button. A
                    // ValidationException shows its message and cancels the close, so the form
                    // stays open until the settings pass.
                    form.FormClosing += (s, e) =>
                    {
                        try { control.ConnectionSettings.Validate(); }
                        catch (ValidationException ex) { UserMessage.ShowError(form, form.Text, ex.Message); e.Cancel = true; }
                    };
                    Application.Run(form);
                    break;
                default:
                    Console.WriteLine("Usage: PlantToolsCommon.Example.exe taskbox|about|findreplace|sort|wizard|signin|connection");
                    return 1;
            }
            return 0;
        }

        class SamplePage : BaseWizardPage
        {
            readonly string m_name;
            public SamplePage(string name, string text)
            {
                m_name = name;
                Controls.Add(new Label { Text = text, AutoSize = true, Left = 10, Top = 10 });
            }
            public override string PageName { get { return m_name; } }
            public override string PageDescription { get { return "Sample wizard page"; } }
        }

        class SampleWizard : IWizard
        {
            /// <summary>
            /// Pages are created once per wizard, so the navigation methods can compare them by
            /// reference.
            /// </summary>
            readonly IWizardPage[] m_pages = { new SamplePage("Project", "Step 1: choose the project."), new SamplePage("Report", "Step 2: choose the report.") };
            public IWizardPage GetStartupPage() { return m_pages[0]; }
            /// <summary>
            /// Null after the second page marks the end of the sequence; GetPreviousPage likewise
            /// returns null on the first page.
            /// </summary>
            public IWizardPage GetNextPage(IWizardPage currentPage) { return currentPage == m_pages[0] ? m_pages[1] : null; }
            public IWizardPage GetPreviousPage(IWizardPage currentPage) { return currentPage == m_pages[1] ? m_pages[0] : null; }
            public event EventHandler PageCompletedStatusChanged;
            public string WizardName { get { return "Sample wizard"; } }
            public void Dispose() { }
        }
    }
}
