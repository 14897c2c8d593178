/*
 * Dialog shown when the licence does not cover the running product version. It names the product,
 * its version and the highest supported version, and lets the user refresh the licence through the
 * LicenseManager passed in. A refresh that makes the version supported closes the dialog with OK.
 * The close button or Escape ends it with Cancel.
 */
using System;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon;
using log4net;

namespace FenroNor.Swp
{
    /// <summary>
    /// Tells that the license does not cover this product version and offers to update the license info from the server.
    /// </summary>
    public class NotSupportedVersionForm : Form
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(NotSupportedVersionForm));
        private readonly LicenseManager _licenseManager;
        private Label _messageLbl;
        private FlowLayoutPanel _buttonsPanel;
        private Button _updateLicenseBtn;
        private Button _closeBtn;

        public NotSupportedVersionForm(LicenseManager licMng)
        {
            _licenseManager = licMng;
            InitializeComponent();
            Text = licMng.ProductName;
            _messageLbl.Text = string.Format(Resources.Swp.Msg_NotSupportedVersion, licMng.ProductVersion, licMng.ProductName, licMng.HighestSupportedVersion);
            _updateLicenseBtn.Text = PlantToolsCommon.Resources.PlantToolsCommon.UpdateLicenseMenuText;
            _closeBtn.Text = PlantToolsCommon.Resources.PlantToolsCommon.Cancel;
        }

        /// <summary>
        /// Calls UpdateLicense straight from the click handler under a wait cursor, then rechecks
        /// IsCurrentVersionSupported. When the version is still not covered, the dialog stays open
        /// so the user can retry or cancel.
        /// </summary>
        private void OnUpdateLicenseBtn_Click(object sender, EventArgs e)
        {
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                _licenseManager.UpdateLicense();
                Cursor.Current = Cursors.Default;
                if (_licenseManager.IsCurrentVersionSupported)
                {
                    UserMessage.ShowInfo(this, Text, string.Format(Resources.Swp.Msg_LicenseUpdateSucceeded_VersionSupported, _licenseManager.ProductVersion));
                    DialogResult = DialogResult.OK;
                    Close();
                }
                else
                {
                    UserMessage.ShowWarning(this, Text, string.Format(Resources.Swp.Msg_LicenseUpdateSucceeded_VersionNotSupported,
                        _licenseManager.ProductVersion, _licenseManager.HighestSupportedVersion));
                }
            }
            catch (Exception ex)
            {
                // The cursor is restored here too, because an exception from UpdateLicense skips
                // the reset inside the try block.
                Cursor.Current = Cursors.Default;
                Log.Error(@"[OnUpdateLicenseBtn_Click] - exception", ex);
                UserMessage.ShowError(this, Text, ExceptionTraceHelper.GetExceptionMessages(ex, "\n", 3));
            }
        }

        /// <summary>
        /// With RightToLeft flow, the close button is added first and so sits at the right edge of
        /// the button row.
        /// </summary>
        private void InitializeComponent()
        {
            _messageLbl = new Label { Dock = DockStyle.Fill, Padding = new Padding(15) };
            _buttonsPanel = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 36, FlowDirection = FlowDirection.RightToLeft };
            _updateLicenseBtn = new Button { Name = "_updateLicenseBtn", Width = 136 };
            _closeBtn = new Button { Name = "_closeBtn", Width = 136, DialogResult = DialogResult.Cancel };
            _updateLicenseBtn.Click += OnUpdateLicenseBtn_Click;
            _buttonsPanel.Controls.Add(_closeBtn);
            _buttonsPanel.Controls.Add(_updateLicenseBtn);
            Controls.Add(_messageLbl);
            Controls.Add(_buttonsPanel);
            ClientSize = new System.Drawing.Size(400, 160);
            CancelButton = _closeBtn;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
        }
    }
}
