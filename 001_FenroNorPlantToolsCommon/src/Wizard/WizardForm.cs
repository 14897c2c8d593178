/*
 * Hosts a sequence of wizard pages supplied by an IWizard and drives navigation between them with
 * Previous, Next/Finish and Cancel buttons. The wizard decides page order through GetStartupPage,
 * GetNextPage and GetPreviousPage, and the form holds only the current page. Changing pages takes
 * two steps: SetCurrentPage moves the page-number subscription, then UpdateCurrentPage swaps the
 * hosted control, refreshes the header labels, calls OnEnterWizardPage and recomputes the buttons.
 * Completion changes arrive through the wizard's own event rather than the page's.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;


namespace FenroNor.PlantToolsCommon.Wizard
{
    public class WizardForm : Form
    {
        private IWizardPage m_currentPage;
        private readonly IWizard m_wizard;

        public WizardForm(IWizard wizard)
        {
            // The controls must exist before Localize writes the button texts.
            InitializeComponent();
            Localize();
            m_wizard = wizard;
            m_wizard.PageCompletedStatusChanged += OnWizard_PageCompletedStatusChanged;
            // Only the page and its subscription are set here; the Load handler displays the page.
            SetCurrentPage(wizard.GetStartupPage());
        }

        private void Localize()
        {
            m_cancelBtn.Text = Resources.PlantToolsCommon.Cancel;
            m_nextBtn.Text = Resources.PlantToolsCommon.Wizard_Next;
            m_prevBtn.Text = Resources.PlantToolsCommon.Wizard_Previous;
        }

        private void UpdateCurrentPage()
        {
            Localize();
            Text = string.IsNullOrEmpty(m_currentPage.PageTitle)
                       ? m_wizard.WizardName
                       : m_currentPage.PageTitle;

            // The panel holds one page at a time, so the previous page's control is removed before
            // the new one is added.
            m_pagePanel.Controls.Clear();

            m_pagePanel.Controls.Add(m_currentPage.Control);
            m_currentPage.Control.Dock = DockStyle.Fill;

            m_pageNameLbl.Text = m_currentPage.PageName;
            m_pageDescriptionLbl.Text = m_currentPage.PageDescription;
            m_pageNumberLbl.Text = m_currentPage.PageNumber;

            m_currentPage.OnEnterWizardPage();

            UpdateNavigationButtons();
        }

        private void UpdateNavigationButtons()
        {
            // On this page, Next keeps whatever enabled state it already had instead of following
            // IsCompleted.
            if(m_currentPage.PageName == Resources.PlantToolsCommon.DataSourcePage_Title)
            {
            /*
             * in case of DataSourcePage_Title do not check IsComleted,
             * because it is always false at the beginning.
             * Finish is immediatelly  clickable, before forcing the user
             * to choose whether to ask for updates.
               */
            }
            else
            {
                m_nextBtn.Enabled = m_currentPage.IsCompleted;
            }

           
            // A null next page turns Next into Finish, overriding the text Localize just set.
            m_nextBtn.Text = m_wizard.GetNextPage(m_currentPage) == null
                                 ? Resources.PlantToolsCommon.Wizard_Finish
                                 : Resources.PlantToolsCommon.Wizard_Next;

            // Previous is disabled only on the exact startup page instance.
            m_prevBtn.Enabled = !ReferenceEquals(m_currentPage, m_wizard.GetStartupPage());
        }

        private void SetCurrentPage(IWizardPage page)
        {
            if (m_currentPage != null)
            {
                DisconnectCurrentPageEvents();
            }

            m_currentPage = page;

            if (m_currentPage != null)
            {
                ConnectCurrentPageEvents();
            }
        }

        private void ConnectCurrentPageEvents()
        {
            if (m_currentPage != null)
            {
                m_currentPage.PageNumberChanged += OnCurrentPage_PageNumberChanged;
            }
        }

        private void DisconnectCurrentPageEvents()
        {
            if (m_currentPage != null)
            {
                m_currentPage.PageNumberChanged -= OnCurrentPage_PageNumberChanged;
            }
        }

        private void OnCurrentPage_PageNumberChanged(object sender, EventArgs e)
        {
            // Events from any page other than the current one are ignored.
            if (m_currentPage != null && ReferenceEquals(m_currentPage, sender))
            {
                m_pageNumberLbl.Text = m_currentPage.PageNumber;
            }
        }

        private void OnWizard_PageCompletedStatusChanged(object sender, EventArgs e)
        {
            UpdateNavigationButtons();
        }

        private void OnPrevBtn_Click(object sender, EventArgs e)
        {
            IWizardPage prevPage = m_wizard.GetPreviousPage(m_currentPage);
            if (prevPage != null)
            {
                SetCurrentPage(prevPage);
            }
            // This runs even when there is no previous page; the current page is then redisplayed
            // and OnEnterWizardPage runs again.
            UpdateCurrentPage();
        }

        private void OnNextBtn_Click(object sender, EventArgs e)
        {
            // A page can veto leaving by returning false, which keeps the form on that page.
            if (m_currentPage != null &&
                !m_currentPage.OnLeaveWizardPage())
            {
                return;
            }

            IWizardPage nextPage = m_wizard.GetNextPage(m_currentPage);
            if (nextPage != null)
            {
                SetCurrentPage(nextPage);
                UpdateCurrentPage();
            }
            else
            {
                // With no next page, the click acts as Finish and closes the dialog with OK.
                DialogResult = DialogResult.OK;
                Close();
            }
        }

        private void OnCancelBtn_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void OnWizardForm_Load(object sender, EventArgs e)
        {
            Text = m_wizard.WizardName;
            UpdateCurrentPage();
        }


        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private IContainer components;

        /// <summary>
        /// In m_buttonsTableLayoutPanel, column 0 stretches and holds the page number label,
        /// columns 1 and 2 hold Previous and Next, and column 3 is a fixed 20-pixel gap before
        /// Cancel in column 4.
        /// </summary>
        private void InitializeComponent()
        {
            m_nextBtn = new Button();
            m_cancelBtn = new Button();
            m_prevBtn = new Button();
            m_bottomLineLbl = new Label();
            m_topLineLbl = new Label();
            m_topPanel = new DBufferedPanel();
            m_pageNameLbl = new Label();
            m_pageDescriptionLbl = new Label();
            m_pagePanel = new DBufferedPanel();
            m_buttonsTableLayoutPanel = new DBufferedTableLayoutPanel();
            m_pageNumberLbl = new Label();
            m_topPanel.SuspendLayout();
            m_buttonsTableLayoutPanel.SuspendLayout();
            SuspendLayout();

            //
            // m_nextBtn
            //
            m_nextBtn.AutoSize = true;
            m_nextBtn.Dock = DockStyle.Fill;
            m_nextBtn.Location = new Point(314, 3);
            m_nextBtn.Name = "m_nextBtn";
            m_nextBtn.Size = new Size(93, 27);
            m_nextBtn.TabIndex = 1;
            m_nextBtn.Text = "Next";
            m_nextBtn.UseVisualStyleBackColor = true;
            m_nextBtn.Click += OnNextBtn_Click;
            //
            // m_cancelBtn
            //
            m_cancelBtn.AutoSize = true;
            m_cancelBtn.Dock = DockStyle.Fill;
            m_cancelBtn.Location = new Point(433, 3);
            m_cancelBtn.Name = "m_cancelBtn";
            m_cancelBtn.Size = new Size(92, 27);
            m_cancelBtn.TabIndex = 2;
            m_cancelBtn.Text = "Cancel";
            m_cancelBtn.UseVisualStyleBackColor = true;
            m_cancelBtn.Click += OnCancelBtn_Click;
            //
            // m_prevBtn
            //
            m_prevBtn.AutoSize = true;
            m_prevBtn.Dock = DockStyle.Fill;
            m_prevBtn.Location = new Point(213, 3);
            m_prevBtn.Name = "m_prevBtn";
            m_prevBtn.Size = new Size(95, 27);
            m_prevBtn.TabIndex = 0;
            m_prevBtn.Text = "Previous";
            m_prevBtn.UseVisualStyleBackColor = true;
            m_prevBtn.Click += OnPrevBtn_Click;
            //
            // m_bottomLineLbl
            //
            m_bottomLineLbl.Anchor = (AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right);
            m_bottomLineLbl.BackColor = Color.LightGray;
            m_bottomLineLbl.BorderStyle = BorderStyle.Fixed3D;
            m_bottomLineLbl.Location = new Point(-3, 371);
            m_bottomLineLbl.Name = "m_bottomLineLbl";
            m_bottomLineLbl.Size = new Size(532, 2);
            m_bottomLineLbl.TabIndex = 7;
            //
            // m_topLineLbl
            //
            m_topLineLbl.Anchor = (AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right);
            m_topLineLbl.BackColor = Color.White;
            m_topLineLbl.BorderStyle = BorderStyle.Fixed3D;
            m_topLineLbl.Location = new Point(-2, 68);
            m_topLineLbl.Name = "m_topLineLbl";
            m_topLineLbl.Size = new Size(532, 2);
            m_topLineLbl.TabIndex = 8;
            //
            // m_topPanel
            //
            m_topPanel.BackColor = Color.White;
            m_topPanel.Controls.Add(m_pageNameLbl);
            m_topPanel.Controls.Add(m_pageDescriptionLbl);
            m_topPanel.Dock = DockStyle.Top;
            m_topPanel.Location = new Point(0, 0);
            m_topPanel.Margin = new Padding(3, 3, 0, 3);
            m_topPanel.Name = "m_topPanel";
            m_topPanel.Size = new Size(528, 70);
            m_topPanel.TabIndex = 6;
            //
            // m_pageNameLbl
            //
            m_pageNameLbl.AutoSize = true;
            m_pageNameLbl.Font = new Font("Tahoma", 8.25F, FontStyle.Bold, GraphicsUnit.Point, 0);
            m_pageNameLbl.Location = new Point(4, 7);
            m_pageNameLbl.Name = "m_pageNameLbl";
            m_pageNameLbl.Size = new Size(70, 13);
            m_pageNameLbl.TabIndex = 5;
            m_pageNameLbl.Text = "Page name";
            //
            // m_pageDescriptionLbl
            //
            m_pageDescriptionLbl.AutoSize = true;
            m_pageDescriptionLbl.Location = new Point(18, 25);
            m_pageDescriptionLbl.Name = "m_pageDescriptionLbl";
            m_pageDescriptionLbl.Size = new Size(86, 13);
            m_pageDescriptionLbl.TabIndex = 4;
            m_pageDescriptionLbl.Text = "Page description";
            //
            // m_pagePanel
            //
            m_pagePanel.Anchor =
                ((AnchorStyles) (((AnchorStyles.Top | AnchorStyles.Bottom) | AnchorStyles.Left) | AnchorStyles.Right));
            m_pagePanel.BackColor = Color.Transparent;
            m_pagePanel.Location = new Point(0, 69);
            m_pagePanel.Name = "m_pagePanel";
            m_pagePanel.Size = new Size(529, 304);
            m_pagePanel.TabIndex = 0;
            //
            //m_buttonsTableLayoutPanel
            //
            this.m_buttonsTableLayoutPanel.AutoSize = true;
            this.m_buttonsTableLayoutPanel.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.m_buttonsTableLayoutPanel.BackColor = System.Drawing.Color.Transparent;
            this.m_buttonsTableLayoutPanel.ColumnCount = 5;
            this.m_buttonsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.m_buttonsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.m_buttonsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.m_buttonsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.m_buttonsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.m_buttonsTableLayoutPanel.Controls.Add(this.m_prevBtn, 1, 0);
            this.m_buttonsTableLayoutPanel.Controls.Add(this.m_nextBtn, 2, 0);
            this.m_buttonsTableLayoutPanel.Controls.Add(this.m_cancelBtn, 4, 0);
            this.m_buttonsTableLayoutPanel.Controls.Add(this.m_pageNumberLbl, 0, 0);
            this.m_buttonsTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.m_buttonsTableLayoutPanel.Location = new System.Drawing.Point(0, 386);
            this.m_buttonsTableLayoutPanel.Name = "m_buttonsTableLayoutPanel";
            this.m_buttonsTableLayoutPanel.RowCount = 1;
            this.m_buttonsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_buttonsTableLayoutPanel.Size = new System.Drawing.Size(528, 33);
            this.m_buttonsTableLayoutPanel.TabIndex = 9;
            //
            // m_pageNumberLbl
            //
            this.m_pageNumberLbl.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.m_pageNumberLbl.AutoSize = true;
            this.m_pageNumberLbl.Location = new System.Drawing.Point(3, 10);
            this.m_pageNumberLbl.Name = "m_pageNumberLbl";
            this.m_pageNumberLbl.Size = new System.Drawing.Size(71, 13);
            this.m_pageNumberLbl.TabIndex = 3;
            this.m_pageNumberLbl.Text = "Page Number";
            //
            // WizardForm
            //
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(528, 419);
            Controls.Add(m_buttonsTableLayoutPanel);
            Controls.Add(m_topLineLbl);
            Controls.Add(m_bottomLineLbl);
            Controls.Add(m_topPanel);
            Controls.Add(m_pagePanel);
            DoubleBuffered = true;
            Font = new Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
            MaximizeBox = false;
            MinimizeBox = false;
            MinimumSize = new Size(420, 320);
            Name = "WizardForm";
            ShowIcon = false;
            ShowInTaskbar = false;
            SizeGripStyle = SizeGripStyle.Hide;
            StartPosition = FormStartPosition.CenterParent;
            Text = "WizardForm";
            Load += this.OnWizardForm_Load;
            m_topPanel.ResumeLayout(false);
            m_topPanel.PerformLayout();
            m_buttonsTableLayoutPanel.ResumeLayout(false);
            m_buttonsTableLayoutPanel.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }
        #endregion

        private Button m_nextBtn;
        private Button m_cancelBtn;
        private Button m_prevBtn;
        private DBufferedPanel m_pagePanel;
        private Label m_pageDescriptionLbl;
        private Label m_pageNameLbl;
        private DBufferedPanel m_topPanel;
        private Label m_bottomLineLbl;
        private Label m_topLineLbl;
        private DBufferedTableLayoutPanel m_buttonsTableLayoutPanel;
        private Label m_pageNumberLbl;
    }
}
