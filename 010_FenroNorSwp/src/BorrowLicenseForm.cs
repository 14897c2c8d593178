/*
 * Lets the user borrow a licence from a network licence server through the given LicenseManager.
 * The dialog starts with the manager's server address, and a click on the borrow button checks
 * that the box is not empty, then asks the manager to borrow a licence. It closes with OK only
 * when the manager then reports a borrowed licence. Errors are logged and shown in a message box,
 * and the dialog stays open so the user can try again. Cancel closes it through the button's own
 * DialogResult.
 */
using System;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon;
using log4net;

namespace FenroNor.Swp
{
    /// <summary>
    /// Asks for the licence server and borrows a licence from it. DialogResult is OK only when the manager
    /// afterwards uses a borrowed licence.
    /// </summary>
    public class BorrowLicenseForm : Form
    {
        /// <summary>
        /// One logger for every instance of the dialog.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(BorrowLicenseForm));
        /// <summary>
        /// Passed in by the caller; the dialog calls it and reads its state after borrowing.
        /// </summary>
        private readonly LicenseManager _licenseManager;
        private TableLayoutPanel tableLayoutPanel1;
        private Label _infoLbl;
        private Label _serverNameLbl;
        private TextBox _serverNameTextBox;
        private FlowLayoutPanel _buttonsPanel;
        private Button _cancelBtn;
        private Button _borrowLicenseBtn;

        public BorrowLicenseForm(LicenseManager licMng)
        {
            InitializeComponent();
            LocalizeUi();
            _licenseManager = licMng;
            // Runs after InitializeComponent, so the text box already exists when it is filled.
            _serverNameTextBox.Text = _licenseManager.NetworkLicenseServerAddress;
        }

        private void LocalizeUi()
        {
            Text = Resources.Swp.BorrowLicenseForm_Title;
            _infoLbl.Text = Resources.Swp.BorrowLicenseForm_BorrowLicense;
            _serverNameLbl.Text = Resources.Swp.BorrowLicenseForm_LicenseServerName;
            _borrowLicenseBtn.Text = Resources.Swp.BorrowLicenseForm_Title;
            _cancelBtn.Text = PlantToolsCommon.Resources.PlantToolsCommon.Cancel;
        }

        private void OnBorrowLicenseBtn_Click(object sender, EventArgs e)
        {
            // Only an empty or null address is refused; blanks still go to the manager.
            if (string.IsNullOrEmpty(_serverNameTextBox.Text))
            {
                UserMessage.ShowError(this, Resources.Swp.BorrowLicenseForm_Title, Resources.Swp.Msg_EmptyLicenseServerAddress);
                return;
            }

            try
            {
                // The wait cursor is reset on both the success path and the error path.
                Cursor.Current = Cursors.WaitCursor;
                _licenseManager.BorrowLicense(_serverNameTextBox.Text);
                Cursor.Current = Cursors.Default;
                // When the call returns without a borrowed licence in use, nothing is shown and
                // the dialog stays open.
                if (_licenseManager.IsUsingBorrowedLicense)
                {
                    UserMessage.ShowInfo(this, Resources.Swp.BorrowLicenseForm_Title, Resources.Swp.Msg_BorrowLicenseSuccedded);
                    DialogResult = DialogResult.OK;
                    Close();
                }
            }
            catch (Exception ex)
            {
                Cursor.Current = Cursors.Default;
                Log.Error(@"[OnBorrowLicenseBtn_Click] - exception", ex);
                // The user sees the messages of the exception and its inner exceptions, joined by
                // line breaks.
                UserMessage.ShowError(this, Resources.Swp.BorrowLicenseForm_Title, ExceptionTraceHelper.GetExceptionMessages(ex, "\n", 3));
            }
        }

        /// <summary>
        /// Builds the layout in code: one column of info label, server label, text box and button
        /// row, with Enter bound to borrow and Escape to cancel.
        /// </summary>
        private void InitializeComponent()
        {
            tableLayoutPanel1 = new TableLayoutPanel { Dock = DockStyle.Fill, Padding = new Padding(15), ColumnCount = 1, RowCount = 4 };
            _infoLbl = new Label { AutoSize = true, Dock = DockStyle.Fill };
            _serverNameLbl = new Label { AutoSize = true, Dock = DockStyle.Fill };
            _serverNameTextBox = new TextBox { Name = "_serverNameTextBox", Dock = DockStyle.Fill };
            _buttonsPanel = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.RightToLeft };
            _borrowLicenseBtn = new Button { Name = "_borrowLicenseBtn", Width = 136 };
            _cancelBtn = new Button { Name = "_cancelBtn", Width = 136, DialogResult = DialogResult.Cancel };
            _borrowLicenseBtn.Click += OnBorrowLicenseBtn_Click;
            _buttonsPanel.Controls.Add(_cancelBtn);
            _buttonsPanel.Controls.Add(_borrowLicenseBtn);
            tableLayoutPanel1.Controls.Add(_infoLbl, 0, 0);
            tableLayoutPanel1.Controls.Add(_serverNameLbl, 0, 1);
            tableLayoutPanel1.Controls.Add(_serverNameTextBox, 0, 2);
            tableLayoutPanel1.Controls.Add(_buttonsPanel, 0, 3);
            ClientSize = new System.Drawing.Size(372, 180);
            Controls.Add(tableLayoutPanel1);
            AcceptButton = _borrowLicenseBtn;
            CancelButton = _cancelBtn;
            MaximizeBox = false;
            MinimizeBox = false;
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
        }
    }
}
