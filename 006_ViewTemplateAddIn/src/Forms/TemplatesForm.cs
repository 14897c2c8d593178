using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using ViewTemplate_Add_In.Resources;
using View = Autodesk.Revit.DB.View;

namespace ViewTemplate_Add_In.Forms
{
    /// <summary>
    /// The view template tool (modeless): a reference view template from this or an external file, its filters, and
    /// the target view templates of this file. The work is done in Revit by the four external events' handlers, which
    /// read the choices here and report back through the *Confirmed / *Failed methods.
    /// </summary>
    public partial class TemplatesForm : Form
    {
        private readonly RevitOperations revitOperations;

        public ExternalEvent SelectExternalFileEvent { get; set; }
        public ExternalEvent DeselectExternalFileEvent { get; set; }
        public ExternalEvent ImportViewTemplateEvent { get; set; }
        public ExternalEvent ApplyFiltersEvent { get; set; }

        /// <summary> The external file opened in Revit, or null </summary>
        public Document ExternalFileDocument { get; set; }
        /// <summary> RevitOperations on the external file, or null </summary>
        public RevitOperations ExternalRevitOperations { get; set; }
        /// <summary> The path of the external file to open </summary>
        public string FilePath { get; private set; }

        public View ReferenceView { get { return lbReferenceTemplates.SelectedItem as View; } }
        public IEnumerable<FilterElement> FiltersToBeApplied { get { return clbFilters.CheckedItems.Cast<FilterElement>().ToList(); } }
        public IEnumerable<View> TargetViews { get { return clbTargets.CheckedItems.Cast<View>().ToList(); } }

        public TemplatesForm(RevitOperations revitOperations)
        {
            this.revitOperations = revitOperations;
            InitializeComponent();
            Icon = Properties.Resources.AVF_Icon_32x32;
            setControlsTexes();
            FillReferenceTemplates();
            FillTargetTemplates();
        }

        /// <summary> Opens the external file (through SelectExternalFileEvent) </summary>
        internal void SelectExternalFile(string filePath)
        {
            FilePath = filePath;
            SelectExternalFileEvent.Raise();
        }

        #region Lists

        /// <summary> The view templates of the external file when one is open, else of this file </summary>
        private void FillReferenceTemplates()
        {
            lbReferenceTemplates.Items.Clear();
            clbFilters.Items.Clear();
            lbReferenceTemplates.Items.AddRange((ExternalRevitOperations ?? revitOperations).GetAllViewTemplates().OrderBy(v => v.Name).ToArray());
        }

        private void FillTargetTemplates()
        {
            clbTargets.Items.Clear();
            clbTargets.Items.AddRange(revitOperations.GetAllViewTemplates().OrderBy(v => v.Name).ToArray());
        }

        private void lbReferenceTemplates_SelectedIndexChanged(object sender, EventArgs e)
        {
            clbFilters.Items.Clear();
            if (ReferenceView != null)
                clbFilters.Items.AddRange((ExternalRevitOperations ?? revitOperations).GetAllFiltersOf(ReferenceView).ToArray());
        }

        #endregion

        #region Events

        private void bBrowse_Click(object sender, EventArgs e)
        {
            using (var dialog = new OpenFileDialog { Title = VelvaTro.SelectRevitFile, Filter = VelvaTro.SelectRevitFileFilter })
            {
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    SelectExternalFile(dialog.FileName);
            }
        }

        private void bClearFile_Click(object sender, EventArgs e)
        {
            DeselectExternalFileEvent.Raise();
        }

        private void bImport_Click(object sender, EventArgs e)
        {
            ImportViewTemplateEvent.Raise();
        }

        private void bApply_Click(object sender, EventArgs e)
        {
            ApplyFiltersEvent.Raise();
        }

        private void bExit_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void TemplatesForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            // The external file stays open in Revit until the handler closes it.
            if (ExternalFileDocument != null)
                DeselectExternalFileEvent.Raise();
        }

        #endregion

        #region Handler callbacks

        public void SelectionConfirmed()
        {
            tbFilePath.Text = FilePath;
            bBrowse.Enabled = false;
            bClearFile.Enabled = true;
            FillReferenceTemplates();
        }

        public void SelectionFailed()
        {
            FilePath = null;
            tbFilePath.Text = string.Empty;
        }

        public void DeselectionConfirmed()
        {
            ExternalFileDocument = null;
            ExternalRevitOperations = null;
            // The form may be closed already (it closes the file when it closes).
            if (IsDisposed)
                return;
            SelectionFailed();
            bBrowse.Enabled = true;
            bClearFile.Enabled = false;
            FillReferenceTemplates();
        }

        /// <summary> The external file stays selected </summary>
        public void DeselectionFailed()
        {
        }

        public void ImportConfirmed(string viewTemplateName)
        {
            FillTargetTemplates();
            ShowReport(string.Format(VelvaTro.ViewTemplateImportSucceed, viewTemplateName));
        }

        public void ReplacedConfirmed(string viewTemplateName)
        {
            FillTargetTemplates();
            ShowReport(string.Format(VelvaTro.ViewTemplateReplaceSucceed, viewTemplateName));
        }

        /// <summary> One line per target view: its name, the filters newly applied and the filters processed </summary>
        public void ApplyConfirmed(List<string[]> result)
        {
            ShowReport(string.Join(Environment.NewLine, result.Select(r => string.Format(VelvaTro.ApplyFiltersReport, r[0], r[1], r[2]))));
        }

        private void ShowReport(string report)
        {
            using (var confirmationForm = new ConfirmationForm(report) { Icon = Icon, StartPosition = FormStartPosition.CenterParent })
                confirmationForm.ShowDialog(this);
        }

        #endregion

        private void setControlsTexes()
        {
            // Failures are swallowed, leaving the designer's default texts.
            try
            {
                Text = VelvaTro.PushButtonText;
                lExternalFile.Text = VelvaTro.ExternalFile;
                bBrowse.Text = VelvaTro.Browse;
                bClearFile.Text = VelvaTro.ClearFile;
                lReferenceViewTemplate.Text = VelvaTro.ReferenceViewTemplate;
                lFilters.Text = VelvaTro.FiltersOfTheSelectedViewTemplate;
                lTargetViewTemplates.Text = VelvaTro.TargetViewTemplates;
                bImport.Text = VelvaTro.ImportViewTemplate;
                bApply.Text = VelvaTro.ApplyFilters;
                bExit.Text = VelvaTro.Exit;
            }
            catch (Exception)
            {
            }
        }
    }
}
