/*
 * Dialog that returns a borrowed license through a LicenseManager to a license server address the
 * user can edit. The constructor prefills the address from the manager. The return button rejects
 * an empty address, calls the manager, and judges success by whether the manager still reports a
 * borrowed license. Success closes with DialogResult.OK and cancel closes with
 * DialogResult.Cancel. Any failure keeps the dialog open, so the user can correct the address and
 * retry.
 */
using System;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon;
using log4net;

namespace FenroNor.Swp
{
    public class ReturnBorrowedLicenseForm : Form
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(ReturnBorrowedLicenseForm));
        private readonly LicenseManager _licenseManager;
        private System.ComponentModel.IContainer components = null;
        private TableLayoutPanel tableLayoutPanel1;
        private Label _serverNameLbl;
        private TextBox _serverNameTextBox;
        private TableLayoutPanel tableLayoutPanel2;
        private Button _cancelBtn;
        private Button _returnBorrowedLicenseBtn;

        /// <summary>
        /// The manager is stored after the controls exist and is dereferenced at once, so the
        /// caller must pass a non-null manager.
        /// </summary>
        public ReturnBorrowedLicenseForm(LicenseManager licMng)
        {
            InitializeComponent();
            LocalizeUi();
            _licenseManager = licMng;
            _serverNameTextBox.Text = _licenseManager.NetworkLicenseServerAddress;
        }

        private void LocalizeUi()
        {
            Text = Resources.Swp.ReturnBorrowLicenseForm_Title;
            _serverNameLbl.Text = Resources.Swp.ReturnBorrowLicenseForm_LicenseServerName;
            _returnBorrowedLicenseBtn.Text = Resources.Swp.ReturnBorrowLicenseForm_ReturnLicenseBtn;
            _cancelBtn.Text = PlantToolsCommon.Resources.PlantToolsCommon.Cancel;
        }

        private void OnReturnBorrowedLicenseBtn_Click( object sender, EventArgs e )
        {
            // Only null or empty text is rejected here; an address of whitespace is passed on to
            // the manager.
            if (string.IsNullOrEmpty(_serverNameTextBox.Text))
            {
                UserMessage.ShowError(this, PlantToolsCommon.Resources.PlantToolsCommon.ReturnBorrowedLicense, Resources.Swp.Msg_EmptyLicenseServerAddress);
                return;
            }

            try
            {
                Cursor.Current = Cursors.WaitCursor;
                _licenseManager.ReturnBorrowedLicense(_serverNameTextBox.Text);
                // Success is read back from the manager rather than taken from the call: returning
                // without an exception is not enough if the license is still borrowed.
                if (!_licenseManager.IsUsingBorrowedLicense)
                {
                    UserMessage.ShowInfo(this, PlantToolsCommon.Resources.PlantToolsCommon.ReturnBorrowedLicense, Resources.Swp.Msg_ReturnBorrowedLicenseSuccedded);
                    DialogResult = DialogResult.OK;
                    Close();
                }
                else
                {
                    UserMessage.ShowError(this, PlantToolsCommon.Resources.PlantToolsCommon.ReturnBorrowedLicense, Resources.Swp.Msg_FailedToReturnBorrowedLicense);
                }
            }
            catch (Exception ex)
            {
                // The cursor is reset before the message box appears. The full exception is
                // logged, and the user sees the text ExceptionTraceHelper builds from it with
                // newline separators.
                Cursor.Current = Cursors.Default;
                Log.Error(@"[OnReturnBorrowedLicenseBtn_Click] - exception", ex);
                string message = ExceptionTraceHelper.GetExceptionMessages(ex, "\n", 3);
                UserMessage.ShowError(this, PlantToolsCommon.Resources.PlantToolsCommon.ReturnBorrowedLicense, message);
            }
        }

        /// <summary>
        /// Closes without contacting the server and reports Cancel to the caller.
        /// </summary>
        private void OnCancelBtn_Click( object sender, EventArgs e )
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        /// <summary>
        /// Disposes the component container if one was created, then the base form and its
        /// controls.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region COMPONENT DESIGNER GENERATED CODE

        private void InitializeComponent()
        {
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.tableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
            this._cancelBtn = new System.Windows.Forms.Button();
            this._returnBorrowedLicenseBtn = new System.Windows.Forms.Button();
            this._serverNameTextBox = new System.Windows.Forms.TextBox();
            this._serverNameLbl = new System.Windows.Forms.Label();
            this.tableLayoutPanel1.SuspendLayout();
            this.tableLayoutPanel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.Controls.Add(this.tableLayoutPanel2, 0, 4);
            this.tableLayoutPanel1.Controls.Add(this._serverNameTextBox, 0, 2);
            this.tableLayoutPanel1.Controls.Add(this._serverNameLbl, 0, 1);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.Padding = new System.Windows.Forms.Padding(15);
            this.tableLayoutPanel1.RowCount = 5;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.Size = new System.Drawing.Size(372, 157);
            this.tableLayoutPanel1.TabIndex = 0;
            // 
            // tableLayoutPanel2
            // 
            this.tableLayoutPanel2.ColumnCount = 5;
            this.tableLayoutPanel1.SetColumnSpan(this.tableLayoutPanel2, 2);
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel2.Controls.Add(this._cancelBtn, 3, 0);
            this.tableLayoutPanel2.Controls.Add(this._returnBorrowedLicenseBtn, 1, 0);
            this.tableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel2.Location = new System.Drawing.Point(15, 111);
            this.tableLayoutPanel2.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanel2.Name = "tableLayoutPanel2";
            this.tableLayoutPanel2.RowCount = 1;
            this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel2.Size = new System.Drawing.Size(342, 31);
            this.tableLayoutPanel2.TabIndex = 0;
            // 
            // _cancelBtn
            // 
            this._cancelBtn.Location = new System.Drawing.Point(184, 3);
            this._cancelBtn.Name = "_cancelBtn";
            this._cancelBtn.Size = new System.Drawing.Size(136, 23);
            this._cancelBtn.TabIndex = 2;
            this._cancelBtn.Text = "Cancel";
            this._cancelBtn.UseVisualStyleBackColor = true;
            this._cancelBtn.Click += new System.EventHandler(this.OnCancelBtn_Click);
            // 
            // _returnBorrowedLicenseBtn
            // 
            this._returnBorrowedLicenseBtn.Location = new System.Drawing.Point(22, 3);
            this._returnBorrowedLicenseBtn.Name = "_returnBorrowedLicenseBtn";
            this._returnBorrowedLicenseBtn.Size = new System.Drawing.Size(136, 23);
            this._returnBorrowedLicenseBtn.TabIndex = 1;
            this._returnBorrowedLicenseBtn.Text = "Return borrowed license";
            this._returnBorrowedLicenseBtn.UseVisualStyleBackColor = true;
            this._returnBorrowedLicenseBtn.Click += new System.EventHandler(this.OnReturnBorrowedLicenseBtn_Click);
            // 
            // _serverNameTextBox
            // 
            this.tableLayoutPanel1.SetColumnSpan(this._serverNameTextBox, 2);
            this._serverNameTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._serverNameTextBox.Location = new System.Drawing.Point(18, 44);
            this._serverNameTextBox.Name = "_serverNameTextBox";
            this._serverNameTextBox.Size = new System.Drawing.Size(336, 20);
            this._serverNameTextBox.TabIndex = 2;
            // 
            // _serverNameLbl
            // 
            this._serverNameLbl.AutoSize = true;
            this.tableLayoutPanel1.SetColumnSpan(this._serverNameLbl, 2);
            this._serverNameLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this._serverNameLbl.Location = new System.Drawing.Point(18, 25);
            this._serverNameLbl.Margin = new System.Windows.Forms.Padding(3, 0, 3, 3);
            this._serverNameLbl.Name = "_serverNameLbl";
            this._serverNameLbl.Size = new System.Drawing.Size(336, 13);
            this._serverNameLbl.TabIndex = 1;
            this._serverNameLbl.Text = "License server name:";
            // 
            // ReturnBorrowedLicenseForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(372, 157);
            this.Controls.Add(this.tableLayoutPanel1);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ReturnBorrowedLicenseForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Return borrowed license";
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.tableLayoutPanel2.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
