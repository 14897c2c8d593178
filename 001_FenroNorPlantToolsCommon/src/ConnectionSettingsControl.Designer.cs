namespace FenroNor.PlantToolsCommon
{
    partial class ConnectionSettingsControl
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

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

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.m_mainTableLayoutPanel = new FenroNor.PlantToolsCommon.DBufferedTableLayoutPanel();
            this.m_useProxyServerCheckBox = new System.Windows.Forms.CheckBox();
            this.m_credentialsTableLayoutPanel = new FenroNor.PlantToolsCommon.DBufferedTableLayoutPanel();
            this.m_customCredentialsRadioBtn = new System.Windows.Forms.RadioButton();
            this.m_windowsCredentialsRadioBtn = new System.Windows.Forms.RadioButton();
            this.m_passwordTextBox = new System.Windows.Forms.TextBox();
            this.m_passwordLabel = new System.Windows.Forms.Label();
            this.m_userLabel = new System.Windows.Forms.Label();
            this.m_userTextBox = new System.Windows.Forms.TextBox();
            this.m_proxtTableLayoutPanel = new FenroNor.PlantToolsCommon.DBufferedTableLayoutPanel();
            this.m_customProxyRadioBtn = new System.Windows.Forms.RadioButton();
            this.m_ieProxySettingsRadioBtn = new System.Windows.Forms.RadioButton();
            this.m_portTextBox = new System.Windows.Forms.TextBox();
            this.m_portLabel = new System.Windows.Forms.Label();
            this.m_serverNameLabel = new System.Windows.Forms.Label();
            this.m_serverNameTextBox = new System.Windows.Forms.TextBox();
            this.m_mainTableLayoutPanel.SuspendLayout();
            this.m_credentialsTableLayoutPanel.SuspendLayout();
            this.m_proxtTableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // m_mainTableLayoutPanel
            // 
            this.m_mainTableLayoutPanel.AutoSize = true;
            this.m_mainTableLayoutPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.m_mainTableLayoutPanel.ColumnCount = 4;
            this.m_mainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 10F));
            this.m_mainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.m_mainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.m_mainTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.m_mainTableLayoutPanel.Controls.Add(this.m_useProxyServerCheckBox, 1, 1);
            this.m_mainTableLayoutPanel.Controls.Add(this.m_credentialsTableLayoutPanel, 2, 3);
            this.m_mainTableLayoutPanel.Controls.Add(this.m_proxtTableLayoutPanel, 2, 2);
            this.m_mainTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_mainTableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.m_mainTableLayoutPanel.Name = "m_mainTableLayoutPanel";
            this.m_mainTableLayoutPanel.RowCount = 5;
            this.m_mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5F));
            this.m_mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_mainTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_mainTableLayoutPanel.Size = new System.Drawing.Size(388, 240);
            this.m_mainTableLayoutPanel.TabIndex = 1;
            // 
            // m_useProxyServerCheckBox
            // 
            this.m_useProxyServerCheckBox.AutoSize = true;
            this.m_mainTableLayoutPanel.SetColumnSpan(this.m_useProxyServerCheckBox, 2);
            this.m_useProxyServerCheckBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_useProxyServerCheckBox.Location = new System.Drawing.Point(13, 8);
            this.m_useProxyServerCheckBox.Name = "m_useProxyServerCheckBox";
            this.m_useProxyServerCheckBox.Size = new System.Drawing.Size(352, 17);
            this.m_useProxyServerCheckBox.TabIndex = 0;
            this.m_useProxyServerCheckBox.Text = "Use proxy server";
            this.m_useProxyServerCheckBox.UseVisualStyleBackColor = true;
            this.m_useProxyServerCheckBox.CheckedChanged += new System.EventHandler(this.OnUseProxyServerCheckBox_CheckedChanged);
            // 
            // m_credentialsTableLayoutPanel
            // 
            this.m_credentialsTableLayoutPanel.AutoSize = true;
            this.m_credentialsTableLayoutPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.m_credentialsTableLayoutPanel.BackColor = System.Drawing.Color.Transparent;
            this.m_credentialsTableLayoutPanel.ColumnCount = 3;
            this.m_credentialsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.m_credentialsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.m_credentialsTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.m_credentialsTableLayoutPanel.Controls.Add(this.m_passwordTextBox, 2, 3);
            this.m_credentialsTableLayoutPanel.Controls.Add(this.m_passwordLabel, 2, 2);
            this.m_credentialsTableLayoutPanel.Controls.Add(this.m_windowsCredentialsRadioBtn, 0, 0);
            this.m_credentialsTableLayoutPanel.Controls.Add(this.m_customCredentialsRadioBtn, 0, 1);
            this.m_credentialsTableLayoutPanel.Controls.Add(this.m_userLabel, 1, 2);
            this.m_credentialsTableLayoutPanel.Controls.Add(this.m_userTextBox, 1, 3);
            this.m_credentialsTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_credentialsTableLayoutPanel.Location = new System.Drawing.Point(33, 129);
            this.m_credentialsTableLayoutPanel.Name = "m_credentialsTableLayoutPanel";
            this.m_credentialsTableLayoutPanel.RowCount = 4;
            this.m_credentialsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_credentialsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_credentialsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_credentialsTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_credentialsTableLayoutPanel.Size = new System.Drawing.Size(332, 92);
            this.m_credentialsTableLayoutPanel.TabIndex = 7;
            // 
            // m_customCredentialsRadioBtn
            // 
            this.m_customCredentialsRadioBtn.AutoSize = true;
            this.m_credentialsTableLayoutPanel.SetColumnSpan(this.m_customCredentialsRadioBtn, 3);
            this.m_customCredentialsRadioBtn.Location = new System.Drawing.Point(3, 26);
            this.m_customCredentialsRadioBtn.Name = "m_customCredentialsRadioBtn";
            this.m_customCredentialsRadioBtn.Size = new System.Drawing.Size(143, 17);
            this.m_customCredentialsRadioBtn.TabIndex = 1;
            this.m_customCredentialsRadioBtn.TabStop = true;
            this.m_customCredentialsRadioBtn.Text = "Use following credentials";
            this.m_customCredentialsRadioBtn.UseVisualStyleBackColor = true;
            this.m_customCredentialsRadioBtn.CheckedChanged += new System.EventHandler(this.OnCustomCredentialsRadioBtn_CheckedChanged);
            // 
            // m_windowsCredentialsRadioBtn
            // 
            this.m_windowsCredentialsRadioBtn.AutoSize = true;
            this.m_credentialsTableLayoutPanel.SetColumnSpan(this.m_windowsCredentialsRadioBtn, 3);
            this.m_windowsCredentialsRadioBtn.Location = new System.Drawing.Point(3, 3);
            this.m_windowsCredentialsRadioBtn.Name = "m_windowsCredentialsRadioBtn";
            this.m_windowsCredentialsRadioBtn.Size = new System.Drawing.Size(142, 17);
            this.m_windowsCredentialsRadioBtn.TabIndex = 0;
            this.m_windowsCredentialsRadioBtn.TabStop = true;
            this.m_windowsCredentialsRadioBtn.Text = "Use windows credentials";
            this.m_windowsCredentialsRadioBtn.UseVisualStyleBackColor = true;
            this.m_windowsCredentialsRadioBtn.CheckedChanged += new System.EventHandler(this.OnWindowsCredentialsRadioBtn_CheckedChanged);
            // 
            // m_passwordTextBox
            // 
            this.m_passwordTextBox.Location = new System.Drawing.Point(198, 68);
            this.m_passwordTextBox.Name = "m_passwordTextBox";
            this.m_passwordTextBox.Size = new System.Drawing.Size(131, 21);
            this.m_passwordTextBox.TabIndex = 4;
            this.m_passwordTextBox.UseSystemPasswordChar = true;
            this.m_passwordTextBox.Leave += new System.EventHandler(this.OnPasswordTextBox_Leave);
            // 
            // m_passwordLabel
            // 
            this.m_passwordLabel.AutoSize = true;
            this.m_passwordLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_passwordLabel.Location = new System.Drawing.Point(198, 49);
            this.m_passwordLabel.Margin = new System.Windows.Forms.Padding(3);
            this.m_passwordLabel.Name = "m_passwordLabel";
            this.m_passwordLabel.Size = new System.Drawing.Size(131, 13);
            this.m_passwordLabel.TabIndex = 5;
            this.m_passwordLabel.Text = "Password";
            // 
            // m_userLabel
            // 
            this.m_userLabel.AutoSize = true;
            this.m_userLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_userLabel.Location = new System.Drawing.Point(23, 49);
            this.m_userLabel.Margin = new System.Windows.Forms.Padding(3);
            this.m_userLabel.Name = "m_userLabel";
            this.m_userLabel.Size = new System.Drawing.Size(169, 13);
            this.m_userLabel.TabIndex = 3;
            this.m_userLabel.Text = "User";
            // 
            // m_userTextBox
            // 
            this.m_userTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_userTextBox.Location = new System.Drawing.Point(23, 68);
            this.m_userTextBox.Name = "m_userTextBox";
            this.m_userTextBox.Size = new System.Drawing.Size(169, 21);
            this.m_userTextBox.TabIndex = 2;
            this.m_userTextBox.Leave += new System.EventHandler(this.OnUserTextBox_Leave);
            // 
            // m_proxtTableLayoutPanel
            // 
            this.m_proxtTableLayoutPanel.AutoSize = true;
            this.m_proxtTableLayoutPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.m_proxtTableLayoutPanel.BackColor = System.Drawing.Color.Transparent;
            this.m_proxtTableLayoutPanel.ColumnCount = 3;
            this.m_proxtTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.m_proxtTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.m_proxtTableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.m_proxtTableLayoutPanel.Controls.Add(this.m_portTextBox, 2, 3);
            this.m_proxtTableLayoutPanel.Controls.Add(this.m_portLabel, 2, 2);
            this.m_proxtTableLayoutPanel.Controls.Add(this.m_ieProxySettingsRadioBtn, 0, 0);
            this.m_proxtTableLayoutPanel.Controls.Add(this.m_serverNameLabel, 1, 2);
            this.m_proxtTableLayoutPanel.Controls.Add(this.m_serverNameTextBox, 1, 3);
            this.m_proxtTableLayoutPanel.Controls.Add(this.m_customProxyRadioBtn, 0, 1);
            this.m_proxtTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_proxtTableLayoutPanel.Location = new System.Drawing.Point(33, 31);
            this.m_proxtTableLayoutPanel.Name = "m_proxtTableLayoutPanel";
            this.m_proxtTableLayoutPanel.RowCount = 4;
            this.m_proxtTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_proxtTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_proxtTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_proxtTableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_proxtTableLayoutPanel.Size = new System.Drawing.Size(332, 92);
            this.m_proxtTableLayoutPanel.TabIndex = 6;
            // 
            // m_customProxyRadioBtn
            // 
            this.m_customProxyRadioBtn.AutoSize = true;
            this.m_proxtTableLayoutPanel.SetColumnSpan(this.m_customProxyRadioBtn, 3);
            this.m_customProxyRadioBtn.Location = new System.Drawing.Point(3, 26);
            this.m_customProxyRadioBtn.Name = "m_customProxyRadioBtn";
            this.m_customProxyRadioBtn.Size = new System.Drawing.Size(119, 17);
            this.m_customProxyRadioBtn.TabIndex = 1;
            this.m_customProxyRadioBtn.TabStop = true;
            this.m_customProxyRadioBtn.Text = "Use following proxy";
            this.m_customProxyRadioBtn.UseVisualStyleBackColor = true;
            this.m_customProxyRadioBtn.CheckedChanged += new System.EventHandler(this.OnCustomProxyRadioBtn_CheckedChanged);
            // 
            // m_ieProxySettingsRadioBtn
            // 
            this.m_ieProxySettingsRadioBtn.AutoSize = true;
            this.m_proxtTableLayoutPanel.SetColumnSpan(this.m_ieProxySettingsRadioBtn, 3);
            this.m_ieProxySettingsRadioBtn.Location = new System.Drawing.Point(3, 3);
            this.m_ieProxySettingsRadioBtn.Name = "m_ieProxySettingsRadioBtn";
            this.m_ieProxySettingsRadioBtn.Size = new System.Drawing.Size(226, 17);
            this.m_ieProxySettingsRadioBtn.TabIndex = 0;
            this.m_ieProxySettingsRadioBtn.TabStop = true;
            this.m_ieProxySettingsRadioBtn.Text = "Use proxy settings from Internet Explorer";
            this.m_ieProxySettingsRadioBtn.UseVisualStyleBackColor = true;
            this.m_ieProxySettingsRadioBtn.CheckedChanged += new System.EventHandler(this.OnIEProxySettingsRadioBtn_CheckedChanged);
            // 
            // m_portTextBox
            // 
            this.m_portTextBox.Location = new System.Drawing.Point(232, 68);
            this.m_portTextBox.Name = "m_portTextBox";
            this.m_portTextBox.Size = new System.Drawing.Size(97, 21);
            this.m_portTextBox.TabIndex = 3;
            this.m_portTextBox.Leave += new System.EventHandler(this.OnPortTextBox_Leave);
            // 
            // m_portLabel
            // 
            this.m_portLabel.AutoSize = true;
            this.m_portLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_portLabel.Location = new System.Drawing.Point(232, 49);
            this.m_portLabel.Margin = new System.Windows.Forms.Padding(3);
            this.m_portLabel.Name = "m_portLabel";
            this.m_portLabel.Size = new System.Drawing.Size(97, 13);
            this.m_portLabel.TabIndex = 5;
            this.m_portLabel.Text = "Port";
            // 
            // m_serverNameLabel
            // 
            this.m_serverNameLabel.AutoSize = true;
            this.m_serverNameLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_serverNameLabel.Location = new System.Drawing.Point(23, 49);
            this.m_serverNameLabel.Margin = new System.Windows.Forms.Padding(3);
            this.m_serverNameLabel.Name = "m_serverNameLabel";
            this.m_serverNameLabel.Size = new System.Drawing.Size(203, 13);
            this.m_serverNameLabel.TabIndex = 4;
            this.m_serverNameLabel.Text = "Server name";
            // 
            // m_serverNameTextBox
            // 
            this.m_serverNameTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_serverNameTextBox.Location = new System.Drawing.Point(23, 68);
            this.m_serverNameTextBox.Name = "m_serverNameTextBox";
            this.m_serverNameTextBox.Size = new System.Drawing.Size(203, 21);
            this.m_serverNameTextBox.TabIndex = 2;
            this.m_serverNameTextBox.Leave += new System.EventHandler(this.OnServerNameTextBox_Leave);
            // 
            // ConnectionSettingsControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Controls.Add(this.m_mainTableLayoutPanel);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.MinimumSize = new System.Drawing.Size(382, 240);
            this.Name = "ConnectionSettingsControl";
            this.Size = new System.Drawing.Size(388, 240);
            this.m_mainTableLayoutPanel.ResumeLayout(false);
            this.m_mainTableLayoutPanel.PerformLayout();
            this.m_credentialsTableLayoutPanel.ResumeLayout(false);
            this.m_credentialsTableLayoutPanel.PerformLayout();
            this.m_proxtTableLayoutPanel.ResumeLayout(false);
            this.m_proxtTableLayoutPanel.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.CheckBox m_useProxyServerCheckBox;
        private DBufferedTableLayoutPanel m_mainTableLayoutPanel;
        private System.Windows.Forms.TextBox m_portTextBox;
        private System.Windows.Forms.TextBox m_serverNameTextBox;
        private System.Windows.Forms.RadioButton m_customProxyRadioBtn;
        private System.Windows.Forms.RadioButton m_ieProxySettingsRadioBtn;
        private System.Windows.Forms.Label m_portLabel;
        private System.Windows.Forms.Label m_serverNameLabel;
        private System.Windows.Forms.TextBox m_passwordTextBox;
        private System.Windows.Forms.Label m_userLabel;
        private System.Windows.Forms.TextBox m_userTextBox;
        private System.Windows.Forms.RadioButton m_customCredentialsRadioBtn;
        private System.Windows.Forms.RadioButton m_windowsCredentialsRadioBtn;
        private System.Windows.Forms.Label m_passwordLabel;
        private DBufferedTableLayoutPanel m_proxtTableLayoutPanel;
        private DBufferedTableLayoutPanel m_credentialsTableLayoutPanel;
    }
}
