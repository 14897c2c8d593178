/*
 * Shows a dialog with the current name in a read-only box and a box for the new name, then hands
 * the new name back to the owning form. Each edit of the new name re-checks it: the rename button
 * is enabled only for non-blank text free of the rejected characters, and otherwise a warning
 * tooltip appears. The constructor builds the designer layout, replaces the label and button texts
 * with VelvaTro values, and can add a red message row above the inputs.
 */
using System;
using System.Windows.Forms;
using ViewTemplate_Add_In.Resources;

namespace ViewTemplate_Add_In.Forms
{
    public partial class RenameForm : Form
    {
        /// <summary>
        /// Created only on the first invalid input and disposed together with the form.
        /// </summary>
        private ToolTip renameToolTip;

        /// <summary>
        /// Write-only. Callers set it to fill the read-only box before showing the dialog.
        /// </summary>
        public string CurrentName
        {
            set
            {
                tbCurrentName.Text = value;
            }
        }
               

        public RenameForm(string text = null)
        {
            InitializeComponent();

            setControlsTexes();

            Disposed += (s, e) =>
            {
                if (renameToolTip != null)
                {
                    renameToolTip.Dispose();
                }
            };

            // Moves every existing control down one row and puts a 100% row at index 0 for the red
            // message label. The minimum height grows by 19 so the fixed rows still fit.
            if (text != null)
            {
                MinimumSize = new System.Drawing.Size(MinimumSize.Width, MinimumSize.Height + 19);
                tlpBase.RowStyles.Insert(0, new RowStyle(SizeType.Percent, 100));
                tlpBase.RowCount++;
                foreach (Control control in tlpBase.Controls)
                {
                    tlpBase.SetRow(control, tlpBase.GetRow(control) + 1);
                }

                var label = new Label()
                {
                    Text = text,
                    AutoSize = true,
                    ForeColor = System.Drawing.Color.Red,
                    TextAlign = System.Drawing.ContentAlignment.MiddleCenter
                };
                tlpBase.Controls.Add(label, 0, 0);
                label.Anchor = AnchorStyles.None;
                label.Dock = DockStyle.Fill;
            }
        }

        /// <summary>
        /// Blank or whitespace-only text also counts as invalid, so clearing the box disables
        /// renaming and shows the warning.
        /// </summary>
        private void tbNewName_TextChanged(object sender, EventArgs e)
        {
            bool boxContainsNoSpecialCharacters = !string.IsNullOrWhiteSpace(tbNewName.Text)
                && !tbNewName.Text.Contains("\\")
                && !tbNewName.Text.Contains(":")
                && !tbNewName.Text.Contains("{")
                && !tbNewName.Text.Contains("}")
                && !tbNewName.Text.Contains("[")
                && !tbNewName.Text.Contains("]")
                && !tbNewName.Text.Contains("|")
                && !tbNewName.Text.Contains("<")
                && !tbNewName.Text.Contains(">")
                && !tbNewName.Text.Contains(";")
                && !tbNewName.Text.Contains("?")
                && !tbNewName.Text.Contains("`")
                && !tbNewName.Text.Contains("~");

            bRename.Enabled = boxContainsNoSpecialCharacters;

            if (!boxContainsNoSpecialCharacters)
            {
                if (renameToolTip == null)
                {
                    renameToolTip = new ToolTip
                    {
                        ToolTipTitle = VelvaTro.Caution,
                        ToolTipIcon = ToolTipIcon.Warning
                    };
                }
                renameToolTip.Show(VelvaTro.ToolTipRename, tbNewName);
            }
        }

        private void bCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Expects Owner to be a CommunicationForm and returns the result through its NewName
        /// property instead of a dialog result.
        /// </summary>
        private void bRename_Click(object sender, EventArgs e)
        {
            (Owner as CommunicationForm).NewName = string.IsNullOrWhiteSpace(tbNewName.Text) ? string.Empty : tbNewName.Text;

            Close();
        }

        /// <summary>
        /// If loading any text throws, the error is swallowed and the remaining controls keep their
        /// designer defaults.
        /// </summary>
        private void setControlsTexes()
        {
            try
            {
                Text = VelvaTro.Rename;
                lCurrentName.Text = VelvaTro.CurrentName;
                lNewName.Text = VelvaTro.NewName;
                bCancel.Text = VelvaTro.Cancel;
                bRename.Text = VelvaTro.Rename;
            }
            catch (Exception)
            { }
        }
    }
}
