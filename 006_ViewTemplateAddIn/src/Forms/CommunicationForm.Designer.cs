namespace ViewTemplate_Add_In.Forms
{
    partial class CommunicationForm
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.tlpBase = new System.Windows.Forms.TableLayoutPanel();
            this.lText = new System.Windows.Forms.Label();
            this.bAddRename = new System.Windows.Forms.Button();
            this.bReplace = new System.Windows.Forms.Button();
            this.bAddAutoRename = new System.Windows.Forms.Button();
            this.bCancel = new System.Windows.Forms.Button();
            this.tlpBase.SuspendLayout();
            this.SuspendLayout();
            // 
            // tlpBase
            // 
            this.tlpBase.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tlpBase.ColumnCount = 1;
            this.tlpBase.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpBase.Controls.Add(this.lText, 0, 0);
            this.tlpBase.Controls.Add(this.bAddRename, 0, 2);
            this.tlpBase.Controls.Add(this.bReplace, 0, 1);
            this.tlpBase.Controls.Add(this.bAddAutoRename, 0, 3);
            this.tlpBase.Controls.Add(this.bCancel, 0, 4);
            this.tlpBase.Location = new System.Drawing.Point(0, 0);
            this.tlpBase.Name = "tlpBase";
            this.tlpBase.Padding = new System.Windows.Forms.Padding(14, 3, 3, 3);
            this.tlpBase.RowCount = 5;
            this.tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29F));
            this.tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29F));
            this.tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29F));
            this.tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29F));
            this.tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tlpBase.Size = new System.Drawing.Size(317, 171);
            this.tlpBase.TabIndex = 0;
            // 
            // lText
            // 
            this.lText.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.lText.AutoSize = true;
            this.lText.Location = new System.Drawing.Point(17, 21);
            this.lText.Name = "lText";
            this.lText.Padding = new System.Windows.Forms.Padding(6, 0, 0, 0);
            this.lText.Size = new System.Drawing.Size(34, 13);
            this.lText.TabIndex = 0;
            this.lText.Text = "Text";
            // 
            // bAddRename
            // 
            this.bAddRename.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.bAddRename.Location = new System.Drawing.Point(17, 84);
            this.bAddRename.Name = "bAddRename";
            this.bAddRename.Size = new System.Drawing.Size(294, 23);
            this.bAddRename.TabIndex = 2;
            this.bAddRename.Text = "Objekt importieren und umbenennen";
            this.bAddRename.UseVisualStyleBackColor = true;
            this.bAddRename.Click += new System.EventHandler(this.bAddRename_Click);
            // 
            // bReplace
            // 
            this.bReplace.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.bReplace.Location = new System.Drawing.Point(17, 55);
            this.bReplace.Name = "bReplace";
            this.bReplace.Size = new System.Drawing.Size(294, 23);
            this.bReplace.TabIndex = 1;
            this.bReplace.Text = "Objekt ersetzen";
            this.bReplace.UseVisualStyleBackColor = true;
            this.bReplace.Click += new System.EventHandler(this.bReplace_Click);
            // 
            // bAddAutoRename
            // 
            this.bAddAutoRename.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.bAddAutoRename.Location = new System.Drawing.Point(17, 113);
            this.bAddAutoRename.Name = "bAddAutoRename";
            this.bAddAutoRename.Size = new System.Drawing.Size(294, 23);
            this.bAddAutoRename.TabIndex = 3;
            this.bAddAutoRename.Text = "Objekt importieren und automatisch umbenennen";
            this.bAddAutoRename.UseVisualStyleBackColor = true;
            this.bAddAutoRename.Click += new System.EventHandler(this.bAddAutoRename_Click);
            // 
            // bCancel
            // 
            this.bCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.bCancel.Location = new System.Drawing.Point(17, 142);
            this.bCancel.Name = "bCancel";
            this.bCancel.Size = new System.Drawing.Size(294, 23);
            this.bCancel.TabIndex = 4;
            this.bCancel.Text = "Abbrechen";
            this.bCancel.UseVisualStyleBackColor = true;
            this.bCancel.Click += new System.EventHandler(this.bCancel_Click);
            // 
            // CommunicationForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(329, 171);
            this.Controls.Add(this.tlpBase);
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(445, 240);
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(345, 210);
            this.Name = "CommunicationForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show;
            this.Text = "Achtung";
            this.tlpBase.ResumeLayout(false);
            this.tlpBase.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TableLayoutPanel tlpBase;
        private System.Windows.Forms.Button bAddRename;
        private System.Windows.Forms.Button bAddAutoRename;
        private System.Windows.Forms.Button bCancel;
        private System.Windows.Forms.Label lText;
        private System.Windows.Forms.Button bReplace;
    }
}
