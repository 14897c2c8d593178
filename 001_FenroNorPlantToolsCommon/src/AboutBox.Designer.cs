namespace FenroNor.PlantToolsCommon
{
    partial class AboutBox
    {
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.TableLayoutPanel m_tableLayoutPanel;
        private System.Windows.Forms.PictureBox m_logoPicBox;
        private System.Windows.Forms.Label m_productNameLbl;
        private System.Windows.Forms.Label m_versionLbl;
        private System.Windows.Forms.TextBox m_descriptionTxtBox;
        private System.Windows.Forms.Button m_OkBtn;
        private System.Windows.Forms.Label m_copyrightLbl;
        private System.Windows.Forms.Label m_expirationDateLbl;
        private System.Windows.Forms.Label m_rentalPeriodLbl;
        private System.Windows.Forms.TextBox m_serialNumberLbl;
        private System.Windows.Forms.Label m_borrowedPeriodLbl;
        private System.Windows.Forms.Label _supportedVersionsLbl;

        private void InitializeComponent()
        {
            this.m_tableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.m_rentalPeriodLbl = new System.Windows.Forms.Label();
            this.m_versionLbl = new System.Windows.Forms.Label();
            this.m_OkBtn = new System.Windows.Forms.Button();
            this.m_copyrightLbl = new System.Windows.Forms.Label();
            this.m_productNameLbl = new System.Windows.Forms.Label();
            this.m_descriptionTxtBox = new System.Windows.Forms.TextBox();
            this.m_expirationDateLbl = new System.Windows.Forms.Label();
            this.m_logoPicBox = new System.Windows.Forms.PictureBox();
            this.m_serialNumberLbl = new System.Windows.Forms.TextBox();
            this.m_borrowedPeriodLbl = new System.Windows.Forms.Label();
            this._supportedVersionsLbl = new System.Windows.Forms.Label();
            this.m_tableLayoutPanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.m_logoPicBox)).BeginInit();
            this.SuspendLayout();
            // 
            // m_tableLayoutPanel
            // 
            this.m_tableLayoutPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.m_tableLayoutPanel.BackColor = System.Drawing.SystemColors.Control;
            this.m_tableLayoutPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.m_tableLayoutPanel.ColumnCount = 3;
            this.m_tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 35F));
            this.m_tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.m_tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 35F));
            this.m_tableLayoutPanel.Controls.Add(this._supportedVersionsLbl, 1, 10);
            this.m_tableLayoutPanel.Controls.Add(this.m_rentalPeriodLbl, 1, 8);
            this.m_tableLayoutPanel.Controls.Add(this.m_versionLbl, 1, 4);
            this.m_tableLayoutPanel.Controls.Add(this.m_OkBtn, 1, 12);
            this.m_tableLayoutPanel.Controls.Add(this.m_copyrightLbl, 1, 5);
            this.m_tableLayoutPanel.Controls.Add(this.m_productNameLbl, 1, 3);
            this.m_tableLayoutPanel.Controls.Add(this.m_descriptionTxtBox, 1, 11);
            this.m_tableLayoutPanel.Controls.Add(this.m_expirationDateLbl, 1, 7);
            this.m_tableLayoutPanel.Controls.Add(this.m_logoPicBox, 1, 1);
            this.m_tableLayoutPanel.Controls.Add(this.m_serialNumberLbl, 1, 6);
            this.m_tableLayoutPanel.Controls.Add(this.m_borrowedPeriodLbl, 1, 9);
            this.m_tableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_tableLayoutPanel.Location = new System.Drawing.Point(0, 0);
            this.m_tableLayoutPanel.Margin = new System.Windows.Forms.Padding(0);
            this.m_tableLayoutPanel.Name = "m_tableLayoutPanel";
            this.m_tableLayoutPanel.RowCount = 14;
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10F));
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.m_tableLayoutPanel.Size = new System.Drawing.Size(355, 380);
            this.m_tableLayoutPanel.TabIndex = 0;
            // 
            // m_rentalPeriodLbl
            // 
            this.m_rentalPeriodLbl.BackColor = System.Drawing.Color.Transparent;
            this.m_rentalPeriodLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_rentalPeriodLbl.Location = new System.Drawing.Point(38, 211);
            this.m_rentalPeriodLbl.Name = "m_rentalPeriodLbl";
            this.m_rentalPeriodLbl.Size = new System.Drawing.Size(279, 17);
            this.m_rentalPeriodLbl.TabIndex = 26;
            this.m_rentalPeriodLbl.Text = "Rental period";
            this.m_rentalPeriodLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // m_versionLbl
            // 
            this.m_versionLbl.BackColor = System.Drawing.Color.Transparent;
            this.m_versionLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_versionLbl.Location = new System.Drawing.Point(38, 143);
            this.m_versionLbl.MaximumSize = new System.Drawing.Size(0, 17);
            this.m_versionLbl.Name = "m_versionLbl";
            this.m_versionLbl.Size = new System.Drawing.Size(279, 17);
            this.m_versionLbl.TabIndex = 0;
            this.m_versionLbl.Text = "Version";
            this.m_versionLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // m_OkBtn
            // 
            this.m_OkBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.m_OkBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.m_OkBtn.Location = new System.Drawing.Point(242, 335);
            this.m_OkBtn.Margin = new System.Windows.Forms.Padding(3, 3, 3, 0);
            this.m_OkBtn.Name = "m_OkBtn";
            this.m_OkBtn.Size = new System.Drawing.Size(75, 25);
            this.m_OkBtn.TabIndex = 0;
            this.m_OkBtn.Text = "&OK";
            // 
            // m_copyrightLbl
            // 
            this.m_copyrightLbl.BackColor = System.Drawing.Color.Transparent;
            this.m_copyrightLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_copyrightLbl.Location = new System.Drawing.Point(38, 160);
            this.m_copyrightLbl.MaximumSize = new System.Drawing.Size(0, 17);
            this.m_copyrightLbl.Name = "m_copyrightLbl";
            this.m_copyrightLbl.Size = new System.Drawing.Size(279, 17);
            this.m_copyrightLbl.TabIndex = 21;
            this.m_copyrightLbl.Text = "Copyright";
            this.m_copyrightLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // m_productNameLbl
            // 
            this.m_productNameLbl.BackColor = System.Drawing.Color.Transparent;
            this.m_productNameLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_productNameLbl.Location = new System.Drawing.Point(38, 126);
            this.m_productNameLbl.MaximumSize = new System.Drawing.Size(0, 17);
            this.m_productNameLbl.Name = "m_productNameLbl";
            this.m_productNameLbl.Size = new System.Drawing.Size(279, 17);
            this.m_productNameLbl.TabIndex = 19;
            this.m_productNameLbl.Text = "Product Name";
            this.m_productNameLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // m_descriptionTxtBox
            // 
            this.m_descriptionTxtBox.BackColor = System.Drawing.Color.White;
            this.m_descriptionTxtBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_descriptionTxtBox.Location = new System.Drawing.Point(38, 265);
            this.m_descriptionTxtBox.Multiline = true;
            this.m_descriptionTxtBox.Name = "m_descriptionTxtBox";
            this.m_descriptionTxtBox.ReadOnly = true;
            this.m_descriptionTxtBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.m_descriptionTxtBox.Size = new System.Drawing.Size(279, 64);
            this.m_descriptionTxtBox.TabIndex = 23;
            this.m_descriptionTxtBox.TabStop = false;
            this.m_descriptionTxtBox.Text = "Description";
            // 
            // m_expirationDateLbl
            // 
            this.m_expirationDateLbl.BackColor = System.Drawing.Color.Transparent;
            this.m_expirationDateLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_expirationDateLbl.Location = new System.Drawing.Point(38, 194);
            this.m_expirationDateLbl.Name = "m_expirationDateLbl";
            this.m_expirationDateLbl.Size = new System.Drawing.Size(279, 17);
            this.m_expirationDateLbl.TabIndex = 25;
            this.m_expirationDateLbl.Text = "Expiration Date";
            this.m_expirationDateLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // m_logoPicBox
            // 
            this.m_logoPicBox.BackColor = System.Drawing.Color.Transparent;
            this.m_logoPicBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_logoPicBox.Location = new System.Drawing.Point(38, 10);
            this.m_logoPicBox.Margin = new System.Windows.Forms.Padding(3, 0, 3, 0);
            this.m_logoPicBox.Name = "m_logoPicBox";
            this.m_logoPicBox.Size = new System.Drawing.Size(279, 96);
            this.m_logoPicBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.m_logoPicBox.TabIndex = 12;
            this.m_logoPicBox.TabStop = false;
            // 
            // m_serialNumberLbl
            // 
            this.m_serialNumberLbl.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.m_serialNumberLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_serialNumberLbl.Location = new System.Drawing.Point(41, 180);
            this.m_serialNumberLbl.Margin = new System.Windows.Forms.Padding(6, 3, 3, 0);
            this.m_serialNumberLbl.Multiline = true;
            this.m_serialNumberLbl.Name = "m_serialNumberLbl";
            this.m_serialNumberLbl.ReadOnly = true;
            this.m_serialNumberLbl.Size = new System.Drawing.Size(276, 14);
            this.m_serialNumberLbl.TabIndex = 29;
            this.m_serialNumberLbl.TabStop = false;
            this.m_serialNumberLbl.Text = "Serial number";
            this.m_serialNumberLbl.TextChanged += new System.EventHandler(this.OnSerialNumberLbl_TextChanged);
            // 
            // m_borrowedPeriodLbl
            // 
            this.m_borrowedPeriodLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_borrowedPeriodLbl.Location = new System.Drawing.Point(38, 228);
            this.m_borrowedPeriodLbl.MaximumSize = new System.Drawing.Size(0, 17);
            this.m_borrowedPeriodLbl.Name = "m_borrowedPeriodLbl";
            this.m_borrowedPeriodLbl.Size = new System.Drawing.Size(279, 17);
            this.m_borrowedPeriodLbl.TabIndex = 30;
            this.m_borrowedPeriodLbl.Text = "Borrowed period:";
            this.m_borrowedPeriodLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // _supportedVersionsLbl
            // 
            this._supportedVersionsLbl.Dock = System.Windows.Forms.DockStyle.Fill;
            this._supportedVersionsLbl.Location = new System.Drawing.Point(38, 245);
            this._supportedVersionsLbl.MaximumSize = new System.Drawing.Size(0, 17);
            this._supportedVersionsLbl.Name = "_supportedVersionsLbl";
            this._supportedVersionsLbl.Size = new System.Drawing.Size(279, 17);
            this._supportedVersionsLbl.TabIndex = 31;
            this._supportedVersionsLbl.Text = "Supported versions:";
            this._supportedVersionsLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // AboutBox
            // 
            this.AcceptButton = this.m_OkBtn;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.ClientSize = new System.Drawing.Size(355, 380);
            this.Controls.Add(this.m_tableLayoutPanel);
            this.DoubleBuffered = true;
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AboutBox";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "AboutBox";
            this.m_tableLayoutPanel.ResumeLayout(false);
            this.m_tableLayoutPanel.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.m_logoPicBox)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
