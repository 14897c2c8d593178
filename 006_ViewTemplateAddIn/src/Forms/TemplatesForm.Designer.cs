namespace ViewTemplate_Add_In.Forms
{
    partial class TemplatesForm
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
            this.lExternalFile = new System.Windows.Forms.Label();
            this.tbFilePath = new System.Windows.Forms.TextBox();
            this.bBrowse = new System.Windows.Forms.Button();
            this.bClearFile = new System.Windows.Forms.Button();
            this.lReferenceViewTemplate = new System.Windows.Forms.Label();
            this.lbReferenceTemplates = new System.Windows.Forms.ListBox();
            this.lFilters = new System.Windows.Forms.Label();
            this.clbFilters = new System.Windows.Forms.CheckedListBox();
            this.lTargetViewTemplates = new System.Windows.Forms.Label();
            this.clbTargets = new System.Windows.Forms.CheckedListBox();
            this.bImport = new System.Windows.Forms.Button();
            this.bApply = new System.Windows.Forms.Button();
            this.bExit = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // lExternalFile
            // 
            this.lExternalFile.AutoSize = true;
            this.lExternalFile.Location = new System.Drawing.Point(12, 15);
            this.lExternalFile.Name = "lExternalFile";
            this.lExternalFile.Text = "Externe Datei";
            // 
            // tbFilePath
            // 
            this.tbFilePath.Location = new System.Drawing.Point(110, 12);
            this.tbFilePath.Name = "tbFilePath";
            this.tbFilePath.ReadOnly = true;
            this.tbFilePath.Size = new System.Drawing.Size(400, 20);
            // 
            // bBrowse
            // 
            this.bBrowse.Location = new System.Drawing.Point(516, 10);
            this.bBrowse.Name = "bBrowse";
            this.bBrowse.Size = new System.Drawing.Size(80, 23);
            this.bBrowse.Text = "Durchsuchen";
            this.bBrowse.Click += new System.EventHandler(this.bBrowse_Click);
            // 
            // bClearFile
            // 
            this.bClearFile.Enabled = false;
            this.bClearFile.Location = new System.Drawing.Point(602, 10);
            this.bClearFile.Name = "bClearFile";
            this.bClearFile.Size = new System.Drawing.Size(80, 23);
            this.bClearFile.Text = "Entfernen";
            this.bClearFile.Click += new System.EventHandler(this.bClearFile_Click);
            // 
            // lReferenceViewTemplate
            // 
            this.lReferenceViewTemplate.AutoSize = true;
            this.lReferenceViewTemplate.Location = new System.Drawing.Point(12, 45);
            this.lReferenceViewTemplate.Name = "lReferenceViewTemplate";
            this.lReferenceViewTemplate.Text = "Referenz-Ansichtsvorlage";
            // 
            // lbReferenceTemplates
            // 
            this.lbReferenceTemplates.DisplayMember = "Name";
            this.lbReferenceTemplates.Location = new System.Drawing.Point(12, 65);
            this.lbReferenceTemplates.Name = "lbReferenceTemplates";
            this.lbReferenceTemplates.Size = new System.Drawing.Size(220, 290);
            this.lbReferenceTemplates.SelectedIndexChanged += new System.EventHandler(this.lbReferenceTemplates_SelectedIndexChanged);
            // 
            // lFilters
            // 
            this.lFilters.AutoSize = true;
            this.lFilters.Location = new System.Drawing.Point(238, 45);
            this.lFilters.Name = "lFilters";
            this.lFilters.Text = "Filter der Ansichtsvorlage";
            // 
            // clbFilters
            // 
            this.clbFilters.CheckOnClick = true;
            this.clbFilters.DisplayMember = "Name";
            this.clbFilters.Location = new System.Drawing.Point(238, 65);
            this.clbFilters.Name = "clbFilters";
            this.clbFilters.Size = new System.Drawing.Size(220, 290);
            // 
            // lTargetViewTemplates
            // 
            this.lTargetViewTemplates.AutoSize = true;
            this.lTargetViewTemplates.Location = new System.Drawing.Point(464, 45);
            this.lTargetViewTemplates.Name = "lTargetViewTemplates";
            this.lTargetViewTemplates.Text = "Ziel-Ansichtsvorlagen";
            // 
            // clbTargets
            // 
            this.clbTargets.CheckOnClick = true;
            this.clbTargets.DisplayMember = "Name";
            this.clbTargets.Location = new System.Drawing.Point(464, 65);
            this.clbTargets.Name = "clbTargets";
            this.clbTargets.Size = new System.Drawing.Size(218, 290);
            // 
            // bImport
            // 
            this.bImport.Location = new System.Drawing.Point(12, 365);
            this.bImport.Name = "bImport";
            this.bImport.Size = new System.Drawing.Size(220, 23);
            this.bImport.Text = "Ansichtsvorlage importieren";
            this.bImport.Click += new System.EventHandler(this.bImport_Click);
            // 
            // bApply
            // 
            this.bApply.Location = new System.Drawing.Point(464, 365);
            this.bApply.Name = "bApply";
            this.bApply.Size = new System.Drawing.Size(130, 23);
            this.bApply.Text = "Filter anwenden";
            this.bApply.Click += new System.EventHandler(this.bApply_Click);
            // 
            // bExit
            // 
            this.bExit.Location = new System.Drawing.Point(602, 365);
            this.bExit.Name = "bExit";
            this.bExit.Size = new System.Drawing.Size(80, 23);
            this.bExit.Text = "Beenden";
            this.bExit.Click += new System.EventHandler(this.bExit_Click);
            // 
            // TemplatesForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(694, 400);
            this.Controls.AddRange(new System.Windows.Forms.Control[] { this.lExternalFile, this.tbFilePath, this.bBrowse, this.bClearFile,
                this.lReferenceViewTemplate, this.lbReferenceTemplates, this.lFilters, this.clbFilters,
                this.lTargetViewTemplates, this.clbTargets, this.bImport, this.bApply, this.bExit });
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.Name = "TemplatesForm";
            this.Text = "Ansichtsvorlagen";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.TemplatesForm_FormClosed);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Label lExternalFile;
        private System.Windows.Forms.TextBox tbFilePath;
        private System.Windows.Forms.Button bBrowse;
        private System.Windows.Forms.Button bClearFile;
        private System.Windows.Forms.Label lReferenceViewTemplate;
        private System.Windows.Forms.ListBox lbReferenceTemplates;
        private System.Windows.Forms.Label lFilters;
        private System.Windows.Forms.CheckedListBox clbFilters;
        private System.Windows.Forms.Label lTargetViewTemplates;
        private System.Windows.Forms.CheckedListBox clbTargets;
        private System.Windows.Forms.Button bImport;
        private System.Windows.Forms.Button bApply;
        private System.Windows.Forms.Button bExit;
    }
}
