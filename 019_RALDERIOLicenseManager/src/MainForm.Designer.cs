namespace RALDERIO.LicenseManager
{
    partial class MainForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.MenuStrip m_menuStrip;
        private System.Windows.Forms.ToolStripMenuItem m_fileMenu;
        private System.Windows.Forms.ToolStripMenuItem m_settingsMenuItem;
        private System.Windows.Forms.ToolStripMenuItem m_exitMenuItem;
        private System.Windows.Forms.ToolStripMenuItem m_licensingMenu;
        private System.Windows.Forms.ToolStripMenuItem m_activateMenuItem;
        private System.Windows.Forms.ToolStripMenuItem m_importMenuItem;
        private System.Windows.Forms.ToolStripMenuItem m_exportMenuItem;
        private System.Windows.Forms.ToolStripMenuItem m_updateMenuItem;
        private System.Windows.Forms.TableLayoutPanel m_mainTableLayoutPanel;
        private System.Windows.Forms.Label m_statusLbl;
        private System.Windows.Forms.Label m_statusTxtLbl;
        private System.Windows.Forms.Label m_serialNumberLbl;
        private System.Windows.Forms.TextBox m_serialNumberTxtBox;
        private System.Windows.Forms.Label m_licenseLbl;
        private System.Windows.Forms.Label m_licenseTxtLbl;
        private System.Windows.Forms.ListView m_productsListView;
        private System.Windows.Forms.ColumnHeader m_productColumn;
        private System.Windows.Forms.ColumnHeader m_totalColumn;
        private System.Windows.Forms.ColumnHeader m_usedColumn;
        private System.Windows.Forms.ColumnHeader m_borrowedColumn;
        private System.Windows.Forms.ColumnHeader m_unusedColumn;
        private System.Windows.Forms.TabControl m_detailsTabControl;
        private System.Windows.Forms.TabPage m_acquiredTabPage;
        private System.Windows.Forms.ListView m_acquiredListView;
        private System.Windows.Forms.ColumnHeader m_acqUserColumn;
        private System.Windows.Forms.ColumnHeader m_acqIpColumn;
        private System.Windows.Forms.ColumnHeader m_acqLocationColumn;
        private System.Windows.Forms.ColumnHeader m_acqTimeColumn;
        private System.Windows.Forms.TabPage m_borrowedTabPage;
        private System.Windows.Forms.ListView m_borrowedListView;
        private System.Windows.Forms.ColumnHeader m_borLicenseColumn;
        private System.Windows.Forms.ColumnHeader m_borMachineColumn;
        private System.Windows.Forms.ColumnHeader m_borUserColumn;
        private System.Windows.Forms.ColumnHeader m_borStartColumn;
        private System.Windows.Forms.ColumnHeader m_borEndColumn;
        private System.Windows.Forms.TabPage m_rentalTabPage;
        private System.Windows.Forms.ListView m_rentalListView;
        private System.Windows.Forms.ColumnHeader m_rentCountColumn;
        private System.Windows.Forms.ColumnHeader m_rentStartColumn;
        private System.Windows.Forms.ColumnHeader m_rentEndColumn;
        private System.Windows.Forms.OpenFileDialog m_openFileDialog;
        private System.Windows.Forms.SaveFileDialog m_saveFileDialog;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.m_menuStrip = new System.Windows.Forms.MenuStrip();
            this.m_fileMenu = new System.Windows.Forms.ToolStripMenuItem();
            this.m_settingsMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.m_exitMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.m_licensingMenu = new System.Windows.Forms.ToolStripMenuItem();
            this.m_activateMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.m_importMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.m_exportMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.m_updateMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.m_mainTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.m_statusLbl = new System.Windows.Forms.Label();
            this.m_statusTxtLbl = new System.Windows.Forms.Label();
            this.m_serialNumberLbl = new System.Windows.Forms.Label();
            this.m_serialNumberTxtBox = new System.Windows.Forms.TextBox();
            this.m_licenseLbl = new System.Windows.Forms.Label();
            this.m_licenseTxtLbl = new System.Windows.Forms.Label();
            this.m_productsListView = new System.Windows.Forms.ListView();
            this.m_productColumn = new System.Windows.Forms.ColumnHeader();
            this.m_totalColumn = new System.Windows.Forms.ColumnHeader();
            this.m_usedColumn = new System.Windows.Forms.ColumnHeader();
            this.m_borrowedColumn = new System.Windows.Forms.ColumnHeader();
            this.m_unusedColumn = new System.Windows.Forms.ColumnHeader();
            this.m_detailsTabControl = new System.Windows.Forms.TabControl();
            this.m_acquiredTabPage = new System.Windows.Forms.TabPage();
            this.m_acquiredListView = new System.Windows.Forms.ListView();
            this.m_acqUserColumn = new System.Windows.Forms.ColumnHeader();
            this.m_acqIpColumn = new System.Windows.Forms.ColumnHeader();
            this.m_acqLocationColumn = new System.Windows.Forms.ColumnHeader();
            this.m_acqTimeColumn = new System.Windows.Forms.ColumnHeader();
            this.m_borrowedTabPage = new System.Windows.Forms.TabPage();
            this.m_borrowedListView = new System.Windows.Forms.ListView();
            this.m_borLicenseColumn = new System.Windows.Forms.ColumnHeader();
            this.m_borMachineColumn = new System.Windows.Forms.ColumnHeader();
            this.m_borUserColumn = new System.Windows.Forms.ColumnHeader();
            this.m_borStartColumn = new System.Windows.Forms.ColumnHeader();
            this.m_borEndColumn = new System.Windows.Forms.ColumnHeader();
            this.m_rentalTabPage = new System.Windows.Forms.TabPage();
            this.m_rentalListView = new System.Windows.Forms.ListView();
            this.m_rentCountColumn = new System.Windows.Forms.ColumnHeader();
            this.m_rentStartColumn = new System.Windows.Forms.ColumnHeader();
            this.m_rentEndColumn = new System.Windows.Forms.ColumnHeader();
            this.m_openFileDialog = new System.Windows.Forms.OpenFileDialog();
            this.m_saveFileDialog = new System.Windows.Forms.SaveFileDialog();
            this.m_menuStrip.SuspendLayout();
            this.m_mainTableLayoutPanel.SuspendLayout();
            this.m_detailsTabControl.SuspendLayout();
            this.m_acquiredTabPage.SuspendLayout();
            this.m_borrowedTabPage.SuspendLayout();
            this.m_rentalTabPage.SuspendLayout();
            this.SuspendLayout();
            // 
            // m_menuStrip
            // 
            this.m_menuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.m_fileMenu,
            this.m_licensingMenu});
            this.m_menuStrip.Location = new System.Drawing.Point(0, 0);
            this.m_menuStrip.Name = "m_menuStrip";
            this.m_menuStrip.Size = new System.Drawing.Size(640, 24);
            this.m_menuStrip.TabIndex = 0;
            // 
            // m_fileMenu
            // 
            this.m_fileMenu.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.m_settingsMenuItem,
            this.m_exitMenuItem});
            this.m_fileMenu.Name = "m_fileMenu";
            this.m_fileMenu.Text = "File";
            // 
            // m_settingsMenuItem
            // 
            this.m_settingsMenuItem.Name = "m_settingsMenuItem";
            this.m_settingsMenuItem.Text = "Settings";
            this.m_settingsMenuItem.Click += new System.EventHandler(this.OnSettings);
            // 
            // m_exitMenuItem
            // 
            this.m_exitMenuItem.Name = "m_exitMenuItem";
            this.m_exitMenuItem.Text = "Exit";
            this.m_exitMenuItem.Click += new System.EventHandler(this.OnExit);
            // 
            // m_licensingMenu
            // 
            this.m_licensingMenu.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.m_activateMenuItem,
            this.m_importMenuItem,
            this.m_exportMenuItem,
            this.m_updateMenuItem});
            this.m_licensingMenu.Name = "m_licensingMenu";
            this.m_licensingMenu.Text = "Activation";
            // 
            // m_activateMenuItem
            // 
            this.m_activateMenuItem.Name = "m_activateMenuItem";
            this.m_activateMenuItem.Text = "Activate";
            this.m_activateMenuItem.Click += new System.EventHandler(this.OnActivate);
            // 
            // m_importMenuItem
            // 
            this.m_importMenuItem.Name = "m_importMenuItem";
            this.m_importMenuItem.Text = "Import";
            this.m_importMenuItem.Click += new System.EventHandler(this.OnImport);
            // 
            // m_exportMenuItem
            // 
            this.m_exportMenuItem.Name = "m_exportMenuItem";
            this.m_exportMenuItem.Text = "Export";
            this.m_exportMenuItem.Click += new System.EventHandler(this.OnExport);
            // 
            // m_updateMenuItem
            // 
            this.m_updateMenuItem.Name = "m_updateMenuItem";
            this.m_updateMenuItem.Text = "Update license";
            this.m_updateMenuItem.Click += new System.EventHandler(this.OnUpdateLicense);
            // 
            // m_mainTableLayoutPanel
            // 
            this.m_mainTableLayoutPanel.ColumnCount = 2;
            this.m_mainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.m_mainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.m_mainTableLayoutPanel.Controls.Add(this.m_statusLbl, 0, 0);
            this.m_mainTableLayoutPanel.Controls.Add(this.m_statusTxtLbl, 1, 0);
            this.m_mainTableLayoutPanel.Controls.Add(this.m_serialNumberLbl, 0, 1);
            this.m_mainTableLayoutPanel.Controls.Add(this.m_serialNumberTxtBox, 1, 1);
            this.m_mainTableLayoutPanel.Controls.Add(this.m_licenseLbl, 0, 2);
            this.m_mainTableLayoutPanel.Controls.Add(this.m_licenseTxtLbl, 1, 2);
            this.m_mainTableLayoutPanel.Controls.Add(this.m_productsListView, 0, 3);
            this.m_mainTableLayoutPanel.Controls.Add(this.m_detailsTabControl, 0, 4);
            this.m_mainTableLayoutPanel.SetColumnSpan(this.m_productsListView, 2);
            this.m_mainTableLayoutPanel.SetColumnSpan(this.m_detailsTabControl, 2);
            this.m_mainTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_mainTableLayoutPanel.Location = new System.Drawing.Point(0, 24);
            this.m_mainTableLayoutPanel.Name = "m_mainTableLayoutPanel";
            this.m_mainTableLayoutPanel.Padding = new System.Windows.Forms.Padding(6);
            this.m_mainTableLayoutPanel.RowCount = 5;
            this.m_mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.m_mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.m_mainTableLayoutPanel.Size = new System.Drawing.Size(640, 456);
            this.m_mainTableLayoutPanel.TabIndex = 1;
            // 
            // m_statusLbl
            // 
            this.m_statusLbl.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.m_statusLbl.AutoSize = true;
            this.m_statusLbl.Name = "m_statusLbl";
            this.m_statusLbl.Text = "Status";
            // 
            // m_statusTxtLbl
            // 
            this.m_statusTxtLbl.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.m_statusTxtLbl.AutoSize = true;
            this.m_statusTxtLbl.Name = "m_statusTxtLbl";
            // 
            // m_serialNumberLbl
            // 
            this.m_serialNumberLbl.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.m_serialNumberLbl.AutoSize = true;
            this.m_serialNumberLbl.Name = "m_serialNumberLbl";
            this.m_serialNumberLbl.Text = "Network serial number";
            // 
            // m_serialNumberTxtBox
            // 
            this.m_serialNumberTxtBox.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.m_serialNumberTxtBox.Name = "m_serialNumberTxtBox";
            this.m_serialNumberTxtBox.Size = new System.Drawing.Size(220, 20);
            this.m_serialNumberTxtBox.TabIndex = 2;
            // 
            // m_licenseLbl
            // 
            this.m_licenseLbl.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.m_licenseLbl.AutoSize = true;
            this.m_licenseLbl.Name = "m_licenseLbl";
            this.m_licenseLbl.Text = "License";
            // 
            // m_licenseTxtLbl
            // 
            this.m_licenseTxtLbl.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.m_licenseTxtLbl.AutoSize = true;
            this.m_licenseTxtLbl.Name = "m_licenseTxtLbl";
            // 
            // m_productsListView
            // 
            this.m_productsListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.m_productColumn,
            this.m_totalColumn,
            this.m_usedColumn,
            this.m_borrowedColumn,
            this.m_unusedColumn});
            this.m_productsListView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_productsListView.FullRowSelect = true;
            this.m_productsListView.HideSelection = false;
            this.m_productsListView.MultiSelect = false;
            this.m_productsListView.Name = "m_productsListView";
            this.m_productsListView.TabIndex = 3;
            this.m_productsListView.View = System.Windows.Forms.View.Details;
            this.m_productsListView.SelectedIndexChanged += new System.EventHandler(this.OnProductSelected);
            this.m_productColumn.Width = 200;
            this.m_totalColumn.Width = 100;
            this.m_usedColumn.Width = 100;
            this.m_borrowedColumn.Width = 100;
            this.m_unusedColumn.Width = 100;
            // 
            // m_detailsTabControl
            // 
            this.m_detailsTabControl.Controls.Add(this.m_acquiredTabPage);
            this.m_detailsTabControl.Controls.Add(this.m_borrowedTabPage);
            this.m_detailsTabControl.Controls.Add(this.m_rentalTabPage);
            this.m_detailsTabControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_detailsTabControl.Name = "m_detailsTabControl";
            this.m_detailsTabControl.SelectedIndex = 0;
            this.m_detailsTabControl.TabIndex = 4;
            // 
            // m_acquiredTabPage
            // 
            this.m_acquiredTabPage.Controls.Add(this.m_acquiredListView);
            this.m_acquiredTabPage.Name = "m_acquiredTabPage";
            this.m_acquiredTabPage.Text = "Acquired licenses";
            this.m_acquiredTabPage.UseVisualStyleBackColor = true;
            // 
            // m_acquiredListView
            // 
            this.m_acquiredListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.m_acqUserColumn,
            this.m_acqIpColumn,
            this.m_acqLocationColumn,
            this.m_acqTimeColumn});
            this.m_acquiredListView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_acquiredListView.FullRowSelect = true;
            this.m_acquiredListView.Name = "m_acquiredListView";
            this.m_acquiredListView.View = System.Windows.Forms.View.Details;
            this.m_acqUserColumn.Width = 120;
            this.m_acqIpColumn.Width = 120;
            this.m_acqLocationColumn.Width = 120;
            this.m_acqTimeColumn.Width = 160;
            // 
            // m_borrowedTabPage
            // 
            this.m_borrowedTabPage.Controls.Add(this.m_borrowedListView);
            this.m_borrowedTabPage.Name = "m_borrowedTabPage";
            this.m_borrowedTabPage.Text = "Borrowed licenses";
            this.m_borrowedTabPage.UseVisualStyleBackColor = true;
            // 
            // m_borrowedListView
            // 
            this.m_borrowedListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.m_borLicenseColumn,
            this.m_borMachineColumn,
            this.m_borUserColumn,
            this.m_borStartColumn,
            this.m_borEndColumn});
            this.m_borrowedListView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_borrowedListView.FullRowSelect = true;
            this.m_borrowedListView.Name = "m_borrowedListView";
            this.m_borrowedListView.View = System.Windows.Forms.View.Details;
            this.m_borLicenseColumn.Width = 160;
            this.m_borMachineColumn.Width = 120;
            this.m_borUserColumn.Width = 100;
            this.m_borStartColumn.Width = 100;
            this.m_borEndColumn.Width = 100;
            // 
            // m_rentalTabPage
            // 
            this.m_rentalTabPage.Controls.Add(this.m_rentalListView);
            this.m_rentalTabPage.Name = "m_rentalTabPage";
            this.m_rentalTabPage.Text = "Rental periods";
            this.m_rentalTabPage.UseVisualStyleBackColor = true;
            // 
            // m_rentalListView
            // 
            this.m_rentalListView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.m_rentCountColumn,
            this.m_rentStartColumn,
            this.m_rentEndColumn});
            this.m_rentalListView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_rentalListView.FullRowSelect = true;
            this.m_rentalListView.Name = "m_rentalListView";
            this.m_rentalListView.View = System.Windows.Forms.View.Details;
            this.m_rentCountColumn.Width = 100;
            this.m_rentStartColumn.Width = 120;
            this.m_rentEndColumn.Width = 120;
            // 
            // MainForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(640, 480);
            this.Controls.Add(this.m_mainTableLayoutPanel);
            this.Controls.Add(this.m_menuStrip);
            this.Icon = Resources.Resources.ApplicationIcon;
            this.MainMenuStrip = this.m_menuStrip;
            this.Name = "MainForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "RALDERIO Network License Manager";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.OnFormClosed);
            this.m_menuStrip.ResumeLayout(false);
            this.m_menuStrip.PerformLayout();
            this.m_mainTableLayoutPanel.ResumeLayout(false);
            this.m_mainTableLayoutPanel.PerformLayout();
            this.m_detailsTabControl.ResumeLayout(false);
            this.m_acquiredTabPage.ResumeLayout(false);
            this.m_borrowedTabPage.ResumeLayout(false);
            this.m_rentalTabPage.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
