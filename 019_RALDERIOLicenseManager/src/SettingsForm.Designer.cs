namespace RALDERIO.LicenseManager
{
    partial class SettingsForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private FenroNor.PlantToolsCommon.DBufferedTableLayoutPanel m_LanguageTableLayoutPanel;
        private FenroNor.PlantToolsCommon.DBufferedTableLayoutPanel m_OthersPanel;
        private FenroNor.PlantToolsCommon.DBufferedTableLayoutPanel m_MainTableLayoutPanel;
        private System.Windows.Forms.Label m_languageLbl;
        private System.Windows.Forms.Panel m_LanguagePanel;
        private System.Windows.Forms.RadioButton m_englishRadioBtn;
        private System.Windows.Forms.RadioButton m_germanRadioBtn;
        private System.Windows.Forms.Button m_okBtn;
        private System.Windows.Forms.Button m_cancelBtn;
        private System.Windows.Forms.Label m_othersLbl;
        private System.Windows.Forms.CheckBox m_automaticUpdateChkBox;
        private FenroNor.PlantToolsCommon.DBufferedTableLayoutPanel dBufferedTableLayoutPanel2;
        private System.Windows.Forms.Label m_serverAddressLbl;
        private System.Windows.Forms.TextBox m_serverAddressTxtBox;
        private System.Windows.Forms.TabControl m_tabControl;
        private System.Windows.Forms.TabPage m_generalTabPage;
        private System.Windows.Forms.TabPage m_connTabPage;
        private FenroNor.PlantToolsCommon.ConnectionSettingsControl m_connSettingsControl;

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
            this.m_okBtn = new System.Windows.Forms.Button();
            this.m_cancelBtn = new System.Windows.Forms.Button();
            this.m_tabControl = new System.Windows.Forms.TabControl();
            this.m_generalTabPage = new System.Windows.Forms.TabPage();
            this.m_MainTableLayoutPanel = new FenroNor.PlantToolsCommon.DBufferedTableLayoutPanel();
            this.dBufferedTableLayoutPanel2 = new FenroNor.PlantToolsCommon.DBufferedTableLayoutPanel();
            this.m_serverAddressLbl = new System.Windows.Forms.Label();
            this.m_LanguageTableLayoutPanel = new FenroNor.PlantToolsCommon.DBufferedTableLayoutPanel();
            this.m_languageLbl = new System.Windows.Forms.Label();
            this.m_LanguagePanel = new System.Windows.Forms.Panel();
            this.m_englishRadioBtn = new System.Windows.Forms.RadioButton();
            this.m_germanRadioBtn = new System.Windows.Forms.RadioButton();
            this.m_automaticUpdateChkBox = new System.Windows.Forms.CheckBox();
            this.m_OthersPanel = new FenroNor.PlantToolsCommon.DBufferedTableLayoutPanel();
            this.m_othersLbl = new System.Windows.Forms.Label();
            this.m_serverAddressTxtBox = new System.Windows.Forms.TextBox();
            this.m_connTabPage = new System.Windows.Forms.TabPage();
            this.m_connSettingsControl = new FenroNor.PlantToolsCommon.ConnectionSettingsControl();
            this.m_tabControl.SuspendLayout();
            this.m_generalTabPage.SuspendLayout();
            this.m_MainTableLayoutPanel.SuspendLayout();
            this.dBufferedTableLayoutPanel2.SuspendLayout();
            this.m_LanguageTableLayoutPanel.SuspendLayout();
            this.m_LanguagePanel.SuspendLayout();
            this.m_OthersPanel.SuspendLayout();
            this.m_connTabPage.SuspendLayout();
            this.SuspendLayout();
            // 
            // m_okBtn
            // 
            this.m_okBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.m_okBtn.Location = new System.Drawing.Point(277, 284);
            this.m_okBtn.Name = "m_okBtn";
            this.m_okBtn.Size = new System.Drawing.Size(75, 23);
            this.m_okBtn.TabIndex = 1;
            this.m_okBtn.Text = "OK";
            this.m_okBtn.UseVisualStyleBackColor = true;
            this.m_okBtn.Click += new System.EventHandler(this.OnOk);
            // 
            // m_cancelBtn
            // 
            this.m_cancelBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.m_cancelBtn.Location = new System.Drawing.Point(358, 284);
            this.m_cancelBtn.Name = "m_cancelBtn";
            this.m_cancelBtn.Size = new System.Drawing.Size(75, 23);
            this.m_cancelBtn.TabIndex = 2;
            this.m_cancelBtn.Text = "Cancel";
            this.m_cancelBtn.UseVisualStyleBackColor = true;
            this.m_cancelBtn.Click += new System.EventHandler(this.OnCancel);
            // 
            // m_tabControl
            // 
            this.m_tabControl.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.m_tabControl.Controls.Add(this.m_generalTabPage);
            this.m_tabControl.Controls.Add(this.m_connTabPage);
            this.m_tabControl.Location = new System.Drawing.Point(7, 6);
            this.m_tabControl.Name = "m_tabControl";
            this.m_tabControl.SelectedIndex = 0;
            this.m_tabControl.Size = new System.Drawing.Size(429, 272);
            this.m_tabControl.TabIndex = 3;
            // 
            // m_generalTabPage
            // 
            this.m_generalTabPage.Controls.Add(this.m_MainTableLayoutPanel);
            this.m_generalTabPage.Location = new System.Drawing.Point(4, 22);
            this.m_generalTabPage.Name = "m_generalTabPage";
            this.m_generalTabPage.Padding = new System.Windows.Forms.Padding(3);
            this.m_generalTabPage.Size = new System.Drawing.Size(421, 246);
            this.m_generalTabPage.TabIndex = 0;
            this.m_generalTabPage.Text = "General";
            this.m_generalTabPage.UseVisualStyleBackColor = true;
            // 
            // m_MainTableLayoutPanel
            // 
            this.m_MainTableLayoutPanel.BackColor = System.Drawing.Color.Transparent;
            this.m_MainTableLayoutPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.m_MainTableLayoutPanel.ColumnCount = 4;
            this.m_MainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.m_MainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.m_MainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.m_MainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.m_MainTableLayoutPanel.Controls.Add(this.dBufferedTableLayoutPanel2, 0, 2);
            this.m_MainTableLayoutPanel.Controls.Add(this.m_LanguageTableLayoutPanel, 0, 0);
            this.m_MainTableLayoutPanel.Controls.Add(this.m_LanguagePanel, 1, 1);
            this.m_MainTableLayoutPanel.Controls.Add(this.m_automaticUpdateChkBox, 1, 5);
            this.m_MainTableLayoutPanel.Controls.Add(this.m_OthersPanel, 0, 4);
            this.m_MainTableLayoutPanel.Controls.Add(this.m_serverAddressTxtBox, 1, 3);
            this.m_MainTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_MainTableLayoutPanel.Location = new System.Drawing.Point(3, 3);
            this.m_MainTableLayoutPanel.Name = "m_MainTableLayoutPanel";
            this.m_MainTableLayoutPanel.RowCount = 7;
            this.m_MainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_MainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_MainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_MainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 37F));
            this.m_MainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_MainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_MainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23F));
            this.m_MainTableLayoutPanel.Size = new System.Drawing.Size(415, 240);
            this.m_MainTableLayoutPanel.TabIndex = 0;
            // 
            // dBufferedTableLayoutPanel2
            // 
            this.dBufferedTableLayoutPanel2.ColumnCount = 2;
            this.m_MainTableLayoutPanel.SetColumnSpan(this.dBufferedTableLayoutPanel2, 4);
            this.dBufferedTableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.dBufferedTableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.dBufferedTableLayoutPanel2.Controls.Add(this.m_serverAddressLbl, 0, 0);
            this.dBufferedTableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dBufferedTableLayoutPanel2.Location = new System.Drawing.Point(2, 92);
            this.dBufferedTableLayoutPanel2.Margin = new System.Windows.Forms.Padding(2, 10, 2, 2);
            this.dBufferedTableLayoutPanel2.Name = "dBufferedTableLayoutPanel2";
            this.dBufferedTableLayoutPanel2.RowCount = 1;
            this.dBufferedTableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.dBufferedTableLayoutPanel2.Size = new System.Drawing.Size(411, 20);
            this.dBufferedTableLayoutPanel2.TabIndex = 19;
            // 
            // m_serverAddressLbl
            // 
            this.m_serverAddressLbl.AutoSize = true;
            this.m_serverAddressLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_serverAddressLbl.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.m_serverAddressLbl.Location = new System.Drawing.Point(2, 0);
            this.m_serverAddressLbl.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.m_serverAddressLbl.Name = "m_serverAddressLbl";
            this.m_serverAddressLbl.Size = new System.Drawing.Size(191, 20);
            this.m_serverAddressLbl.TabIndex = 0;
            this.m_serverAddressLbl.Text = "Network licenses server address";
            // 
            // m_LanguageTableLayoutPanel
            // 
            this.m_LanguageTableLayoutPanel.ColumnCount = 2;
            this.m_MainTableLayoutPanel.SetColumnSpan(this.m_LanguageTableLayoutPanel, 4);
            this.m_LanguageTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 26.01881F));
            this.m_LanguageTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 73.98119F));
            this.m_LanguageTableLayoutPanel.Controls.Add(this.m_languageLbl, 0, 0);
            this.m_LanguageTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_LanguageTableLayoutPanel.Location = new System.Drawing.Point(2, 2);
            this.m_LanguageTableLayoutPanel.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.m_LanguageTableLayoutPanel.Name = "m_LanguageTableLayoutPanel";
            this.m_LanguageTableLayoutPanel.RowCount = 1;
            this.m_LanguageTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.m_LanguageTableLayoutPanel.Size = new System.Drawing.Size(411, 20);
            this.m_LanguageTableLayoutPanel.TabIndex = 0;
            // 
            // m_languageLbl
            // 
            this.m_languageLbl.AutoSize = true;
            this.m_languageLbl.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.m_languageLbl.Location = new System.Drawing.Point(2, 0);
            this.m_languageLbl.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.m_languageLbl.Name = "m_languageLbl";
            this.m_languageLbl.Size = new System.Drawing.Size(63, 13);
            this.m_languageLbl.TabIndex = 0;
            this.m_languageLbl.Text = "Language";
            // 
            // m_LanguagePanel
            // 
            this.m_MainTableLayoutPanel.SetColumnSpan(this.m_LanguagePanel, 3);
            this.m_LanguagePanel.Controls.Add(this.m_englishRadioBtn);
            this.m_LanguagePanel.Controls.Add(this.m_germanRadioBtn);
            this.m_LanguagePanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_LanguagePanel.Location = new System.Drawing.Point(20, 24);
            this.m_LanguagePanel.Margin = new System.Windows.Forms.Padding(0, 0, 0, 10);
            this.m_LanguagePanel.Name = "m_LanguagePanel";
            this.m_LanguagePanel.Size = new System.Drawing.Size(395, 48);
            this.m_LanguagePanel.TabIndex = 0;
            // 
            // m_englishRadioBtn
            // 
            this.m_englishRadioBtn.AutoSize = true;
            this.m_englishRadioBtn.BackColor = System.Drawing.Color.Transparent;
            this.m_englishRadioBtn.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.m_englishRadioBtn.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.m_englishRadioBtn.Location = new System.Drawing.Point(3, 3);
            this.m_englishRadioBtn.Name = "m_englishRadioBtn";
            this.m_englishRadioBtn.Size = new System.Drawing.Size(59, 17);
            this.m_englishRadioBtn.TabIndex = 0;
            this.m_englishRadioBtn.TabStop = true;
            this.m_englishRadioBtn.Text = "English";
            this.m_englishRadioBtn.UseVisualStyleBackColor = false;
            // 
            // m_germanRadioBtn
            // 
            this.m_germanRadioBtn.AutoSize = true;
            this.m_germanRadioBtn.BackColor = System.Drawing.Color.Transparent;
            this.m_germanRadioBtn.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.m_germanRadioBtn.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.m_germanRadioBtn.Location = new System.Drawing.Point(3, 26);
            this.m_germanRadioBtn.Name = "m_germanRadioBtn";
            this.m_germanRadioBtn.Size = new System.Drawing.Size(62, 17);
            this.m_germanRadioBtn.TabIndex = 1;
            this.m_germanRadioBtn.TabStop = true;
            this.m_germanRadioBtn.Text = "German";
            this.m_germanRadioBtn.UseVisualStyleBackColor = false;
            // 
            // m_automaticUpdateChkBox
            // 
            this.m_automaticUpdateChkBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.m_automaticUpdateChkBox.AutoSize = true;
            this.m_MainTableLayoutPanel.SetColumnSpan(this.m_automaticUpdateChkBox, 3);
            this.m_automaticUpdateChkBox.Location = new System.Drawing.Point(23, 182);
            this.m_automaticUpdateChkBox.Name = "m_automaticUpdateChkBox";
            this.m_automaticUpdateChkBox.Size = new System.Drawing.Size(389, 17);
            this.m_automaticUpdateChkBox.TabIndex = 7;
            this.m_automaticUpdateChkBox.Text = "Automatically check for updates";
            this.m_automaticUpdateChkBox.UseVisualStyleBackColor = true;
            // 
            // m_OthersPanel
            // 
            this.m_OthersPanel.ColumnCount = 2;
            this.m_MainTableLayoutPanel.SetColumnSpan(this.m_OthersPanel, 4);
            this.m_OthersPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 26.33229F));
            this.m_OthersPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 73.66771F));
            this.m_OthersPanel.Controls.Add(this.m_othersLbl, 0, 0);
            this.m_OthersPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_OthersPanel.Location = new System.Drawing.Point(2, 161);
            this.m_OthersPanel.Margin = new System.Windows.Forms.Padding(2, 10, 2, 2);
            this.m_OthersPanel.Name = "m_OthersPanel";
            this.m_OthersPanel.RowCount = 1;
            this.m_OthersPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_OthersPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16F));
            this.m_OthersPanel.Size = new System.Drawing.Size(411, 16);
            this.m_OthersPanel.TabIndex = 6;
            // 
            // m_othersLbl
            // 
            this.m_othersLbl.AutoSize = true;
            this.m_othersLbl.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.m_othersLbl.Location = new System.Drawing.Point(2, 0);
            this.m_othersLbl.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.m_othersLbl.Name = "m_othersLbl";
            this.m_othersLbl.Size = new System.Drawing.Size(44, 13);
            this.m_othersLbl.TabIndex = 0;
            this.m_othersLbl.Text = "Others";
            // 
            // m_serverAddressTxtBox
            // 
            this.m_MainTableLayoutPanel.SetColumnSpan(this.m_serverAddressTxtBox, 2);
            this.m_serverAddressTxtBox.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.m_serverAddressTxtBox.Location = new System.Drawing.Point(23, 117);
            this.m_serverAddressTxtBox.Margin = new System.Windows.Forms.Padding(3, 3, 3, 1);
            this.m_serverAddressTxtBox.Name = "m_serverAddressTxtBox";
            this.m_serverAddressTxtBox.Size = new System.Drawing.Size(333, 20);
            this.m_serverAddressTxtBox.TabIndex = 39;
            // 
            // m_connTabPage
            // 
            this.m_connTabPage.Controls.Add(this.m_connSettingsControl);
            this.m_connTabPage.Location = new System.Drawing.Point(4, 22);
            this.m_connTabPage.Name = "m_connTabPage";
            this.m_connTabPage.Padding = new System.Windows.Forms.Padding(3);
            this.m_connTabPage.Size = new System.Drawing.Size(421, 246);
            this.m_connTabPage.TabIndex = 1;
            this.m_connTabPage.Text = "RALDERIO Server Connection";
            this.m_connTabPage.UseVisualStyleBackColor = true;
            // 
            // m_connSettingsControl
            // 
            this.m_connSettingsControl.ConnectionSettings = null;
            this.m_connSettingsControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_connSettingsControl.Location = new System.Drawing.Point(3, 3);
            this.m_connSettingsControl.MinimumSize = new System.Drawing.Size(382, 240);
            this.m_connSettingsControl.Name = "m_connSettingsControl";
            this.m_connSettingsControl.Size = new System.Drawing.Size(415, 240);
            this.m_connSettingsControl.TabIndex = 0;
            // 
            // SettingsForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.ClientSize = new System.Drawing.Size(439, 313);
            this.Controls.Add(this.m_tabControl);
            this.Controls.Add(this.m_okBtn);
            this.Controls.Add(this.m_cancelBtn);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D;
            this.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SettingsForm";
            this.Padding = new System.Windows.Forms.Padding(20, 20, 20, 35);
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Settings";
            this.Load += new System.EventHandler(this.OnLoad);
            this.m_tabControl.ResumeLayout(false);
            this.m_generalTabPage.ResumeLayout(false);
            this.m_MainTableLayoutPanel.ResumeLayout(false);
            this.m_MainTableLayoutPanel.PerformLayout();
            this.dBufferedTableLayoutPanel2.ResumeLayout(false);
            this.dBufferedTableLayoutPanel2.PerformLayout();
            this.m_LanguageTableLayoutPanel.ResumeLayout(false);
            this.m_LanguageTableLayoutPanel.PerformLayout();
            this.m_LanguagePanel.ResumeLayout(false);
            this.m_LanguagePanel.PerformLayout();
            this.m_OthersPanel.ResumeLayout(false);
            this.m_OthersPanel.PerformLayout();
            this.m_connTabPage.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
