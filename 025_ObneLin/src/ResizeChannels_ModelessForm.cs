/*
 * A modeless dialog that lets the user fetch a list of nominal diameters and ask Revit to resize
 * using a chosen one. Each button click builds an ExchangeRequest, stores it in the shared
 * RequestHandler through MakeRequest and raises the ExternalEvent, so Revit later calls the
 * handler on its own thread. The controls stay disabled until App.WakeFormUp calls WakeUp. Closing
 * the form disposes the event and drops the handler, so later MakeRequest calls post nothing.
 */
using System;
using System.Windows.Forms;

namespace ObneLin {
    public class ResizeChannels_ModelessForm : System.Windows.Forms.Form {
        #region declarations on Form
        private System.Windows.Forms.Button button_Exit;
        private System.Windows.Forms.Button button_resizeChannels;
        private System.Windows.Forms.GroupBox groupBox_Luft;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel_Luft;
        private System.Windows.Forms.Label label_LuftKanalSlaenge;
        private System.Windows.Forms.ComboBox m_comboBox_DN;
        /// <summary>
        /// Assigned only in ModelessForm_Load, so it is null until a form has loaded; other code
        /// reaches the combo box through it.
        /// </summary>
        public static System.Windows.Forms.ComboBox ComboBox_DN { get; private set; }
        private System.Windows.Forms.Button button_GetList;

        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(ResizeChannels_ModelessForm));

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

        private Autodesk.Revit.UI.UIApplication m_uiapp;
        private RequestHandler m_Handler;
        /// <summary>
        /// When raised, makes Revit call m_Handler.Execute in a valid API context; this form
        /// disposes it on close.
        /// </summary>
        private Autodesk.Revit.UI.ExternalEvent m_ExEvent;






        #endregion







        /// <summary>
        /// The event must have been created for this same handler, as App.ShowForm does; otherwise
        /// raising it would run a different handler's queue.
        /// </summary>
        public ResizeChannels_ModelessForm(Autodesk.Revit.UI.UIApplication uiapp, Autodesk.Revit.UI.ExternalEvent exEvent, RequestHandler handler) {
            InitializeComponent();

            // Resource texts replace the designer defaults, so InitializeComponent has to run
            // first.
            this.groupBox_Luft.Text = Resources.VelvaTro.GroupBox_Luft;
            this.label_LuftKanalSlaenge.Text = Resources.VelvaTro.LuftKanalSlaenge;
            this.button_GetList.Text = Resources.VelvaTro.GetList;
            this.button_resizeChannels.Text = Resources.VelvaTro.ResizeChannels;
            this.button_Exit.Text = Resources.VelvaTro.Exit;

            m_uiapp = uiapp;
            m_Handler = handler;
            m_ExEvent = exEvent;
        }

        private void ModelessForm_Load(object sender, System.EventArgs e) {
           ComboBox_DN = m_comboBox_DN;
        }

        protected override void OnFormClosed(FormClosedEventArgs e) {
            // After this, MakeRequest sees a null handler and does nothing, so no request can be
            // raised on the disposed event.
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;

            m_comboBox_DN.DataSource = null;

            base.OnFormClosed(e);
        }
        /// <summary>
        /// Toggles every top-level control, and disabling the group box also disables its children;
        /// when disabling, Exit is turned back on so the form can be closed while a request is
        /// pending.
        /// </summary>
        private void EnableCommands(bool status) {
            foreach (System.Windows.Forms.Control ctrl in this.Controls) {
                ctrl.Enabled = status;
            }
            if (!status) {
                button_Exit.Enabled = true;
            }
        }

        /// <summary>
        /// The request is stored before Raise so that Execute finds it, and the form then disables
        /// itself until the handler's finally wakes it.
        /// </summary>
        public void MakeRequest(ExchangeRequest request) {
            if (null != m_Handler) {
                m_Handler.Request.MakeXRequest(request);
                m_ExEvent.Raise();
                DozeOff();
            }
        }



        private void DozeOff() {
            EnableCommands(false);
        }
        public void WakeUp() {
            EnableCommands(true);
        }
        #region Form Eventhandlers

        private void btnExit_Click(object sender, EventArgs e) {
            Close();
        }
        private void ModelessForm_Activated(object sender, EventArgs e) {

            try {

            }
            finally {
                // Full opacity while focused; Deactivate dims the form to 0.85, and the designer
                // starts it at 0.75.
                this.Opacity = 1.00;

            }
        }

        private void ModelessForm_Deactivate(object sender, EventArgs e) {
            try {

                this.Opacity = 0.85;

            }
            catch (Exception ex) {
                log.Error("Error: ", ex);
            }
        }
        private void textBox_LuftKanalSlaenge_Leave(object sender, EventArgs e) {

        }

        private void checkBox_LuftKanal_CheckedChanged(object sender, EventArgs e) {
            
        }

        private void button_resizeChannels_Click(object sender, EventArgs e) {
            try
            {

                ExchangeRequest req = new ExchangeRequest();
                req.ReqId = RequestId.ResizeChannels;
                // The selected item's text must parse as a double under the current culture.
                // Without a selection, SelectedItem is null and ToString throws, so the catch logs
                // the error and no request is sent.
                req.DnValue = Convert.ToDouble(m_comboBox_DN.SelectedItem.ToString());

                MakeRequest(req);


            } catch (Exception ex) {
                log.Error("Error: ", ex);
            }

        }

        /// <summary>
        /// Click handler of button_GetList, wired in InitializeComponent.
        /// </summary>
        private void button1_Click(object sender, EventArgs e) {

            try
            {
                ExchangeRequest req = new ExchangeRequest();
                req.ReqId = RequestId.GetDNlist;

                // Unbinding first empties the combo box while the new list is requested.
                m_comboBox_DN.DataSource = null;


                MakeRequest(req);



            } catch (Exception ex) {
                log.Error("Error: ", ex);
            }
        }

        #endregion

        #region Windows Form Designer generated code

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region InitComponent


        /// <summary>
        /// Because AcceptButton is Exit, pressing Enter closes the form.
        /// </summary>
        private void InitializeComponent() {
            this.button_Exit = new System.Windows.Forms.Button();
            this.button_resizeChannels = new System.Windows.Forms.Button();
            this.groupBox_Luft = new System.Windows.Forms.GroupBox();
            this.tableLayoutPanel_Luft = new System.Windows.Forms.TableLayoutPanel();
            this.label_LuftKanalSlaenge = new System.Windows.Forms.Label();
            this.m_comboBox_DN = new System.Windows.Forms.ComboBox();
            this.button_GetList = new System.Windows.Forms.Button();
            this.groupBox_Luft.SuspendLayout();
            this.tableLayoutPanel_Luft.SuspendLayout();
            this.SuspendLayout();
            // 
            // button_Exit
            // 
            this.button_Exit.Location = new System.Drawing.Point(238, 53);
            this.button_Exit.Name = "button_Exit";
            this.button_Exit.Size = new System.Drawing.Size(77, 23);
            this.button_Exit.TabIndex = 0;
            this.button_Exit.Text = "Exit";
            this.button_Exit.UseVisualStyleBackColor = true;
            this.button_Exit.Click += new System.EventHandler(this.btnExit_Click);
            // 
            // button_resizeChannels
            // 
            this.button_resizeChannels.Location = new System.Drawing.Point(138, 53);
            this.button_resizeChannels.Name = "button_resizeChannels";
            this.button_resizeChannels.Size = new System.Drawing.Size(94, 23);
            this.button_resizeChannels.TabIndex = 10;
            this.button_resizeChannels.Text = "resize Channels";
            this.button_resizeChannels.UseVisualStyleBackColor = true;
            this.button_resizeChannels.Click += new System.EventHandler(this.button_resizeChannels_Click);
            // 
            // groupBox_Luft
            // 
            this.groupBox_Luft.Controls.Add(this.tableLayoutPanel_Luft);
            this.groupBox_Luft.Dock = System.Windows.Forms.DockStyle.Top;
            this.groupBox_Luft.Location = new System.Drawing.Point(0, 0);
            this.groupBox_Luft.Name = "groupBox_Luft";
            this.groupBox_Luft.Padding = new System.Windows.Forms.Padding(3, 3, 6, 3);
            this.groupBox_Luft.Size = new System.Drawing.Size(324, 47);
            this.groupBox_Luft.TabIndex = 13;
            this.groupBox_Luft.TabStop = false;
            this.groupBox_Luft.Text = "Rohr";
            // 
            // tableLayoutPanel_Luft
            // 
            this.tableLayoutPanel_Luft.ColumnCount = 3;
            this.tableLayoutPanel_Luft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.6174F));
            this.tableLayoutPanel_Luft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 38.13268F));
            this.tableLayoutPanel_Luft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 28.24992F));
            this.tableLayoutPanel_Luft.Controls.Add(this.label_LuftKanalSlaenge, 0, 0);
            this.tableLayoutPanel_Luft.Controls.Add(this.m_comboBox_DN, 1, 0);
            this.tableLayoutPanel_Luft.Controls.Add(this.button_GetList, 2, 0);
            this.tableLayoutPanel_Luft.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel_Luft.Location = new System.Drawing.Point(3, 16);
            this.tableLayoutPanel_Luft.Name = "tableLayoutPanel_Luft";
            this.tableLayoutPanel_Luft.RowCount = 1;
            this.tableLayoutPanel_Luft.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel_Luft.Size = new System.Drawing.Size(315, 28);
            this.tableLayoutPanel_Luft.TabIndex = 0;
            // 
            // label_LuftKanalSlaenge
            // 
            this.label_LuftKanalSlaenge.AutoSize = true;
            this.label_LuftKanalSlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label_LuftKanalSlaenge.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_LuftKanalSlaenge.Location = new System.Drawing.Point(3, 0);
            this.label_LuftKanalSlaenge.Name = "label_LuftKanalSlaenge";
            this.label_LuftKanalSlaenge.Size = new System.Drawing.Size(99, 28);
            this.label_LuftKanalSlaenge.TabIndex = 12;
            this.label_LuftKanalSlaenge.Text = "Nennweite";
            this.label_LuftKanalSlaenge.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // m_comboBox_DN
            // 
            this.m_comboBox_DN.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_comboBox_DN.FormattingEnabled = true;
            this.m_comboBox_DN.Location = new System.Drawing.Point(108, 3);
            this.m_comboBox_DN.Name = "m_comboBox_DN";
            this.m_comboBox_DN.Size = new System.Drawing.Size(114, 21);
            this.m_comboBox_DN.TabIndex = 13;
            // 
            // button_GetList
            // 
            this.button_GetList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.button_GetList.Location = new System.Drawing.Point(228, 3);
            this.button_GetList.Name = "button_GetList";
            this.button_GetList.Size = new System.Drawing.Size(84, 22);
            this.button_GetList.TabIndex = 14;
            this.button_GetList.Text = "Liste holen";
            this.button_GetList.UseVisualStyleBackColor = true;
            this.button_GetList.Click += new System.EventHandler(this.button1_Click);
            // 
            // ResizeChannels_ModelessForm
            // 
            this.AcceptButton = this.button_Exit;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(324, 86);
            this.Controls.Add(this.groupBox_Luft);
            this.Controls.Add(this.button_resizeChannels);
            this.Controls.Add(this.button_Exit);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ResizeChannels_ModelessForm";
            this.Opacity = 0.75;
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "RALDERIO MELROZO resize Channels";
            this.TopMost = true;
            this.Activated += new System.EventHandler(this.ModelessForm_Activated);
            this.Deactivate += new System.EventHandler(this.ModelessForm_Deactivate);
            this.Load += new System.EventHandler(this.ModelessForm_Load);
            this.groupBox_Luft.ResumeLayout(false);
            this.tableLayoutPanel_Luft.ResumeLayout(false);
            this.tableLayoutPanel_Luft.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion
        #endregion



    } //eo class
} //eo namespace
