/*
 * Presents a choice dialog for an element that clashes with an existing one, letting the user
 * replace it, import it under a new name, import it with an automatic rename, or cancel. The
 * constructor stores the element and picks view-template or filter wording from its type. Each
 * button records its choice in Action, which starts as None, and most of them close the form. The
 * rename paths instead hide the form and gate on NewName, which callers read after the dialog
 * ends.
 */
using Autodesk.Revit.DB;
using System;
using System.Windows.Forms;
using View = Autodesk.Revit.DB.View;

namespace ViewTemplate_Add_In.Forms
{
    public partial class CommunicationForm : Form
    {
        private string newName;
        private Element element;
        private DialogResultAction dialogResultAction;
        
        /// <summary>
        /// Write-only: sets the label text shown above the buttons.
        /// </summary>
        public string ComminucationText
        {
            set { this.lText.Text = value; }
        }

        public string NewName
        {
            get { return this.newName; }
            set { this.newName = value; }
        }

        /// <summary>
        /// Only this class can change the choice; callers read it after the form hides or closes.
        /// </summary>
        public DialogResultAction Action
        {
            get
            {
                return dialogResultAction;
            }

            private set
            {
                this.dialogResultAction = value;
            }
        }

        public CommunicationForm(Element element)
        {
            this.Action = DialogResultAction.None;

            this.element = element;
            InitializeComponent();
            setControlsTexes();
        }

        /// <summary>
        /// Zeigt dass Umbenennformular mit bisheriger Name und beim Stattfinden des Umbenennen, das Fenster schließt sich, mit der Action Rename (ImportAndRename)
        /// Ansonsten stoppt es.
        /// </summary>
        public void ShowTheRenameForm()
        {

            // Throws when no element was given, since the rename dialog needs the element's
            // current name.
            if (element != null)
            {
                // Snapshot of NewName before the dialog opens, so an unchanged name counts as no
                // rename.
                var previousName = NewName;

                var renameForm = new RenameForm(Resources.VelvaTro.NameMustBeUnique);
                renameForm.Icon = this.Icon;
                renameForm.StartPosition = this.StartPosition;
                renameForm.CurrentName = element.Name;

                renameForm.ShowDialog(this);

                // Repeats until NewName is non-empty and differs from the snapshot; answering No
                // to the cancel prompt reopens the rename dialog, while Yes sets Cancel and hides
                // the form.
                while (string.IsNullOrEmpty(NewName) || NewName.Equals(previousName))
                {

                    if (MessageBox.Show(Resources.VelvaTro.CancelImportFilter, Resources.VelvaTro.Caution, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) == DialogResult.No)
                    {
                        renameForm.ShowDialog(this);
                        continue;
                    }

                    this.Action = DialogResultAction.Cancel;
                    this.Hide();
                    return;
                }

                this.Action = DialogResultAction.ImportAndRename;
                this.Hide();

            }
            else
            {
                throw new Exception(Resources.VelvaTro.ErrorCommunicationFormElementIsNull);
            }
            }

        #region Events

        private void bReplace_Click(object sender, EventArgs e)
        {
            this.Action = DialogResultAction.Replace;
            this.Close();
        }
        private void bAddRename_Click(object sender, EventArgs e)
        {
            // Cleared first so that an empty value after the dialog means no name was given.
            this.NewName = String.Empty;

            var renameForm = new RenameForm(null);
            renameForm.Icon = this.Icon;
            renameForm.StartPosition = this.StartPosition;
            renameForm.CurrentName = element.Name;

            this.Hide();
            renameForm.ShowDialog(this);

            // With no name, the form is shown again and Action keeps its earlier value; otherwise
            // the form stays hidden with ImportAndRename set.
            if (string.IsNullOrEmpty(NewName))
            {
                this.Show();
                return;
            }
            this.Action = DialogResultAction.ImportAndRename;
        }

        private void bAddAutoRename_Click(object sender, EventArgs e)
        {
            this.Action = DialogResultAction.ImportAndAutoRename;
            this.Close();
        }

        private void bCancel_Click(object sender, EventArgs e)
        {
            this.Action = DialogResultAction.Cancel;
            this.Close();
        }

        #endregion

        private void setControlsTexes()
        {
            // Any failure while reading resources is swallowed, leaving the designer's default
            // texts.
            try
            {
                this.Text = Resources.VelvaTro.Caution;

                // View elements get view-template wording, and every other element gets filter
                // wording.
                if (element is View)
                {
                    this.bReplace.Text = Resources.VelvaTro.ViewTemplateReplace;
                    this.bAddRename.Text = Resources.VelvaTro.ViewTemplateImportWithNewName;
                    this.bAddAutoRename.Text = Resources.VelvaTro.ViewTemplateImportWithAutomaticRename;
                }
                else
                {
                    this.bReplace.Text = Resources.VelvaTro.FilterReplace;
                    this.bAddRename.Text = Resources.VelvaTro.FilterImportWithNewName;
                    this.bAddAutoRename.Text = Resources.VelvaTro.FilterImportWithAutomaticRename;
                }

                this.bCancel.Text = Resources.VelvaTro.Cancel;
            }
            catch (Exception)
            {
            }
        }
    }
}
