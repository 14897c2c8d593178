/*
 * Shows the licensing state of the product held by a LicenseManager and lets the user activate,
 * import, export, borrow, return or update its license. The constructor builds the controls and
 * applies localized texts. It then sets the button states and fills the info labels, and every
 * action handler ends by repeating those two refreshes, because an action can change both what is
 * allowed and what is shown. A null manager is tolerated: the refreshes disable five buttons and
 * keep the placeholder label texts, and each handler except close returns at once. Failures are
 * reported in a message box parented to the form's Owner.
 */
using System;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon;
using log4net;
using FenroNor.PlantToolsCommon.Resources;

namespace FenroNor.Swp
{
    public class LicensingForm : Form
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(LicensingForm));
        /// <summary>
        /// Source of all license state and actions; it may be null, which every refresh method and
        /// action handler checks before use.
        /// </summary>
        private readonly LicenseManager _licenseManager;
        private System.ComponentModel.IContainer components = null;
        private TableLayoutPanel tableLayoutPanel1;
        private Button _activateBtn;
        private Button _importLicenseBtn;
        private Button _exportLicenseBtn;
        private Button _borrowLicenseBtn;
        private Button _returnBorrowedLicenseBtn;
        private Button _licenseUpdateBtn;
        private TableLayoutPanel m_tableLayoutPanel;
        private Label _supportedVersionsLbl;
        private Label _rentalPeriodLbl;
        private Label _productNameLbl;
        private Label _expirationDateLbl;
        private PictureBox _logoPicBox;
        private TextBox _serialNumberLbl;
        private Label _borrowedPeriodLbl;

        /// <summary>
        /// The order matters: InitializeComponent creates the controls that LocalizeUi and the two
        /// refresh methods write to.
        /// </summary>
        public LicensingForm(LicenseManager licMng)
        {
            _licenseManager = licMng;
            InitializeComponent();
            LocalizeUi();
            UpdateButtonsState();
            UpdateLicenseInfo();
        }

        /// <summary>
        /// Replaces the placeholder texts of the caption and the six buttons with localized
        /// resource strings.
        /// </summary>
        private void LocalizeUi()
        {
            Text = PlantToolsCommon.Resources.PlantToolsCommon.Licensing;
            _activateBtn.Text = PlantToolsCommon.Resources.PlantToolsCommon.ActivateMenuText;
            _importLicenseBtn.Text = PlantToolsCommon.Resources.PlantToolsCommon.ImportLicenseMenuText;
            _exportLicenseBtn.Text = PlantToolsCommon.Resources.PlantToolsCommon.ExportLicenseMenuText;
            _borrowLicenseBtn.Text = PlantToolsCommon.Resources.PlantToolsCommon.BorrowLicenseMenuText;
            _returnBorrowedLicenseBtn.Text = PlantToolsCommon.Resources.PlantToolsCommon.ReturnBorrowedLicenseMenuText;
            _licenseUpdateBtn.Text = PlantToolsCommon.Resources.PlantToolsCommon.UpdateLicenseMenuText;
        }

        /// <summary>
        /// Copies the manager's Is...Allowed flags into each button's Enabled state, so the user
        /// can only start the actions the manager permits at this moment.
        /// </summary>
        private void UpdateButtonsState()
        {
            if (_licenseManager == null)
            {
                _activateBtn.Enabled = false;
                _importLicenseBtn.Enabled = false;
                _exportLicenseBtn.Enabled = false;
                _borrowLicenseBtn.Enabled = false;
                _returnBorrowedLicenseBtn.Enabled = false;
            }
            else
            {
                _activateBtn.Enabled = _licenseManager.IsActivationAllowed;
                _importLicenseBtn.Enabled = _licenseManager.IsImportAllowed;
                _exportLicenseBtn.Enabled = _licenseManager.IsExportAllowed;
                _borrowLicenseBtn.Enabled = _licenseManager.IsBorrowLicenseAllowed;
                _returnBorrowedLicenseBtn.Enabled = _licenseManager.IsReturnBorrowLicenseAllowed;
            }
        }

        /// <summary>
        /// Every optional field follows one pattern: a null or empty string from the manager hides
        /// its label, and any other string becomes the label text. The logo and the AutoSize
        /// setting come before the null check, so they apply even when there is no manager.
        /// </summary>
        private void UpdateLicenseInfo()
        {
            _logoPicBox.Image = PlantToolsCommon.Resources.PlantToolsCommon.RaldeRio_Logo;
            _serialNumberLbl.AutoSize = true;

            if (_licenseManager == null)
            {
                return;
            }

            // Name and version are joined with two spaces, so a name "Tool" and a version "2.1"
            // give "Tool  2.1".
            _productNameLbl.Text = _licenseManager.ProductName + @"  " + _licenseManager.ProductVersion;
            var licInfo = _licenseManager.LicenseInfo;
            if (!string.IsNullOrEmpty(licInfo))
            {
                _serialNumberLbl.Text = licInfo;
                _serialNumberLbl.Visible = true;
            }
            else
            {
                _serialNumberLbl.Visible = false;
            }
            var expDate = _licenseManager.ExpirationDateInfo;
            if (!string.IsNullOrEmpty(expDate))
            {
                _expirationDateLbl.Text = expDate;
                _expirationDateLbl.Visible = true;
            }
            else
            {
                _expirationDateLbl.Visible = false;
            }
            var rentPeriod = _licenseManager.RentalPeriod;
            if (!string.IsNullOrEmpty(rentPeriod))
            {
                _rentalPeriodLbl.Text = rentPeriod;
                _rentalPeriodLbl.Visible = true;
            }
            else
            {
                _rentalPeriodLbl.Visible = false;
            }
            var borrPeriod = _licenseManager.BorrowPeriod;
            if (!string.IsNullOrEmpty(borrPeriod))
            {
                _borrowedPeriodLbl.Text = borrPeriod;
                _borrowedPeriodLbl.Visible = true;
            }
            else
            {
                _borrowedPeriodLbl.Visible = false;
            }
            var suppVersInfo = _licenseManager.SupportedVersionsInfo;
            if (!string.IsNullOrEmpty(suppVersInfo))
            {
                _supportedVersionsLbl.Text = suppVersInfo;
                _supportedVersionsLbl.Visible = true;
            }
            else
            {
                _supportedVersionsLbl.Visible = false;
            }
        }

        private void On_activateBtn_Click( object sender, EventArgs e )
        {
            if (_licenseManager == null)
            {
                return;
            }

            try
            {
                // The flag is checked again at click time; if activation is no longer allowed, the
                // call is skipped silently and only the refresh below runs.
                if (_licenseManager.IsActivationAllowed)
                {
                    _licenseManager.Activate();
                }
            }
            catch (Exception ex)
            {
                UserMessage.ShowError(Owner, _licenseManager.ProductName, ex.Message, ex);
            }

            // Runs whether the call succeeded, threw or was skipped, so the form always shows the
            // manager's current state.
            UpdateButtonsState();
            UpdateLicenseInfo();
        }

        private void On_importLicenseBtn_Click( object sender, EventArgs e )
        {
            if (_licenseManager == null)
            {
                return;
            }

            // Cancelling the file dialog skips the import, but control still falls through to the
            // refresh below.
            var openFileDlg = new OpenFileDialog { Filter = LicenseManager.FileDialogLicenseFilter };
            if (openFileDlg.ShowDialog() == DialogResult.OK)
            {
                try
                {
                    // The finally block restores the default cursor whether the import succeeds or
                    // throws.
                    Cursor.Current = Cursors.WaitCursor;
                    _licenseManager.ImportLicense(openFileDlg.FileName);
                }
                catch (Exception ex)
                {
                    // Import and export failures are also logged; the other handlers only show the
                    // message.
                    Log.Error(@"[On_importLicenseBtn_Click] - exception caught", ex);
                    UserMessage.ShowError(Owner, _licenseManager.ProductName, ex.Message, ex);
                }
                finally
                {
                    Cursor.Current = Cursors.Default;
                }
            }

            UpdateButtonsState();
            UpdateLicenseInfo();
        }

        private void On_exportLicenseBtn_Click( object sender, EventArgs e )
        {
            if (_licenseManager == null)
            {
                return;
            }

            var saveFileDlg = new SaveFileDialog { Filter = LicenseManager.FileDialogLicenseFilter };
            if (saveFileDlg.ShowDialog() == DialogResult.OK)
            {
                try
                {
                    _licenseManager.ExportLicense(saveFileDlg.FileName);
                }
                catch (Exception ex)
                {
                    Log.Error(@"[On_exportLicenseBtn_Click] - exception caught", ex);
                    UserMessage.ShowError(Owner, _licenseManager.ProductName, ex.Message, ex);
                }
            }

            UpdateButtonsState();
            UpdateLicenseInfo();
        }

        private void On_borrowLicenseBtn_Click( object sender, EventArgs e )
        {
            if (_licenseManager == null)
            {
                return;
            }

            try
            {
                if (_licenseManager.IsBorrowLicenseAllowed)
                {
                    _licenseManager.BorrowLicense();
                }
            }
            catch (Exception ex)
            {
                UserMessage.ShowError(Owner, _licenseManager.ProductName, ex.Message, ex);
            }

            UpdateButtonsState();
            UpdateLicenseInfo();
        }

        private void On_returnBorrowedLicenseBtn_Click( object sender, EventArgs e )
        {
            if (_licenseManager == null)
            {
                return;
            }

            try
            {
                if (_licenseManager.IsReturnBorrowLicenseAllowed)
                {
                    _licenseManager.ReturnBorrowedLicense();
                }
            }
            catch (Exception ex)
            {
                UserMessage.ShowError(Owner, _licenseManager.ProductName, ex.Message, ex);
            }

            UpdateButtonsState();
            UpdateLicenseInfo();
        }

        private void On_closeBtn_Click( object sender, EventArgs e )
        {
            Close();
        }

        private void On_licenseUpdateBtn_Click( object sender, EventArgs e )
        {
            if (_licenseManager == null)
            {
                return;
            }

            try
            {
                // The success message appears only when UpdateLicense returns without throwing; an
                // exception skips it and shows the error instead.
                _licenseManager.UpdateLicense();
                UserMessage.ShowInfo(Owner, _licenseManager.ProductName, FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_LicenseUpdateSuccedded);
            }
            catch (Exception ex)
            {
                UserMessage.ShowError(Owner, _licenseManager.ProductName, ex.Message, ex);
            }
            UpdateButtonsState();
            UpdateLicenseInfo();
        }

        /// <summary>
        /// Resizes the read-only multiline box to fit its text, and UpdateLicenseInfo triggers it
        /// by setting Text. The line count is the index of the line that holds the last character,
        /// plus one. Delta is the height the box spends outside its client area. Example: 2 lines,
        /// font height 13, Height 14 and client height 14 give 13*2+3+0 = 29 pixels.
        /// </summary>
        private void On_serialNumberLbl_TextChanged( object sender, EventArgs e )
        {
            int lineCount = _serialNumberLbl.GetLineFromCharIndex(_serialNumberLbl.TextLength) + 1;
            int boxHeight = _serialNumberLbl.Height;
            int boxClientHeight = _serialNumberLbl.ClientSize.Height;
            int delta = boxHeight - boxClientHeight;
            _serialNumberLbl.Height = _serialNumberLbl.Font.Height * lineCount + 3 + delta;
        }

        /// <summary>
        /// Disposes the component container if one was created, then lets the base form dispose its
        /// child controls.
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

        /// <summary>
        /// Builds an outer three-column table with 10-pixel side gutters. The white info panel
        /// spans row 0, and the action buttons fill rows 2 to 7 of the middle column. Inside the
        /// info panel, the logo, product name, serial box and the expiration, rental, borrowed and
        /// supported-version labels sit in the middle column in that row order.
        /// </summary>
        private void InitializeComponent()
        {
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.m_tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this._supportedVersionsLbl = new System.Windows.Forms.Label();
            this._rentalPeriodLbl = new System.Windows.Forms.Label();
            this._productNameLbl = new System.Windows.Forms.Label();
            this._expirationDateLbl = new System.Windows.Forms.Label();
            this._logoPicBox = new System.Windows.Forms.PictureBox();
            this._serialNumberLbl = new System.Windows.Forms.TextBox();
            this._borrowedPeriodLbl = new System.Windows.Forms.Label();
            this._licenseUpdateBtn = new System.Windows.Forms.Button();
            this._activateBtn = new System.Windows.Forms.Button();
            this._importLicenseBtn = new System.Windows.Forms.Button();
            this._exportLicenseBtn = new System.Windows.Forms.Button();
            this._borrowLicenseBtn = new System.Windows.Forms.Button();
            this._returnBorrowedLicenseBtn = new System.Windows.Forms.Button();
            this.tableLayoutPanel1.SuspendLayout();
            this.m_tableLayoutPanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this._logoPicBox)).BeginInit();
            this.SuspendLayout();
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.AutoSize = true;
            this.tableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel1.ColumnCount = 3;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 10F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 10F));
            this.tableLayoutPanel1.Controls.Add(this.m_tableLayoutPanel, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this._licenseUpdateBtn, 1, 7);
            this.tableLayoutPanel1.Controls.Add(this._activateBtn, 1, 2);
            this.tableLayoutPanel1.Controls.Add(this._importLicenseBtn, 1, 3);
            this.tableLayoutPanel1.Controls.Add(this._exportLicenseBtn, 1, 4);
            this.tableLayoutPanel1.Controls.Add(this._borrowLicenseBtn, 1, 5);
            this.tableLayoutPanel1.Controls.Add(this._returnBorrowedLicenseBtn, 1, 6);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 10;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(320, 411);
            this.tableLayoutPanel1.TabIndex = 0;
            // 
            // m_tableLayoutPanel
            // 
            this.m_tableLayoutPanel.AutoSize = true;
            this.m_tableLayoutPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.m_tableLayoutPanel.BackColor = System.Drawing.Color.White;
            this.m_tableLayoutPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.m_tableLayoutPanel.ColumnCount = 3;
            this.tableLayoutPanel1.SetColumnSpan(this.m_tableLayoutPanel, 3);
            this.m_tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 10F));
            this.m_tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.m_tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 10F));
            this.m_tableLayoutPanel.Controls.Add(this._supportedVersionsLbl, 1, 10);
            this.m_tableLayoutPanel.Controls.Add(this._rentalPeriodLbl, 1, 8);
            this.m_tableLayoutPanel.Controls.Add(this._productNameLbl, 1, 3);
            this.m_tableLayoutPanel.Controls.Add(this._expirationDateLbl, 1, 7);
            this.m_tableLayoutPanel.Controls.Add(this._logoPicBox, 1, 1);
            this.m_tableLayoutPanel.Controls.Add(this._serialNumberLbl, 1, 6);
            this.m_tableLayoutPanel.Controls.Add(this._borrowedPeriodLbl, 1, 9);
            this.m_tableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_tableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.m_tableLayoutPanel.Margin = new System.Windows.Forms.Padding(0);
            this.m_tableLayoutPanel.Name = "m_tableLayoutPanel";
            this.m_tableLayoutPanel.RowCount = 12;
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.m_tableLayoutPanel.Size = new System.Drawing.Size(320, 213);
            this.m_tableLayoutPanel.TabIndex = 7;
            // 
            // _supportedVersionsLbl
            // 
            this._supportedVersionsLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this._supportedVersionsLbl.Location = new System.Drawing.Point(13, 196);
            this._supportedVersionsLbl.MaximumSize = new System.Drawing.Size(0, 17);
            this._supportedVersionsLbl.Name = "_supportedVersionsLbl";
            this._supportedVersionsLbl.Size = new System.Drawing.Size(294, 17);
            this._supportedVersionsLbl.TabIndex = 31;
            this._supportedVersionsLbl.Text = "Supported versions:";
            this._supportedVersionsLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _rentalPeriodLbl
            // 
            this._rentalPeriodLbl.BackColor = System.Drawing.Color.Transparent;
            this._rentalPeriodLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this._rentalPeriodLbl.Location = new System.Drawing.Point(13, 162);
            this._rentalPeriodLbl.Name = "_rentalPeriodLbl";
            this._rentalPeriodLbl.Size = new System.Drawing.Size(294, 17);
            this._rentalPeriodLbl.TabIndex = 26;
            this._rentalPeriodLbl.Text = "Rental period";
            this._rentalPeriodLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _productNameLbl
            // 
            this._productNameLbl.BackColor = System.Drawing.Color.Transparent;
            this._productNameLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this._productNameLbl.Location = new System.Drawing.Point(13, 111);
            this._productNameLbl.MaximumSize = new System.Drawing.Size(0, 17);
            this._productNameLbl.Name = "_productNameLbl";
            this._productNameLbl.Size = new System.Drawing.Size(294, 17);
            this._productNameLbl.TabIndex = 19;
            this._productNameLbl.Text = "Product Name";
            this._productNameLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _expirationDateLbl
            // 
            this._expirationDateLbl.BackColor = System.Drawing.Color.Transparent;
            this._expirationDateLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this._expirationDateLbl.Location = new System.Drawing.Point(13, 145);
            this._expirationDateLbl.Name = "_expirationDateLbl";
            this._expirationDateLbl.Size = new System.Drawing.Size(294, 17);
            this._expirationDateLbl.TabIndex = 25;
            this._expirationDateLbl.Text = "Expiration Date";
            this._expirationDateLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _logoPicBox
            // 
            this._logoPicBox.BackColor = System.Drawing.Color.Transparent;
            this._logoPicBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this._logoPicBox.Location = new System.Drawing.Point(13, 10);
            this._logoPicBox.Margin = new System.Windows.Forms.Padding(3, 0, 3, 0);
            this._logoPicBox.Name = "_logoPicBox";
            this._logoPicBox.Size = new System.Drawing.Size(294, 96);
            this._logoPicBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this._logoPicBox.TabIndex = 12;
            this._logoPicBox.TabStop = false;
            // 
            // _serialNumberLbl
            // 
            this._serialNumberLbl.BackColor = System.Drawing.Color.White;
            this._serialNumberLbl.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this._serialNumberLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this._serialNumberLbl.Location = new System.Drawing.Point(16, 131);
            this._serialNumberLbl.Margin = new System.Windows.Forms.Padding(6, 3, 3, 0);
            this._serialNumberLbl.Multiline = true;
            this._serialNumberLbl.Name = "_serialNumberLbl";
            this._serialNumberLbl.ReadOnly = true;
            this._serialNumberLbl.Size = new System.Drawing.Size(291, 14);
            this._serialNumberLbl.TabIndex = 29;
            this._serialNumberLbl.TabStop = false;
            this._serialNumberLbl.Text = "Serial number";
            this._serialNumberLbl.TextChanged += new System.EventHandler(this.On_serialNumberLbl_TextChanged);
            // 
            // _borrowedPeriodLbl
            // 
            this._borrowedPeriodLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this._borrowedPeriodLbl.Location = new System.Drawing.Point(13, 179);
            this._borrowedPeriodLbl.MaximumSize = new System.Drawing.Size(0, 17);
            this._borrowedPeriodLbl.Name = "_borrowedPeriodLbl";
            this._borrowedPeriodLbl.Size = new System.Drawing.Size(294, 17);
            this._borrowedPeriodLbl.TabIndex = 30;
            this._borrowedPeriodLbl.Text = "Borrowed period:";
            this._borrowedPeriodLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _licenseUpdateBtn
            // 
            this._licenseUpdateBtn.Dock = System.Windows.Forms.DockStyle.Fill;
            this._licenseUpdateBtn.Location = new System.Drawing.Point(13, 371);
            this._licenseUpdateBtn.Name = "_licenseUpdateBtn";
            this._licenseUpdateBtn.Size = new System.Drawing.Size(294, 23);
            this._licenseUpdateBtn.TabIndex = 6;
            this._licenseUpdateBtn.Text = "Update license";
            this._licenseUpdateBtn.UseVisualStyleBackColor = true;
            this._licenseUpdateBtn.Click += new System.EventHandler(this.On_licenseUpdateBtn_Click);
            // 
            // _activateBtn
            // 
            this._activateBtn.Dock = System.Windows.Forms.DockStyle.Fill;
            this._activateBtn.Location = new System.Drawing.Point(13, 226);
            this._activateBtn.Name = "_activateBtn";
            this._activateBtn.Size = new System.Drawing.Size(294, 23);
            this._activateBtn.TabIndex = 0;
            this._activateBtn.Text = "Activate...";
            this._activateBtn.UseVisualStyleBackColor = true;
            this._activateBtn.Click += new System.EventHandler(this.On_activateBtn_Click);
            // 
            // _importLicenseBtn
            // 
            this._importLicenseBtn.Dock = System.Windows.Forms.DockStyle.Fill;
            this._importLicenseBtn.Location = new System.Drawing.Point(13, 255);
            this._importLicenseBtn.Name = "_importLicenseBtn";
            this._importLicenseBtn.Size = new System.Drawing.Size(294, 23);
            this._importLicenseBtn.TabIndex = 1;
            this._importLicenseBtn.Text = "Import license...";
            this._importLicenseBtn.UseVisualStyleBackColor = true;
            this._importLicenseBtn.Click += new System.EventHandler(this.On_importLicenseBtn_Click);
            // 
            // _exportLicenseBtn
            // 
            this._exportLicenseBtn.Dock = System.Windows.Forms.DockStyle.Fill;
            this._exportLicenseBtn.Location = new System.Drawing.Point(13, 284);
            this._exportLicenseBtn.Name = "_exportLicenseBtn";
            this._exportLicenseBtn.Size = new System.Drawing.Size(294, 23);
            this._exportLicenseBtn.TabIndex = 2;
            this._exportLicenseBtn.Text = "Export license...";
            this._exportLicenseBtn.UseVisualStyleBackColor = true;
            this._exportLicenseBtn.Click += new System.EventHandler(this.On_exportLicenseBtn_Click);
            // 
            // _borrowLicenseBtn
            // 
            this._borrowLicenseBtn.Dock = System.Windows.Forms.DockStyle.Fill;
            this._borrowLicenseBtn.Location = new System.Drawing.Point(13, 313);
            this._borrowLicenseBtn.Name = "_borrowLicenseBtn";
            this._borrowLicenseBtn.Size = new System.Drawing.Size(294, 23);
            this._borrowLicenseBtn.TabIndex = 3;
            this._borrowLicenseBtn.Text = "Borrow license...";
            this._borrowLicenseBtn.UseVisualStyleBackColor = true;
            this._borrowLicenseBtn.Click += new System.EventHandler(this.On_borrowLicenseBtn_Click);
            // 
            // _returnBorrowedLicenseBtn
            // 
            this._returnBorrowedLicenseBtn.Dock = System.Windows.Forms.DockStyle.Fill;
            this._returnBorrowedLicenseBtn.Location = new System.Drawing.Point(13, 342);
            this._returnBorrowedLicenseBtn.Name = "_returnBorrowedLicenseBtn";
            this._returnBorrowedLicenseBtn.Size = new System.Drawing.Size(294, 23);
            this._returnBorrowedLicenseBtn.TabIndex = 4;
            this._returnBorrowedLicenseBtn.Text = "Return borrowed license...";
            this._returnBorrowedLicenseBtn.UseVisualStyleBackColor = true;
            this._returnBorrowedLicenseBtn.Click += new System.EventHandler(this.On_returnBorrowedLicenseBtn_Click);
            // 
            // LicensingForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.ClientSize = new System.Drawing.Size(320, 411);
            this.Controls.Add(this.tableLayoutPanel1);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "LicensingForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Licensing";
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.m_tableLayoutPanel.ResumeLayout(false);
            this.m_tableLayoutPanel.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this._logoPicBox)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
