namespace ViewTemplate_Add_In.Forms
{
    partial class RenameForm
    {
        /// <summary>
        /// Erforderliche Designervariable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Verwendete Ressourcen bereinigen.
        /// </summary>
        /// <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Vom Windows Form-Designer generierter Code

        /// <summary>
        /// Erforderliche Methode für die Designerunterstützung.
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        private void InitializeComponent()
        {
            tlpBase = new System.Windows.Forms.TableLayoutPanel();
            panelCurrentName = new System.Windows.Forms.Panel();
            lCurrentName = new System.Windows.Forms.Label();
            tbCurrentName = new System.Windows.Forms.TextBox();
            panelNewName = new System.Windows.Forms.Panel();
            lNewName = new System.Windows.Forms.Label();
            tbNewName = new System.Windows.Forms.TextBox();
            panelButtons = new System.Windows.Forms.Panel();
            bRename = new System.Windows.Forms.Button();
            bCancel = new System.Windows.Forms.Button();
            tlpBase.SuspendLayout();
            panelCurrentName.SuspendLayout();
            panelNewName.SuspendLayout();
            panelButtons.SuspendLayout();
            SuspendLayout();
            // 
            // tlpBase
            // 
            tlpBase.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            tlpBase.ColumnCount = 1;
            tlpBase.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            tlpBase.Controls.Add(panelCurrentName, 0, 0);
            tlpBase.Controls.Add(panelNewName, 0, 1);
            tlpBase.Controls.Add(panelButtons, 0, 2);
            tlpBase.Location = new System.Drawing.Point(0, 0);
            tlpBase.Name = "tlpBase";
            tlpBase.RowCount = 3;
            tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32F));
            tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26F));
            tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35F));
            tlpBase.Size = new System.Drawing.Size(274, 101);
            tlpBase.TabIndex = 0;
            // 
            // panelCurrentName
            // 
            panelCurrentName.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            panelCurrentName.Controls.Add(lCurrentName);
            panelCurrentName.Controls.Add(tbCurrentName);
            panelCurrentName.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            panelCurrentName.Location = new System.Drawing.Point(0, 6);
            panelCurrentName.Margin = new System.Windows.Forms.Padding(0, 6, 0, 0);
            panelCurrentName.Name = "panelCurrentName";
            panelCurrentName.Padding = new System.Windows.Forms.Padding(3, 0, 3, 0);
            panelCurrentName.Size = new System.Drawing.Size(274, 26);
            panelCurrentName.TabIndex = 0;
            // 
            // lCurrentName
            // 
            lCurrentName.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left;
            lCurrentName.AutoSize = true;
            lCurrentName.Location = new System.Drawing.Point(6, 6);
            lCurrentName.Name = "lCurrentName";
            lCurrentName.Size = new System.Drawing.Size(82, 13);
            lCurrentName.TabIndex = 0;
            lCurrentName.Text = "Aktueller Name:";
            // 
            // tbCurrentName
            // 
            tbCurrentName.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            tbCurrentName.Location = new System.Drawing.Point(94, 3);
            tbCurrentName.Name = "tbCurrentName";
            tbCurrentName.ReadOnly = true;
            tbCurrentName.Size = new System.Drawing.Size(174, 20);
            tbCurrentName.TabIndex = 1;
            // 
            // panelNewName
            // 
            panelNewName.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            panelNewName.Controls.Add(lNewName);
            panelNewName.Controls.Add(tbNewName);
            panelNewName.Location = new System.Drawing.Point(0, 32);
            panelNewName.Margin = new System.Windows.Forms.Padding(0);
            panelNewName.Name = "panelNewName";
            panelNewName.Padding = new System.Windows.Forms.Padding(3, 0, 3, 0);
            panelNewName.Size = new System.Drawing.Size(274, 26);
            panelNewName.TabIndex = 0;
            // 
            // lNewName
            // 
            lNewName.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left;
            lNewName.AutoSize = true;
            lNewName.Location = new System.Drawing.Point(6, 6);
            lNewName.Name = "lNewName";
            lNewName.Size = new System.Drawing.Size(70, 13);
            lNewName.TabIndex = 0;
            lNewName.Text = "Neuer Name:";
            // 
            // tbNewName
            // 
            tbNewName.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            tbNewName.Location = new System.Drawing.Point(94, 3);
            tbNewName.Name = "tbNewName";
            tbNewName.Size = new System.Drawing.Size(174, 20);
            tbNewName.TabIndex = 2;
            tbNewName.TextChanged += tbNewName_TextChanged;
            // 
            // panelButtons
            // 
            panelButtons.Anchor = System.Windows.Forms.AnchorStyles.Right;
            panelButtons.Controls.Add(bRename);
            panelButtons.Controls.Add(bCancel);
            panelButtons.Location = new System.Drawing.Point(109, 65);
            panelButtons.Name = "panelButtons";
            panelButtons.Size = new System.Drawing.Size(162, 29);
            panelButtons.TabIndex = 0;
            // 
            // bRename
            // 
            bRename.Anchor = System.Windows.Forms.AnchorStyles.Left;
            bRename.Enabled = false;
            bRename.Location = new System.Drawing.Point(3, 3);
            bRename.Name = "bRename";
            bRename.Size = new System.Drawing.Size(75, 23);
            bRename.TabIndex = 4;
            bRename.Text = "Umbennen";
            bRename.UseVisualStyleBackColor = true;
            bRename.Click += bRename_Click;
            // 
            // bCancel
            // 
            bCancel.Anchor = System.Windows.Forms.AnchorStyles.Left;
            bCancel.Location = new System.Drawing.Point(84, 3);
            bCancel.Name = "bCancel";
            bCancel.Size = new System.Drawing.Size(75, 23);
            bCancel.TabIndex = 3;
            bCancel.Text = "Abbrechen";
            bCancel.UseVisualStyleBackColor = true;
            bCancel.Click += bCancel_Click;
            // 
            // RenameForm
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(284, 101);
            Controls.Add(tlpBase);
            MaximizeBox = false;
            MaximumSize = new System.Drawing.Size(700, 140);
            MinimizeBox = false;
            MinimumSize = new System.Drawing.Size(300, 140);
            Name = "RenameForm";
            SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show;
            Text = "Umbenennen";
            tlpBase.ResumeLayout(false);
            panelCurrentName.ResumeLayout(false);
            panelCurrentName.PerformLayout();
            panelNewName.ResumeLayout(false);
            panelNewName.PerformLayout();
            panelButtons.ResumeLayout(false);
            ResumeLayout(false);
        }

        #endregion
        private System.Windows.Forms.TableLayoutPanel tlpBase;
        private System.Windows.Forms.Panel panelButtons;
        private System.Windows.Forms.Button bRename;
        private System.Windows.Forms.Button bCancel;
        private System.Windows.Forms.Label lNewName;
        private System.Windows.Forms.TextBox tbNewName;
        private System.Windows.Forms.Panel panelCurrentName;
        private System.Windows.Forms.Label lCurrentName;
        private System.Windows.Forms.TextBox tbCurrentName;
        private System.Windows.Forms.Panel panelNewName;
    }
}
