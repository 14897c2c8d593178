/*
 * Shows a license dialog where the user either activates a single license with a serial number or
 * acquires a network license from a server address, using one shared text box for both. The
 * constructor loads the stored values and mode from the license manager, and each radio button's
 * CheckedChanged handler re-runs OnFormLayout to swap the button captions, label and text box
 * contents. Typed text is kept in a separate field per mode, so switching modes brings back what
 * was last entered for that mode. Activate closes with OK on success, or logs and shows an
 * SwpException and leaves the form open; Continue closes with Cancel.
 */
namespace FenroNor.Swp
{
    using System;
    using System.Windows.Forms;
    using System.Drawing;
    using FenroNor.PlantToolsCommon;
    using Strings = FenroNor.Swp.Resources;
    using log4net;

    /// <summary>
    /// Activation and Information form.
    /// In trial mode can be turned off, but when contains some information
    /// about license that needs to be displayed form should not be hidden/ignored.
    /// </summary>
    internal class ActivationForm : Form
    {
        #region Readonly & Static Fields

        private readonly LicenseManager m_licenseManager;

        /// <summary>
        /// Last serial number entered; OnTextBoxTextChanged updates it while single mode is
        /// checked, and OnFormLayout writes it back into the text box.
        /// </summary>
        private string m_serialNumber;
        /// <summary>
        /// Last server address entered, kept the same way as the serial number but for network
        /// mode.
        /// </summary>
        private string m_netServerAddress;

        private static readonly ILog log = LogManager.GetLogger(typeof(ActivationForm));

        #endregion
        #region Controls

        private System.ComponentModel.IContainer components = null;
        private Label m_runsLeftLbl;
        private TextBox m_userInputTextBox;
        private Label m_descriptionLbl;
        private Button m_activateBtn;
        private Button m_continueBtn;
        private DBufferedTableLayoutPanel m_tableLayoutPanel;
        private DBufferedPanel m_radioBtnsDBufferedPanel;
        private RadioButton m_networkLicenseRadioBtn;
        private RadioButton m_singleLicenseRadBtn;
        private TableLayoutPanel tableLayoutPanel1;

        #endregion
        #region Constructors & Destructors

        /// <summary>
        /// Default Constructor
        /// </summary>
        /// <param name="licMng"> Licence Manager. </param>
        internal ActivationForm(LicenseManager licMng)
        {
            m_licenseManager = licMng;
            // Controls must exist before SetFormLanguage, because it writes label and button texts
            // and calls OnFormLayout.
            InitializeComponent();
            SetFormLanguage();
            // Loaded after SetFormLanguage, so its OnFormLayout call ran while both fields were
            // still null.
            m_serialNumber = m_licenseManager.SingleLicenseSerialNumber;
            m_netServerAddress = m_licenseManager.NetworkLicenseServerAddress;
            // Setting Checked raises CheckedChanged, which calls OnFormLayout with whatever has
            // been loaded so far.
            m_networkLicenseRadioBtn.Checked = m_licenseManager.UseNetworkLicense;
            m_singleLicenseRadBtn.Checked = !m_licenseManager.UseNetworkLicense;

            // Applies the layout once more now that both stored values and the radio state are all
            // loaded.
            OnFormLayout();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing"> True if managed resources should be disposed. </param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion
        #region Methods

        /// <summary>
        /// Sets showed form strings.
        /// </summary>
        private void SetFormLanguage()
        {
            Text = m_licenseManager.ProductName + " " + Strings.Swp.Activation;
            if (m_licenseManager.IsTrialMode || m_licenseManager.IsTrialExpiredMode)
            {
                // Picks the label text by day count: 5 gives the formatted days-left text, 1 gives
                // the one-day text, and 0 or below gives the expired text.
                int days = m_licenseManager.TrialDaysLeft;
                m_runsLeftLbl.Text = days > 1 ? 
                    string.Format(Strings.Swp.TrialDaysLeft, days) : 
                    days == 1 ? Strings.Swp.TrialOneDayLeft : 
                    Strings.Swp.TrialPeriodExpired;
            }
            else
                m_runsLeftLbl.Visible = false;

            m_singleLicenseRadBtn.Text = Strings.Swp.SingleLicense;
            m_networkLicenseRadioBtn.Text = Strings.Swp.NetworkLicense;
            OnFormLayout();
        }

        /// <summary>
        /// Switch label and user input textbox between network and serial number.
        /// </summary>
        private void OnFormLayout()
        {
            // Each branch uses the shared text box for its own mode, so the text box shows only
            // the active mode's stored value.
            if (m_networkLicenseRadioBtn.Checked)
            {
                m_activateBtn.Text = Strings.Swp.AqcuireNwLicenseBtn;
                m_continueBtn.Text = Strings.Swp.ContinueBtn;
                m_descriptionLbl.Text = Strings.Swp.ServerAddress;
                // Assigning Text raises TextChanged, which stores this same value back into
                // m_netServerAddress, so the field is unchanged.
                m_userInputTextBox.Text = m_netServerAddress;
                m_userInputTextBox.Enabled = true;
            }
            else
            {
                m_activateBtn.Text = Strings.Swp.ActivateBtn;
                m_continueBtn.Text = Strings.Swp.ContinueBtn;
                m_descriptionLbl.Text = Strings.Swp.SerialNumberLbl;
                m_userInputTextBox.Text = m_serialNumber;
                m_userInputTextBox.Enabled = true;
            }

            // Continue visibility and the message are only changed in trial-expired mode;
            // otherwise they stay as they are.
            if (m_licenseManager.IsTrialExpiredMode)
            {
                if (m_licenseManager.HideContinueButtonOnTrialOver)
                    m_continueBtn.Visible = false;    
                else
                    m_continueBtn.Visible = true;
                
                if (m_licenseManager.HideTrialExpiredMessage)
                {
                    // Clears the expired text set in SetFormLanguage as well as hiding the label.
                    m_runsLeftLbl.Text = string.Empty;
                    m_runsLeftLbl.Visible = false;
                }
            }    
        }

        /// <summary>
        /// Continue button click.
        /// </summary>
        /// <param name="sender"> Object sender. </param>
        /// <param name="e"> Event args. </param>
        private void OnContinueBtn_Click(object sender, EventArgs e)
        {
            // Cancel tells the caller the product was not activated; Escape reaches this handler
            // as well, because this button is the form's CancelButton.
            DialogResult = DialogResult.Cancel;
            Close();
        }

        /// <summary>
        /// On activate button clicked.
        /// </summary>
        /// <param name="sender"> The sender. </param>
        /// <param name="e"> Event args. </param>
        private void OnActivateBtn_Click(object sender, EventArgs e)
        {
            try
            {
                // A wait cursor is shown during the license call and reset before any message box
                // so the box does not show it.
                Cursor.Current = Cursors.WaitCursor;
                if (m_networkLicenseRadioBtn.Checked)
                {
                    // Copies the text box again right before the call, so the address used is
                    // exactly what is shown.
                    m_netServerAddress = m_userInputTextBox.Text;
                    m_licenseManager.AcquireNetworkLicense(m_netServerAddress);
                    Cursor.Current = Cursors.Default;
                    UserMessage.ShowInfo(this, Strings.Swp.Activation, Strings.Swp.Msg_NwActivationOK);
                }
                else
                {
                    m_serialNumber = m_userInputTextBox.Text;
                    // Activate and AcquireNetworkLicense report failure by throwing; only
                    // SwpException is caught below.
                    m_licenseManager.Activate(m_serialNumber);
                    Cursor.Current = Cursors.Default;
                    UserMessage.ShowInfo(this, Strings.Swp.Activation, Strings.Swp.Msg_ActivationOK);
                }
                // Reached only if the call did not throw, so OK always means the activation or
                // acquisition succeeded.
                DialogResult = DialogResult.OK;
                Close();
            }
            catch (SwpException se)
            {
                // On failure the form stays open so the user can correct the input and try again.
                Cursor.Current = Cursors.Default;
                log.Error("[OnActivateBtn_Click] - exception", se);
                // Builds the error text from the exception through the helper, passing a newline
                // separator and a count of 3.
                string msg = ExceptionTraceHelper.GetExceptionMessages(se, "\n", 3);
                UserMessage.ShowError(this, Strings.Swp.Activation, msg);              
            }
        }

        /// <summary>
        /// On Single License selected update form.
        /// </summary>
        /// <param name="sender"> Object sender. </param>
        /// <param name="e"> Event args. </param>
        private void OnSingleLicenseRadBtn(object sender, EventArgs e)
        {
            OnFormLayout();
        }

        /// <summary>
        /// On Network License selected update form.
        /// </summary>
        /// <param name="sender"> Object sender. </param>
        /// <param name="e"> Event args. </param>
        private void OnNwLicensetRadBtnChecked(object sender, EventArgs e)
        {
            OnFormLayout();
        }

        /// <summary>
        /// On textbox text changed get network or single license text.
        /// </summary>
        /// <param name="sender"> Object sender. </param>
        /// <param name="e"> Event args. </param>
        private void OnTextBoxTextChanged(object sender, EventArgs e)
        {
            // Sends typed text to the field of the checked mode, which keeps the two stored values
            // apart when the user switches modes.
            if (m_networkLicenseRadioBtn.Checked)
                m_netServerAddress = m_userInputTextBox.Text;
            else
                m_serialNumber = m_userInputTextBox.Text;
        }

        /// <summary>
        /// Creates and lays out the form controls.
        /// </summary>
        private void InitializeComponent()
        {
            this.m_activateBtn = new Button();
            this.m_continueBtn = new Button();
            this.m_tableLayoutPanel = new DBufferedTableLayoutPanel();
            this.m_descriptionLbl = new Label();
            this.m_userInputTextBox = new TextBox();
            this.m_runsLeftLbl = new Label();
            this.m_radioBtnsDBufferedPanel = new DBufferedPanel();
            this.m_networkLicenseRadioBtn = new RadioButton();
            this.m_singleLicenseRadBtn = new RadioButton();
            this.tableLayoutPanel1 = new TableLayoutPanel();
            this.m_tableLayoutPanel.SuspendLayout();
            this.m_radioBtnsDBufferedPanel.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // m_activateBtn
            // 
            this.m_activateBtn.AutoSize = true;
            this.m_activateBtn.Location = new Point(13, 5);
            this.m_activateBtn.Margin = new Padding(5);
            this.m_activateBtn.Name = "m_activateBtn";
            this.m_activateBtn.Size = new Size(123, 23);
            this.m_activateBtn.TabIndex = 3;
            this.m_activateBtn.Text = "Activate";
            this.m_activateBtn.UseVisualStyleBackColor = true;
            this.m_activateBtn.Click += new EventHandler(this.OnActivateBtn_Click);
            // 
            // m_continueBtn
            // 
            this.m_continueBtn.AutoSize = true;
            this.m_continueBtn.DialogResult = DialogResult.Cancel;
            this.m_continueBtn.Location = new Point(146, 5);
            this.m_continueBtn.Margin = new Padding(5);
            this.m_continueBtn.Name = "m_continueBtn";
            this.m_continueBtn.Size = new Size(145, 23);
            this.m_continueBtn.TabIndex = 4;
            this.m_continueBtn.Text = "Continue without activation";
            this.m_continueBtn.UseVisualStyleBackColor = true;
            this.m_continueBtn.Click += new EventHandler(this.OnContinueBtn_Click);
            // 
            // m_tableLayoutPanel
            // 
            this.m_tableLayoutPanel.BackColor = Color.Transparent;
            this.m_tableLayoutPanel.ColumnCount = 2;
            this.m_tableLayoutPanel.ColumnStyles.Add(new ColumnStyle());
            this.m_tableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.m_tableLayoutPanel.Controls.Add(this.m_descriptionLbl, 0, 2);
            this.m_tableLayoutPanel.Controls.Add(this.m_userInputTextBox, 1, 2);
            this.m_tableLayoutPanel.Controls.Add(this.m_runsLeftLbl, 0, 0);
            this.m_tableLayoutPanel.Controls.Add(this.m_radioBtnsDBufferedPanel, 0, 1);
            this.m_tableLayoutPanel.Controls.Add(this.tableLayoutPanel1, 0, 3);
            this.m_tableLayoutPanel.Location = new Point(20, 10);
            this.m_tableLayoutPanel.Name = "m_tableLayoutPanel";
            this.m_tableLayoutPanel.RowCount = 4;
            this.m_tableLayoutPanel.RowStyles.Add(new RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.m_tableLayoutPanel.RowStyles.Add(new RowStyle());
            this.m_tableLayoutPanel.Size = new Size(305, 155);
            this.m_tableLayoutPanel.TabIndex = 5;
            // 
            // m_descriptionLbl
            // 
            this.m_descriptionLbl.AutoSize = true;
            this.m_descriptionLbl.BackColor = Color.Transparent;
            this.m_descriptionLbl.Dock = DockStyle.Fill;
            this.m_descriptionLbl.Location = new Point(3, 71);
            this.m_descriptionLbl.Margin = new Padding(3, 15, 3, 0);
            this.m_descriptionLbl.Name = "m_descriptionLbl";
            this.m_descriptionLbl.Size = new Size(73, 51);
            this.m_descriptionLbl.TabIndex = 2;
            this.m_descriptionLbl.Text = "Serial Number";
            // 
            // m_userInputTextBox
            // 
            this.m_userInputTextBox.Dock = DockStyle.Fill;
            this.m_userInputTextBox.Location = new Point(82, 71);
            this.m_userInputTextBox.Margin = new Padding(3, 15, 3, 3);
            this.m_userInputTextBox.Name = "m_userInputTextBox";
            this.m_userInputTextBox.Size = new Size(220, 20);
            this.m_userInputTextBox.TabIndex = 1;
            this.m_userInputTextBox.TextChanged += new EventHandler(this.OnTextBoxTextChanged);
            // 
            // m_runsLeftLbl
            // 
            this.m_runsLeftLbl.AutoSize = true;
            this.m_runsLeftLbl.BackColor = Color.Transparent;
            this.m_tableLayoutPanel.SetColumnSpan(this.m_runsLeftLbl, 2);
            this.m_runsLeftLbl.Dock = DockStyle.Fill;
            this.m_runsLeftLbl.Font = new Font("Microsoft Sans Serif", 9.25F, FontStyle.Bold, GraphicsUnit.Point, 0);
            this.m_runsLeftLbl.Location = new Point(3, 0);
            this.m_runsLeftLbl.Name = "m_runsLeftLbl";
            this.m_runsLeftLbl.Size = new Size(299, 16);
            this.m_runsLeftLbl.TabIndex = 0;
            this.m_runsLeftLbl.Text = "10 days left in trial period!";
            // 
            // m_radioBtnsDBufferedPanel
            // 
            this.m_radioBtnsDBufferedPanel.AutoSize = true;
            this.m_tableLayoutPanel.SetColumnSpan(this.m_radioBtnsDBufferedPanel, 2);
            this.m_radioBtnsDBufferedPanel.Controls.Add(this.m_networkLicenseRadioBtn);
            this.m_radioBtnsDBufferedPanel.Controls.Add(this.m_singleLicenseRadBtn);
            this.m_radioBtnsDBufferedPanel.Dock = DockStyle.Fill;
            this.m_radioBtnsDBufferedPanel.Location = new Point(3, 19);
            this.m_radioBtnsDBufferedPanel.Name = "m_radioBtnsDBufferedPanel";
            this.m_radioBtnsDBufferedPanel.Size = new Size(299, 34);
            this.m_radioBtnsDBufferedPanel.TabIndex = 3;
            // 
            // m_networkLicenseRadioBtn
            // 
            this.m_networkLicenseRadioBtn.AutoSize = true;
            this.m_networkLicenseRadioBtn.Location = new Point(157, 14);
            this.m_networkLicenseRadioBtn.Name = "m_nwLicenseRadioBtn";
            this.m_networkLicenseRadioBtn.Size = new Size(105, 17);
            this.m_networkLicenseRadioBtn.TabIndex = 1;
            this.m_networkLicenseRadioBtn.TabStop = true;
            this.m_networkLicenseRadioBtn.Text = "Network License";
            this.m_networkLicenseRadioBtn.UseVisualStyleBackColor = true;
            this.m_networkLicenseRadioBtn.CheckedChanged += new EventHandler(this.OnNwLicensetRadBtnChecked);
            // 
            // m_singleLicenseRadBtn
            // 
            this.m_singleLicenseRadBtn.AutoSize = true;
            this.m_singleLicenseRadBtn.Location = new Point(14, 14);
            this.m_singleLicenseRadBtn.Name = "m_singleLicenseRadBtn";
            this.m_singleLicenseRadBtn.Size = new Size(90, 17);
            this.m_singleLicenseRadBtn.TabIndex = 0;
            this.m_singleLicenseRadBtn.TabStop = true;
            this.m_singleLicenseRadBtn.Text = "Single license";
            this.m_singleLicenseRadBtn.UseVisualStyleBackColor = true;
            this.m_singleLicenseRadBtn.CheckedChanged += new EventHandler(this.OnSingleLicenseRadBtn);
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.AutoSize = true;
            this.tableLayoutPanel1.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel1.ColumnCount = 4;
            this.m_tableLayoutPanel.SetColumnSpan(this.tableLayoutPanel1, 2);
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50F));
            this.tableLayoutPanel1.Controls.Add(this.m_activateBtn, 1, 0);
            this.tableLayoutPanel1.Controls.Add(this.m_continueBtn, 2, 0);
            this.tableLayoutPanel1.Dock = DockStyle.Fill;
            this.tableLayoutPanel1.Location = new Point(0, 122);
            this.tableLayoutPanel1.Margin = new Padding(0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 1;
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel1.Size = new Size(305, 33);
            this.tableLayoutPanel1.TabIndex = 4;
            // 
            // ActivationForm
            // 
            this.AcceptButton = this.m_activateBtn;
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.m_continueBtn;
            this.ClientSize = new Size(337, 177);
            this.Controls.Add(this.m_tableLayoutPanel);
            this.DoubleBuffered = true;
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ActivationForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Activation";
            this.m_tableLayoutPanel.ResumeLayout(false);
            this.m_tableLayoutPanel.PerformLayout();
            this.m_radioBtnsDBufferedPanel.ResumeLayout(false);
            this.m_radioBtnsDBufferedPanel.PerformLayout();
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion
    }
}
