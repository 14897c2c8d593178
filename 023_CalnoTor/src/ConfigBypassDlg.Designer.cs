using System;
using System.ComponentModel;
using CalnoTor;
using System.Reflection;
using System.Windows.Forms;

namespace CalnoTor
{
    public partial class ConfigBypassDlg : Form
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

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {

            this.elementHost2 = new System.Windows.Forms.Integration.ElementHost();
            this.SuspendLayout();
            //
            // elementHost2
            //
            this.elementHost2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.elementHost2.Location = new System.Drawing.Point(0, 0);
            this.elementHost2.Name = "elementHost2";
            this.elementHost2.Size = new System.Drawing.Size(390, 166);
            this.elementHost2.TabIndex = 1;
            this.elementHost2.Text = "elementHost2";
            this.elementHost2.Child = null;
            //
            // ConfigBypassDlg
            //
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(390, 166);
            this.Controls.Add(this.elementHost2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ConfigBypassDlg";
            this.ShowIcon = false;
            this.Text = "ConfigBypassDlg";
            this.ResumeLayout(false);

        }

        #endregion

        public Autodesk.Revit.DB.Document Doc { get; private set; }

        public ConfigBypassDlg(Autodesk.Revit.DB.Document doc)
        {
            InitializeComponent();
            Doc = doc;

            AssemblyName assemblyName = new AssemblyName(System.Reflection.Assembly.GetExecutingAssembly().FullName);
            string versionDesc = " " + assemblyName.Version;
            this.Text = "RALDERIO Revit " + CalnoTor.Properties.Settings.Default.RibbonTabNameBypass + versionDesc;
            elementHost2.Child = new ConfigBypass
                (this);
        }

        private System.Windows.Forms.Integration.ElementHost elementHost2;
    }
}
