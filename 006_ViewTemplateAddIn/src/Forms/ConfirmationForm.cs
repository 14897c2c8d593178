/*
 * Shows a read-only, scrollable text report in a dialog that its OK button closes; the report can
 * be given at construction or replaced later through Report.
 */
using System;
using System.Windows.Forms;

namespace ViewTemplate_Add_In.Forms
{
    public partial class ConfirmationForm : Form
    {
        public ConfirmationForm(string report)
        {
            InitializeComponent();
            setControlsTexes();

            this.tbInfo.Text = report;
            // Puts the caret after the last character with an empty selection.
            this.tbInfo.SelectionStart = tbInfo.Text.Length;
            this.tbInfo.SelectionLength = 0;
        }
        public string Report { set => this.tbInfo.Text = value; }

        private void bClose_Click(object sender, EventArgs e)
        {
            Close();
        }

        #region  SetControlsTexes

        /// <summary>
        /// Errors from resource lookup are ignored, which keeps the designer texts.
        /// </summary>
        private void setControlsTexes()
        {
            try
            {
                this.Text = Resources.VelvaTro.Report;
                this.bClose.Text = Resources.VelvaTro.OK;
            }
            catch (Exception)
            {
            }
        }

        #endregion
    }
}
