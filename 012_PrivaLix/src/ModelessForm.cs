/*
 * Shows a topmost, modeless WinForms dialog in Revit for editing segment lengths, minimum lengths
 * and "active" flags for five element kinds, plus a from-start-point option, all carried in an
 * ExchangeRequest held by the RequestHandler. On load, the handler's current values fill the
 * controls. The split button reads them back, tags the request as SplitElements, stores it in the
 * handler, raises the external event and disables the dialog until WakeUp is called. Exit saves
 * the values without raising anything and closes. Closing disposes the external event.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Forms;
using PrivaLix.Resources;

namespace PrivaLix
{
	public class ModelessForm : Form
	{
		/// <summary>
		/// Shared with the external event. Its Request object is where values are read on load and
		/// written back by Exit and the split button.
		/// </summary>
		private RequestHandler m_Handler;

		/// <summary>
		/// Raised after a request is stored so that Revit runs the handler. It is disposed and
		/// cleared in OnFormClosed.
		/// </summary>
		private Autodesk.Revit.UI.ExternalEvent m_ExEvent;

		private IContainer components;

		private Button btnExit;

		private TableLayoutPanel tableLayoutPanel1;

		private GroupBox groupBox_Luft;

		private TableLayoutPanel tableLayoutPanel_Luft;

		private Label label_LuftKanalSlaenge;

		private Label label_LuftRohrSlaenge;

		private TextBox m_textBox_LuftKanalSlaenge;

		private TextBox m_textBox_LuftRohrSlaenge;

		private CheckBox m_checkBox_LuftKanal;

		private CheckBox m_checkBox_LuftRohr;

		private GroupBox groupBox_Wasser;

		private TableLayoutPanel tableLayoutPanel_Wasser;

		private Label label_WasserRohrSlaenge;

		private TextBox m_textBox_WasserRohrSlaenge;

		private CheckBox m_checkBox_WasserRohr;

		private GroupBox groupBox_elektro;

		private TableLayoutPanel tableLayoutPanel_elektro;

		private Label label_KabelKanalSlaenge;

		private TextBox m_textBox_KabelKanalSlaenge;

		private CheckBox m_checkBox_KabelKanal;

		private TextBox m_textBox_LuftKanalMinLaenge;

		private TextBox m_textBox_LuftRohrMinLaenge;

		private Label label_LuftKanalMlaenge;

		private Label label_LuftRohrMlaenge;

		private Label label_WasserRohrMlaenge;

		private TextBox m_textBox_WasserRohrMinLaenge;

		private Label label_KabelKanalMlaenge;

		private TextBox m_textBox_KabelKanalMinLaenge;

		private Button button_splitElements;

		private Label label_KabelDurchfSlaenge;

		private Label label_KabelDurchfMlaenge;

		private TextBox m_textBox_KabelDurchfSlaenge;

		private TextBox m_textBox_KabelDurchfMinLaenge;

		private CheckBox m_checkBox_KabelDurchf;

		private CheckBox m_checkBox_fromStartPoint;

		/// <summary>
		/// Localize must run after InitializeComponent because it overwrites the designer's default
		/// texts. It uses neither the handler nor the event, so those can be assigned afterwards.
		/// </summary>
		public ModelessForm(Autodesk.Revit.UI.ExternalEvent exEvent, RequestHandler handler)
		{
			InitializeComponent();
			Localize();
			m_Handler = handler;
			m_ExEvent = exEvent;
		}

		internal void Localize()
		{
			// If a resource lookup throws, the error is traced and swallowed. Labels assigned
			// after the failing line keep their designer text.
			try
			{
				groupBox_Luft.Text = VelvaTro.VentilationDuct;
				label_LuftKanalSlaenge.Text = VelvaTro.ChannelExcessLength;
				label_LuftKanalMlaenge.Text = VelvaTro.MinimumLength;
				label_LuftRohrSlaenge.Text = VelvaTro.PipeExcessLength;
				label_LuftRohrMlaenge.Text = VelvaTro.MinimumLength;
				m_checkBox_LuftKanal.Text = VelvaTro.Active;
				m_checkBox_LuftRohr.Text = VelvaTro.Active;
				groupBox_Wasser.Text = VelvaTro.PipeSystems;
				label_WasserRohrSlaenge.Text = VelvaTro.PipeExcessLength;
				label_WasserRohrMlaenge.Text = VelvaTro.MinimumLength;
				m_checkBox_WasserRohr.Text = VelvaTro.Active;
				groupBox_elektro.Text = VelvaTro.ElectricChannel;
				label_KabelKanalSlaenge.Text = VelvaTro.ChannelExcessLength;
				label_KabelKanalMlaenge.Text = VelvaTro.MinimumLength;
				label_KabelDurchfSlaenge.Text = VelvaTro.PipeExcessLength;
				label_KabelDurchfMlaenge.Text = VelvaTro.MinimumLength;
				m_checkBox_KabelKanal.Text = VelvaTro.Active;
				m_checkBox_KabelDurchf.Text = VelvaTro.Active;
				m_checkBox_fromStartPoint.Text = VelvaTro.FromStartingPoint;
				button_splitElements.Text = VelvaTro.DivideElements;
			}
			catch (Exception ex)
			{
				Trace.WriteLine(ex.Message);
				Trace.WriteLine(ex.StackTrace);
				Trace.Flush();
			}
		}

		private void ModelessForm_Load(object sender, EventArgs e)
		{
			// Numbers are shown with ToString() in the current culture, and double.Parse reads
			// them back in the same culture. For example, 1.5 appears as "1,5" under a German
			// locale and parses back to 1.5.
			ExchangeRequest dataValues = m_Handler.Request.GetDataValues();
			m_textBox_LuftKanalSlaenge.Text = dataValues.DoubleValueLk.ToString();
			m_textBox_LuftKanalMinLaenge.Text = dataValues.DoubleValueLk_min.ToString();
			m_checkBox_LuftKanal.Checked = dataValues.BoolValueLk;
			m_textBox_LuftRohrSlaenge.Text = dataValues.DoubleValueLr.ToString();
			m_textBox_LuftRohrMinLaenge.Text = dataValues.DoubleValueLr_min.ToString();
			m_checkBox_LuftRohr.Checked = dataValues.BoolValueLr;
			m_textBox_WasserRohrSlaenge.Text = dataValues.DoubleValueWr.ToString();
			m_textBox_WasserRohrMinLaenge.Text = dataValues.DoubleValueWr_min.ToString();
			m_checkBox_WasserRohr.Checked = dataValues.BoolValueWr;
			m_textBox_KabelKanalSlaenge.Text = dataValues.DoubleValueKk.ToString();
			m_textBox_KabelKanalMinLaenge.Text = dataValues.DoubleValueKk_min.ToString();
			m_checkBox_KabelKanal.Checked = dataValues.BoolValueKk;
			m_textBox_KabelDurchfSlaenge.Text = dataValues.DoubleValueKd.ToString();
			m_textBox_KabelDurchfMinLaenge.Text = dataValues.DoubleValueKd_min.ToString();
			m_checkBox_KabelDurchf.Checked = dataValues.BoolValueKd;
			m_checkBox_fromStartPoint.Checked = dataValues.FromStartPoint;
		}

		/// <summary>
		/// After this runs, m_ExEvent and m_Handler are null, so the form can no longer store or
		/// raise requests.
		/// </summary>
		protected override void OnFormClosed(FormClosedEventArgs e)
		{
			m_ExEvent.Dispose();
			m_ExEvent = null;
			m_Handler = null;
			base.OnFormClosed(e);
		}

		/// <summary>
		/// Only the form's top-level controls are visited: the two buttons and tableLayoutPanel1.
		/// Disabling the panel also disables the group boxes, text boxes and check boxes nested in
		/// it.
		/// </summary>
		private void EnableCommands(bool status)
		{
			foreach (Control control in Controls)
			{
				control.Enabled = status;
			}
			// While disabled, Exit is switched back on so the dialog can still be closed while a
			// request is pending.
			if (!status)
			{
				btnExit.Enabled = true;
			}
		}

		/// <summary>
		/// The request must be stored before Raise so that the handler finds it when Revit invokes
		/// it. The dialog then stays disabled until WakeUp.
		/// </summary>
		private void MakeRequest(ExchangeRequest request)
		{
			m_Handler.Request.MakeXRequest(request);
			m_ExEvent.Raise();
			DozeOff();
		}

		private void DozeOff()
		{
			EnableCommands(status: false);
		}

		/// <summary>
		/// The only way shown to re-enable the controls after DozeOff.
		/// </summary>
		public void WakeUp()
		{
			EnableCommands(status: true);
		}

		private void BtnExit_Click(object sender, EventArgs e)
		{
			try
			{
				// A fresh ExchangeRequest is built, so ReqId and IntValue keep their defaults
				// instead of the handler's current values.
				ExchangeRequest exchangeRequest = new ExchangeRequest();
				exchangeRequest.DoubleValueLk = double.Parse(m_textBox_LuftKanalSlaenge.Text);
				exchangeRequest.DoubleValueLk_min = double.Parse(m_textBox_LuftKanalMinLaenge.Text);
				exchangeRequest.BoolValueLk = m_checkBox_LuftKanal.Checked;
				exchangeRequest.DoubleValueLr = double.Parse(m_textBox_LuftRohrSlaenge.Text);
				exchangeRequest.DoubleValueLr_min = double.Parse(m_textBox_LuftRohrMinLaenge.Text);
				exchangeRequest.BoolValueLr = m_checkBox_LuftRohr.Checked;
				exchangeRequest.DoubleValueWr = double.Parse(m_textBox_WasserRohrSlaenge.Text);
				exchangeRequest.DoubleValueWr_min = double.Parse(m_textBox_WasserRohrMinLaenge.Text);
				exchangeRequest.BoolValueWr = m_checkBox_WasserRohr.Checked;
				exchangeRequest.DoubleValueKk = double.Parse(m_textBox_KabelKanalSlaenge.Text);
				exchangeRequest.DoubleValueKk_min = double.Parse(m_textBox_KabelKanalMinLaenge.Text);
				exchangeRequest.BoolValueKk = m_checkBox_KabelKanal.Checked;
				exchangeRequest.DoubleValueKd = double.Parse(m_textBox_KabelDurchfSlaenge.Text);
				exchangeRequest.DoubleValueKd_min = double.Parse(m_textBox_KabelDurchfMinLaenge.Text);
				exchangeRequest.BoolValueKd = m_checkBox_KabelDurchf.Checked;
				exchangeRequest.FromStartPoint = m_checkBox_fromStartPoint.Checked;
				// This is reached only if every text box parses. One bad entry skips
				// SetDataValues, so none of the edits are kept, yet Close still runs.
				m_Handler.Request.SetDataValues(exchangeRequest);
			}
			catch
			{
			}
			Close();
		}

		private void ModelessForm_Activated(object sender, EventArgs e)
		{
			// Full opacity while focused. The designer's 0.75 applies only until the first
			// activation, after which Deactivate switches to 0.85.
			Opacity = 1.0;
		}

		private void ModelessForm_Deactivate(object sender, EventArgs e)
		{
			try
			{
				Opacity = 0.85;
			}
			catch
			{
			}
		}

		private void textBox_LuftKanalSlaenge_Leave(object sender, EventArgs e)
		{
			try
			{
				double.Parse(m_textBox_LuftKanalSlaenge.Text);
			}
			catch
			{
			}
		}

		private void checkBox_LuftKanal_CheckedChanged(object sender, EventArgs e)
		{
		}

		private void textBox_LuftRohrSlaenge_TextChanged(object sender, EventArgs e)
		{
		}

		private void checkBox_LuftRohr_CheckedChanged(object sender, EventArgs e)
		{
		}

		private void textBox_WasserRohrSlaenge_TextChanged(object sender, EventArgs e)
		{
		}

		private void checkBox_WasserRohr_CheckedChanged(object sender, EventArgs e)
		{
		}

		private void textBox_KabelKanalSlaenge_TextChanged(object sender, EventArgs e)
		{
		}

		private void checkBox_KabelKanal_CheckedChanged(object sender, EventArgs e)
		{
		}

		private void button_splitElements_Click(object sender, EventArgs e)
		{
			try
			{
				// Starts from the handler's current request so any fields not set here carry over.
				// Then the request id, IntValue and every control value are overwritten.
				ExchangeRequest dataValues = m_Handler.Request.GetDataValues();
				dataValues.ReqId = RequestId.SplitElements;
				dataValues.IntValue = 0;
				dataValues.DoubleValueLk = double.Parse(m_textBox_LuftKanalSlaenge.Text);
				dataValues.DoubleValueLk_min = double.Parse(m_textBox_LuftKanalMinLaenge.Text);
				dataValues.BoolValueLk = m_checkBox_LuftKanal.Checked;
				dataValues.DoubleValueLr = double.Parse(m_textBox_LuftRohrSlaenge.Text);
				dataValues.DoubleValueLr_min = double.Parse(m_textBox_LuftRohrMinLaenge.Text);
				dataValues.BoolValueLr = m_checkBox_LuftRohr.Checked;
				dataValues.DoubleValueWr = double.Parse(m_textBox_WasserRohrSlaenge.Text);
				dataValues.DoubleValueWr_min = double.Parse(m_textBox_WasserRohrMinLaenge.Text);
				dataValues.BoolValueWr = m_checkBox_WasserRohr.Checked;
				dataValues.DoubleValueKk = double.Parse(m_textBox_KabelKanalSlaenge.Text);
				dataValues.DoubleValueKk_min = double.Parse(m_textBox_KabelKanalMinLaenge.Text);
				dataValues.BoolValueKk = m_checkBox_KabelKanal.Checked;
				dataValues.DoubleValueKd = double.Parse(m_textBox_KabelDurchfSlaenge.Text);
				dataValues.DoubleValueKd_min = double.Parse(m_textBox_KabelDurchfMinLaenge.Text);
				dataValues.BoolValueKd = m_checkBox_KabelDurchf.Checked;
				dataValues.FromStartPoint = m_checkBox_fromStartPoint.Checked;
				// A parse failure, such as an empty box or "abc", jumps to the message box before
				// MakeRequest. In that case no event is raised and the controls stay enabled.
				MakeRequest(dataValues);
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message);
			}
		}

		private void label_KabelKanalSlaenge_Click(object sender, EventArgs e)
		{
		}

		protected override void Dispose(bool disposing)
		{
			// components is never assigned in InitializeComponent, so this branch only runs if
			// something else fills it.
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Three group boxes sit in a one-column table with fixed row heights of 88, 56, 89 and 32.
		/// Each inner table uses five columns: length label, length box, minimum label, minimum box
		/// and active check box. The German texts set here are replaced by Localize. Exit is the
		/// AcceptButton, so Enter saves and closes.
		/// </summary>
		private void InitializeComponent()
		{
			this.btnExit = new System.Windows.Forms.Button();
			this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
			this.groupBox_Luft = new System.Windows.Forms.GroupBox();
			this.tableLayoutPanel_Luft = new System.Windows.Forms.TableLayoutPanel();
			this.label_LuftKanalSlaenge = new System.Windows.Forms.Label();
			this.label_LuftRohrSlaenge = new System.Windows.Forms.Label();
			this.m_textBox_LuftKanalSlaenge = new System.Windows.Forms.TextBox();
			this.m_textBox_LuftRohrSlaenge = new System.Windows.Forms.TextBox();
			this.m_checkBox_LuftKanal = new System.Windows.Forms.CheckBox();
			this.m_checkBox_LuftRohr = new System.Windows.Forms.CheckBox();
			this.m_textBox_LuftKanalMinLaenge = new System.Windows.Forms.TextBox();
			this.m_textBox_LuftRohrMinLaenge = new System.Windows.Forms.TextBox();
			this.label_LuftKanalMlaenge = new System.Windows.Forms.Label();
			this.label_LuftRohrMlaenge = new System.Windows.Forms.Label();
			this.groupBox_Wasser = new System.Windows.Forms.GroupBox();
			this.tableLayoutPanel_Wasser = new System.Windows.Forms.TableLayoutPanel();
			this.label_WasserRohrSlaenge = new System.Windows.Forms.Label();
			this.m_textBox_WasserRohrSlaenge = new System.Windows.Forms.TextBox();
			this.m_checkBox_WasserRohr = new System.Windows.Forms.CheckBox();
			this.label_WasserRohrMlaenge = new System.Windows.Forms.Label();
			this.m_textBox_WasserRohrMinLaenge = new System.Windows.Forms.TextBox();
			this.groupBox_elektro = new System.Windows.Forms.GroupBox();
			this.tableLayoutPanel_elektro = new System.Windows.Forms.TableLayoutPanel();
			this.label_KabelDurchfSlaenge = new System.Windows.Forms.Label();
			this.label_KabelKanalSlaenge = new System.Windows.Forms.Label();
			this.m_textBox_KabelKanalSlaenge = new System.Windows.Forms.TextBox();
			this.m_checkBox_KabelKanal = new System.Windows.Forms.CheckBox();
			this.label_KabelKanalMlaenge = new System.Windows.Forms.Label();
			this.m_textBox_KabelKanalMinLaenge = new System.Windows.Forms.TextBox();
			this.label_KabelDurchfMlaenge = new System.Windows.Forms.Label();
			this.m_textBox_KabelDurchfSlaenge = new System.Windows.Forms.TextBox();
			this.m_textBox_KabelDurchfMinLaenge = new System.Windows.Forms.TextBox();
			this.m_checkBox_KabelDurchf = new System.Windows.Forms.CheckBox();
			this.m_checkBox_fromStartPoint = new System.Windows.Forms.CheckBox();
			this.button_splitElements = new System.Windows.Forms.Button();
			this.tableLayoutPanel1.SuspendLayout();
			this.groupBox_Luft.SuspendLayout();
			this.tableLayoutPanel_Luft.SuspendLayout();
			this.groupBox_Wasser.SuspendLayout();
			this.tableLayoutPanel_Wasser.SuspendLayout();
			this.groupBox_elektro.SuspendLayout();
			this.tableLayoutPanel_elektro.SuspendLayout();
			this.SuspendLayout();
			// 
			// btnExit
			// 
			this.btnExit.Location = new System.Drawing.Point(449, 295);
			this.btnExit.Name = "btnExit";
			this.btnExit.Size = new System.Drawing.Size(77, 23);
			this.btnExit.TabIndex = 0;
			this.btnExit.Text = "Exit";
			this.btnExit.UseVisualStyleBackColor = true;
			this.btnExit.Click += new System.EventHandler(this.BtnExit_Click);
			// 
			// tableLayoutPanel1
			// 
			this.tableLayoutPanel1.ColumnCount = 1;
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.tableLayoutPanel1.Controls.Add(this.groupBox_Luft, 0, 0);
			this.tableLayoutPanel1.Controls.Add(this.groupBox_Wasser, 0, 1);
			this.tableLayoutPanel1.Controls.Add(this.groupBox_elektro, 0, 2);
			this.tableLayoutPanel1.Controls.Add(this.m_checkBox_fromStartPoint, 0, 3);
			this.tableLayoutPanel1.Location = new System.Drawing.Point(13, 12);
			this.tableLayoutPanel1.Name = "tableLayoutPanel1";
			this.tableLayoutPanel1.RowCount = 4;
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 88F));
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 56F));
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 89F));
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32F));
			this.tableLayoutPanel1.Size = new System.Drawing.Size(513, 277);
			this.tableLayoutPanel1.TabIndex = 9;
			// 
			// groupBox_Luft
			// 
			this.groupBox_Luft.Controls.Add(this.tableLayoutPanel_Luft);
			this.groupBox_Luft.Dock = System.Windows.Forms.DockStyle.Fill;
			this.groupBox_Luft.Location = new System.Drawing.Point(3, 3);
			this.groupBox_Luft.Name = "groupBox_Luft";
			this.groupBox_Luft.Size = new System.Drawing.Size(507, 82);
			this.groupBox_Luft.TabIndex = 0;
			this.groupBox_Luft.TabStop = false;
			this.groupBox_Luft.Text = "Lüftungskanal/-rohr";
			// 
			// tableLayoutPanel_Luft
			// 
			this.tableLayoutPanel_Luft.ColumnCount = 5;
			this.tableLayoutPanel_Luft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120F));
			this.tableLayoutPanel_Luft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 90F));
			this.tableLayoutPanel_Luft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 110F));
			this.tableLayoutPanel_Luft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 90F));
			this.tableLayoutPanel_Luft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 91F));
			this.tableLayoutPanel_Luft.Controls.Add(this.label_LuftKanalSlaenge, 0, 0);
			this.tableLayoutPanel_Luft.Controls.Add(this.label_LuftRohrSlaenge, 0, 1);
			this.tableLayoutPanel_Luft.Controls.Add(this.m_textBox_LuftKanalSlaenge, 1, 0);
			this.tableLayoutPanel_Luft.Controls.Add(this.m_textBox_LuftRohrSlaenge, 1, 1);
			this.tableLayoutPanel_Luft.Controls.Add(this.m_checkBox_LuftKanal, 4, 0);
			this.tableLayoutPanel_Luft.Controls.Add(this.m_checkBox_LuftRohr, 4, 1);
			this.tableLayoutPanel_Luft.Controls.Add(this.m_textBox_LuftKanalMinLaenge, 3, 0);
			this.tableLayoutPanel_Luft.Controls.Add(this.m_textBox_LuftRohrMinLaenge, 3, 1);
			this.tableLayoutPanel_Luft.Controls.Add(this.label_LuftKanalMlaenge, 2, 0);
			this.tableLayoutPanel_Luft.Controls.Add(this.label_LuftRohrMlaenge, 2, 1);
			this.tableLayoutPanel_Luft.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tableLayoutPanel_Luft.Location = new System.Drawing.Point(3, 16);
			this.tableLayoutPanel_Luft.Name = "tableLayoutPanel_Luft";
			this.tableLayoutPanel_Luft.RowCount = 2;
			this.tableLayoutPanel_Luft.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.tableLayoutPanel_Luft.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.tableLayoutPanel_Luft.Size = new System.Drawing.Size(501, 63);
			this.tableLayoutPanel_Luft.TabIndex = 0;
			// 
			// label_LuftKanalSlaenge
			// 
			this.label_LuftKanalSlaenge.AutoSize = true;
			this.label_LuftKanalSlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.label_LuftKanalSlaenge.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label_LuftKanalSlaenge.Location = new System.Drawing.Point(3, 0);
			this.label_LuftKanalSlaenge.Name = "label_LuftKanalSlaenge";
			this.label_LuftKanalSlaenge.Size = new System.Drawing.Size(114, 31);
			this.label_LuftKanalSlaenge.TabIndex = 0;
			this.label_LuftKanalSlaenge.Text = "Kanal Schußlänge";
			this.label_LuftKanalSlaenge.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// label_LuftRohrSlaenge
			// 
			this.label_LuftRohrSlaenge.AutoSize = true;
			this.label_LuftRohrSlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.label_LuftRohrSlaenge.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label_LuftRohrSlaenge.Location = new System.Drawing.Point(3, 31);
			this.label_LuftRohrSlaenge.Name = "label_LuftRohrSlaenge";
			this.label_LuftRohrSlaenge.Size = new System.Drawing.Size(114, 32);
			this.label_LuftRohrSlaenge.TabIndex = 1;
			this.label_LuftRohrSlaenge.Text = "Rohr Schußlänge";
			this.label_LuftRohrSlaenge.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// m_textBox_LuftKanalSlaenge
			// 
			this.m_textBox_LuftKanalSlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_textBox_LuftKanalSlaenge.Location = new System.Drawing.Point(123, 6);
			this.m_textBox_LuftKanalSlaenge.Margin = new System.Windows.Forms.Padding(3, 6, 3, 3);
			this.m_textBox_LuftKanalSlaenge.Name = "m_textBox_LuftKanalSlaenge";
			this.m_textBox_LuftKanalSlaenge.Size = new System.Drawing.Size(84, 20);
			this.m_textBox_LuftKanalSlaenge.TabIndex = 2;
			this.m_textBox_LuftKanalSlaenge.Leave += new System.EventHandler(this.textBox_LuftKanalSlaenge_Leave);
			// 
			// m_textBox_LuftRohrSlaenge
			// 
			this.m_textBox_LuftRohrSlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_textBox_LuftRohrSlaenge.Location = new System.Drawing.Point(123, 37);
			this.m_textBox_LuftRohrSlaenge.Margin = new System.Windows.Forms.Padding(3, 6, 3, 3);
			this.m_textBox_LuftRohrSlaenge.Name = "m_textBox_LuftRohrSlaenge";
			this.m_textBox_LuftRohrSlaenge.Size = new System.Drawing.Size(84, 20);
			this.m_textBox_LuftRohrSlaenge.TabIndex = 3;
			this.m_textBox_LuftRohrSlaenge.TextChanged += new System.EventHandler(this.textBox_LuftRohrSlaenge_TextChanged);
			// 
			// m_checkBox_LuftKanal
			// 
			this.m_checkBox_LuftKanal.AutoSize = true;
			this.m_checkBox_LuftKanal.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_checkBox_LuftKanal.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.m_checkBox_LuftKanal.Location = new System.Drawing.Point(418, 3);
			this.m_checkBox_LuftKanal.Margin = new System.Windows.Forms.Padding(8, 3, 3, 3);
			this.m_checkBox_LuftKanal.Name = "m_checkBox_LuftKanal";
			this.m_checkBox_LuftKanal.Size = new System.Drawing.Size(80, 25);
			this.m_checkBox_LuftKanal.TabIndex = 4;
			this.m_checkBox_LuftKanal.Text = "aktiv";
			this.m_checkBox_LuftKanal.UseVisualStyleBackColor = true;
			this.m_checkBox_LuftKanal.CheckedChanged += new System.EventHandler(this.checkBox_LuftKanal_CheckedChanged);
			// 
			// m_checkBox_LuftRohr
			// 
			this.m_checkBox_LuftRohr.AutoSize = true;
			this.m_checkBox_LuftRohr.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_checkBox_LuftRohr.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.m_checkBox_LuftRohr.Location = new System.Drawing.Point(418, 34);
			this.m_checkBox_LuftRohr.Margin = new System.Windows.Forms.Padding(8, 3, 3, 3);
			this.m_checkBox_LuftRohr.Name = "m_checkBox_LuftRohr";
			this.m_checkBox_LuftRohr.Size = new System.Drawing.Size(80, 26);
			this.m_checkBox_LuftRohr.TabIndex = 5;
			this.m_checkBox_LuftRohr.Text = "aktiv";
			this.m_checkBox_LuftRohr.UseVisualStyleBackColor = true;
			this.m_checkBox_LuftRohr.CheckedChanged += new System.EventHandler(this.checkBox_LuftRohr_CheckedChanged);
			// 
			// m_textBox_LuftKanalMinLaenge
			// 
			this.m_textBox_LuftKanalMinLaenge.Location = new System.Drawing.Point(323, 6);
			this.m_textBox_LuftKanalMinLaenge.Margin = new System.Windows.Forms.Padding(3, 6, 3, 3);
			this.m_textBox_LuftKanalMinLaenge.Name = "m_textBox_LuftKanalMinLaenge";
			this.m_textBox_LuftKanalMinLaenge.Size = new System.Drawing.Size(84, 20);
			this.m_textBox_LuftKanalMinLaenge.TabIndex = 6;
			// 
			// m_textBox_LuftRohrMinLaenge
			// 
			this.m_textBox_LuftRohrMinLaenge.Location = new System.Drawing.Point(323, 37);
			this.m_textBox_LuftRohrMinLaenge.Margin = new System.Windows.Forms.Padding(3, 6, 3, 3);
			this.m_textBox_LuftRohrMinLaenge.Name = "m_textBox_LuftRohrMinLaenge";
			this.m_textBox_LuftRohrMinLaenge.Size = new System.Drawing.Size(84, 20);
			this.m_textBox_LuftRohrMinLaenge.TabIndex = 7;
			// 
			// label_LuftKanalMlaenge
			// 
			this.label_LuftKanalMlaenge.AutoSize = true;
			this.label_LuftKanalMlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.label_LuftKanalMlaenge.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label_LuftKanalMlaenge.Location = new System.Drawing.Point(213, 0);
			this.label_LuftKanalMlaenge.Name = "label_LuftKanalMlaenge";
			this.label_LuftKanalMlaenge.Size = new System.Drawing.Size(104, 31);
			this.label_LuftKanalMlaenge.TabIndex = 8;
			this.label_LuftKanalMlaenge.Text = "Mindestlänge";
			this.label_LuftKanalMlaenge.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// label_LuftRohrMlaenge
			// 
			this.label_LuftRohrMlaenge.AutoSize = true;
			this.label_LuftRohrMlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.label_LuftRohrMlaenge.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label_LuftRohrMlaenge.Location = new System.Drawing.Point(213, 31);
			this.label_LuftRohrMlaenge.Name = "label_LuftRohrMlaenge";
			this.label_LuftRohrMlaenge.Size = new System.Drawing.Size(104, 32);
			this.label_LuftRohrMlaenge.TabIndex = 9;
			this.label_LuftRohrMlaenge.Text = "Mindestlänge";
			this.label_LuftRohrMlaenge.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// groupBox_Wasser
			// 
			this.groupBox_Wasser.Controls.Add(this.tableLayoutPanel_Wasser);
			this.groupBox_Wasser.Dock = System.Windows.Forms.DockStyle.Fill;
			this.groupBox_Wasser.Location = new System.Drawing.Point(3, 91);
			this.groupBox_Wasser.Name = "groupBox_Wasser";
			this.groupBox_Wasser.Size = new System.Drawing.Size(507, 50);
			this.groupBox_Wasser.TabIndex = 1;
			this.groupBox_Wasser.TabStop = false;
			this.groupBox_Wasser.Text = "HSGK- Rohrsysteme";
			// 
			// tableLayoutPanel_Wasser
			// 
			this.tableLayoutPanel_Wasser.ColumnCount = 5;
			this.tableLayoutPanel_Wasser.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120F));
			this.tableLayoutPanel_Wasser.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 90F));
			this.tableLayoutPanel_Wasser.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 110F));
			this.tableLayoutPanel_Wasser.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 90F));
			this.tableLayoutPanel_Wasser.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 91F));
			this.tableLayoutPanel_Wasser.Controls.Add(this.label_WasserRohrSlaenge, 0, 0);
			this.tableLayoutPanel_Wasser.Controls.Add(this.m_textBox_WasserRohrSlaenge, 1, 0);
			this.tableLayoutPanel_Wasser.Controls.Add(this.m_checkBox_WasserRohr, 4, 0);
			this.tableLayoutPanel_Wasser.Controls.Add(this.label_WasserRohrMlaenge, 2, 0);
			this.tableLayoutPanel_Wasser.Controls.Add(this.m_textBox_WasserRohrMinLaenge, 3, 0);
			this.tableLayoutPanel_Wasser.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tableLayoutPanel_Wasser.Location = new System.Drawing.Point(3, 16);
			this.tableLayoutPanel_Wasser.Name = "tableLayoutPanel_Wasser";
			this.tableLayoutPanel_Wasser.RowCount = 1;
			this.tableLayoutPanel_Wasser.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.tableLayoutPanel_Wasser.Size = new System.Drawing.Size(501, 31);
			this.tableLayoutPanel_Wasser.TabIndex = 1;
			// 
			// label_WasserRohrSlaenge
			// 
			this.label_WasserRohrSlaenge.AutoSize = true;
			this.label_WasserRohrSlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.label_WasserRohrSlaenge.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label_WasserRohrSlaenge.Location = new System.Drawing.Point(3, 0);
			this.label_WasserRohrSlaenge.Name = "label_WasserRohrSlaenge";
			this.label_WasserRohrSlaenge.Size = new System.Drawing.Size(114, 31);
			this.label_WasserRohrSlaenge.TabIndex = 0;
			this.label_WasserRohrSlaenge.Text = "Rohr Schußlänge";
			this.label_WasserRohrSlaenge.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// m_textBox_WasserRohrSlaenge
			// 
			this.m_textBox_WasserRohrSlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_textBox_WasserRohrSlaenge.Location = new System.Drawing.Point(123, 6);
			this.m_textBox_WasserRohrSlaenge.Margin = new System.Windows.Forms.Padding(3, 6, 3, 3);
			this.m_textBox_WasserRohrSlaenge.Name = "m_textBox_WasserRohrSlaenge";
			this.m_textBox_WasserRohrSlaenge.Size = new System.Drawing.Size(84, 20);
			this.m_textBox_WasserRohrSlaenge.TabIndex = 1;
			this.m_textBox_WasserRohrSlaenge.TextChanged += new System.EventHandler(this.textBox_WasserRohrSlaenge_TextChanged);
			// 
			// m_checkBox_WasserRohr
			// 
			this.m_checkBox_WasserRohr.AutoSize = true;
			this.m_checkBox_WasserRohr.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_checkBox_WasserRohr.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.m_checkBox_WasserRohr.Location = new System.Drawing.Point(418, 3);
			this.m_checkBox_WasserRohr.Margin = new System.Windows.Forms.Padding(8, 3, 3, 3);
			this.m_checkBox_WasserRohr.Name = "m_checkBox_WasserRohr";
			this.m_checkBox_WasserRohr.Size = new System.Drawing.Size(80, 25);
			this.m_checkBox_WasserRohr.TabIndex = 2;
			this.m_checkBox_WasserRohr.Text = "aktiv";
			this.m_checkBox_WasserRohr.UseVisualStyleBackColor = true;
			this.m_checkBox_WasserRohr.CheckedChanged += new System.EventHandler(this.checkBox_WasserRohr_CheckedChanged);
			// 
			// label_WasserRohrMlaenge
			// 
			this.label_WasserRohrMlaenge.AutoSize = true;
			this.label_WasserRohrMlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.label_WasserRohrMlaenge.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label_WasserRohrMlaenge.Location = new System.Drawing.Point(213, 0);
			this.label_WasserRohrMlaenge.Name = "label_WasserRohrMlaenge";
			this.label_WasserRohrMlaenge.Size = new System.Drawing.Size(104, 31);
			this.label_WasserRohrMlaenge.TabIndex = 3;
			this.label_WasserRohrMlaenge.Text = "Mindestlänge";
			this.label_WasserRohrMlaenge.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// m_textBox_WasserRohrMinLaenge
			// 
			this.m_textBox_WasserRohrMinLaenge.Location = new System.Drawing.Point(323, 6);
			this.m_textBox_WasserRohrMinLaenge.Margin = new System.Windows.Forms.Padding(3, 6, 3, 3);
			this.m_textBox_WasserRohrMinLaenge.Name = "m_textBox_WasserRohrMinLaenge";
			this.m_textBox_WasserRohrMinLaenge.Size = new System.Drawing.Size(84, 20);
			this.m_textBox_WasserRohrMinLaenge.TabIndex = 4;
			// 
			// groupBox_elektro
			// 
			this.groupBox_elektro.Controls.Add(this.tableLayoutPanel_elektro);
			this.groupBox_elektro.Dock = System.Windows.Forms.DockStyle.Fill;
			this.groupBox_elektro.Location = new System.Drawing.Point(3, 147);
			this.groupBox_elektro.Name = "groupBox_elektro";
			this.groupBox_elektro.Size = new System.Drawing.Size(507, 83);
			this.groupBox_elektro.TabIndex = 2;
			this.groupBox_elektro.TabStop = false;
			this.groupBox_elektro.Text = "Elektrokanal/-rohr";
			// 
			// tableLayoutPanel_elektro
			// 
			this.tableLayoutPanel_elektro.ColumnCount = 5;
			this.tableLayoutPanel_elektro.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120F));
			this.tableLayoutPanel_elektro.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 90F));
			this.tableLayoutPanel_elektro.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 110F));
			this.tableLayoutPanel_elektro.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 90F));
			this.tableLayoutPanel_elektro.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 91F));
			this.tableLayoutPanel_elektro.Controls.Add(this.label_KabelDurchfSlaenge, 0, 1);
			this.tableLayoutPanel_elektro.Controls.Add(this.label_KabelKanalSlaenge, 0, 0);
			this.tableLayoutPanel_elektro.Controls.Add(this.m_textBox_KabelKanalSlaenge, 1, 0);
			this.tableLayoutPanel_elektro.Controls.Add(this.m_checkBox_KabelKanal, 4, 0);
			this.tableLayoutPanel_elektro.Controls.Add(this.label_KabelKanalMlaenge, 2, 0);
			this.tableLayoutPanel_elektro.Controls.Add(this.m_textBox_KabelKanalMinLaenge, 3, 0);
			this.tableLayoutPanel_elektro.Controls.Add(this.label_KabelDurchfMlaenge, 2, 1);
			this.tableLayoutPanel_elektro.Controls.Add(this.m_textBox_KabelDurchfSlaenge, 1, 1);
			this.tableLayoutPanel_elektro.Controls.Add(this.m_textBox_KabelDurchfMinLaenge, 3, 1);
			this.tableLayoutPanel_elektro.Controls.Add(this.m_checkBox_KabelDurchf, 4, 1);
			this.tableLayoutPanel_elektro.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tableLayoutPanel_elektro.Location = new System.Drawing.Point(3, 16);
			this.tableLayoutPanel_elektro.Name = "tableLayoutPanel_elektro";
			this.tableLayoutPanel_elektro.RowCount = 2;
			this.tableLayoutPanel_elektro.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.tableLayoutPanel_elektro.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.tableLayoutPanel_elektro.Size = new System.Drawing.Size(501, 64);
			this.tableLayoutPanel_elektro.TabIndex = 1;
			// 
			// label_KabelDurchfSlaenge
			// 
			this.label_KabelDurchfSlaenge.AutoSize = true;
			this.label_KabelDurchfSlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.label_KabelDurchfSlaenge.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label_KabelDurchfSlaenge.Location = new System.Drawing.Point(3, 32);
			this.label_KabelDurchfSlaenge.Name = "label_KabelDurchfSlaenge";
			this.label_KabelDurchfSlaenge.Size = new System.Drawing.Size(114, 32);
			this.label_KabelDurchfSlaenge.TabIndex = 6;
			this.label_KabelDurchfSlaenge.Text = "Rohr Schußlänge";
			this.label_KabelDurchfSlaenge.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// label_KabelKanalSlaenge
			// 
			this.label_KabelKanalSlaenge.AutoSize = true;
			this.label_KabelKanalSlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.label_KabelKanalSlaenge.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label_KabelKanalSlaenge.Location = new System.Drawing.Point(3, 0);
			this.label_KabelKanalSlaenge.Name = "label_KabelKanalSlaenge";
			this.label_KabelKanalSlaenge.Size = new System.Drawing.Size(114, 32);
			this.label_KabelKanalSlaenge.TabIndex = 0;
			this.label_KabelKanalSlaenge.Text = "Kanal Schußlänge";
			this.label_KabelKanalSlaenge.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.label_KabelKanalSlaenge.Click += new System.EventHandler(this.label_KabelKanalSlaenge_Click);
			// 
			// m_textBox_KabelKanalSlaenge
			// 
			this.m_textBox_KabelKanalSlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_textBox_KabelKanalSlaenge.Location = new System.Drawing.Point(123, 6);
			this.m_textBox_KabelKanalSlaenge.Margin = new System.Windows.Forms.Padding(3, 6, 3, 3);
			this.m_textBox_KabelKanalSlaenge.Name = "m_textBox_KabelKanalSlaenge";
			this.m_textBox_KabelKanalSlaenge.Size = new System.Drawing.Size(84, 20);
			this.m_textBox_KabelKanalSlaenge.TabIndex = 1;
			this.m_textBox_KabelKanalSlaenge.TextChanged += new System.EventHandler(this.textBox_KabelKanalSlaenge_TextChanged);
			// 
			// m_checkBox_KabelKanal
			// 
			this.m_checkBox_KabelKanal.AutoSize = true;
			this.m_checkBox_KabelKanal.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_checkBox_KabelKanal.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.m_checkBox_KabelKanal.Location = new System.Drawing.Point(418, 3);
			this.m_checkBox_KabelKanal.Margin = new System.Windows.Forms.Padding(8, 3, 3, 3);
			this.m_checkBox_KabelKanal.Name = "m_checkBox_KabelKanal";
			this.m_checkBox_KabelKanal.Size = new System.Drawing.Size(80, 26);
			this.m_checkBox_KabelKanal.TabIndex = 2;
			this.m_checkBox_KabelKanal.Text = "aktiv";
			this.m_checkBox_KabelKanal.UseVisualStyleBackColor = true;
			this.m_checkBox_KabelKanal.CheckedChanged += new System.EventHandler(this.checkBox_KabelKanal_CheckedChanged);
			// 
			// label_KabelKanalMlaenge
			// 
			this.label_KabelKanalMlaenge.AutoSize = true;
			this.label_KabelKanalMlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.label_KabelKanalMlaenge.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label_KabelKanalMlaenge.Location = new System.Drawing.Point(213, 0);
			this.label_KabelKanalMlaenge.Name = "label_KabelKanalMlaenge";
			this.label_KabelKanalMlaenge.Size = new System.Drawing.Size(104, 32);
			this.label_KabelKanalMlaenge.TabIndex = 3;
			this.label_KabelKanalMlaenge.Text = "Mindestlänge";
			this.label_KabelKanalMlaenge.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// m_textBox_KabelKanalMinLaenge
			// 
			this.m_textBox_KabelKanalMinLaenge.Location = new System.Drawing.Point(323, 6);
			this.m_textBox_KabelKanalMinLaenge.Margin = new System.Windows.Forms.Padding(3, 6, 3, 3);
			this.m_textBox_KabelKanalMinLaenge.Name = "m_textBox_KabelKanalMinLaenge";
			this.m_textBox_KabelKanalMinLaenge.Size = new System.Drawing.Size(84, 20);
			this.m_textBox_KabelKanalMinLaenge.TabIndex = 4;
			// 
			// label_KabelDurchfMlaenge
			// 
			this.label_KabelDurchfMlaenge.AutoSize = true;
			this.label_KabelDurchfMlaenge.Dock = System.Windows.Forms.DockStyle.Fill;
			this.label_KabelDurchfMlaenge.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.label_KabelDurchfMlaenge.Location = new System.Drawing.Point(213, 32);
			this.label_KabelDurchfMlaenge.Name = "label_KabelDurchfMlaenge";
			this.label_KabelDurchfMlaenge.Size = new System.Drawing.Size(104, 32);
			this.label_KabelDurchfMlaenge.TabIndex = 7;
			this.label_KabelDurchfMlaenge.Text = "Mindestlänge";
			this.label_KabelDurchfMlaenge.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// m_textBox_KabelDurchfSlaenge
			// 
			this.m_textBox_KabelDurchfSlaenge.Location = new System.Drawing.Point(123, 38);
			this.m_textBox_KabelDurchfSlaenge.Margin = new System.Windows.Forms.Padding(3, 6, 3, 3);
			this.m_textBox_KabelDurchfSlaenge.Name = "m_textBox_KabelDurchfSlaenge";
			this.m_textBox_KabelDurchfSlaenge.Size = new System.Drawing.Size(84, 20);
			this.m_textBox_KabelDurchfSlaenge.TabIndex = 8;
			// 
			// m_textBox_KabelDurchfMinLaenge
			// 
			this.m_textBox_KabelDurchfMinLaenge.Location = new System.Drawing.Point(323, 38);
			this.m_textBox_KabelDurchfMinLaenge.Margin = new System.Windows.Forms.Padding(3, 6, 3, 3);
			this.m_textBox_KabelDurchfMinLaenge.Name = "m_textBox_KabelDurchfMinLaenge";
			this.m_textBox_KabelDurchfMinLaenge.Size = new System.Drawing.Size(84, 20);
			this.m_textBox_KabelDurchfMinLaenge.TabIndex = 9;
			// 
			// m_checkBox_KabelDurchf
			// 
			this.m_checkBox_KabelDurchf.AutoSize = true;
			this.m_checkBox_KabelDurchf.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_checkBox_KabelDurchf.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.m_checkBox_KabelDurchf.Location = new System.Drawing.Point(418, 35);
			this.m_checkBox_KabelDurchf.Margin = new System.Windows.Forms.Padding(8, 3, 3, 3);
			this.m_checkBox_KabelDurchf.Name = "m_checkBox_KabelDurchf";
			this.m_checkBox_KabelDurchf.Size = new System.Drawing.Size(80, 26);
			this.m_checkBox_KabelDurchf.TabIndex = 10;
			this.m_checkBox_KabelDurchf.Text = "aktiv";
			this.m_checkBox_KabelDurchf.UseVisualStyleBackColor = true;
			// 
			// m_checkBox_fromStartPoint
			// 
			this.m_checkBox_fromStartPoint.AutoSize = true;
			this.m_checkBox_fromStartPoint.Location = new System.Drawing.Point(3, 236);
			this.m_checkBox_fromStartPoint.Name = "m_checkBox_fromStartPoint";
			this.m_checkBox_fromStartPoint.Size = new System.Drawing.Size(137, 17);
			this.m_checkBox_fromStartPoint.TabIndex = 3;
			this.m_checkBox_fromStartPoint.Text = "von Startpunkt Element";
			this.m_checkBox_fromStartPoint.UseVisualStyleBackColor = true;
			// 
			// button_splitElements
			// 
			this.button_splitElements.Location = new System.Drawing.Point(352, 295);
			this.button_splitElements.Name = "button_splitElements";
			this.button_splitElements.Size = new System.Drawing.Size(94, 23);
			this.button_splitElements.TabIndex = 10;
			this.button_splitElements.Text = "Elemente teilen";
			this.button_splitElements.UseVisualStyleBackColor = true;
			this.button_splitElements.Click += new System.EventHandler(this.button_splitElements_Click);
			// 
			// ModelessForm
			// 
			this.AcceptButton = this.btnExit;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(538, 330);
			this.Controls.Add(this.button_splitElements);
			this.Controls.Add(this.tableLayoutPanel1);
			this.Controls.Add(this.btnExit);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ModelessForm";
			this.Opacity = 0.75D;
			this.ShowInTaskbar = false;
			this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
			this.Text = "RALDERIO MELROZO Schußlängen";
			this.TopMost = true;
			this.Activated += new System.EventHandler(this.ModelessForm_Activated);
			this.Deactivate += new System.EventHandler(this.ModelessForm_Deactivate);
			this.Load += new System.EventHandler(this.ModelessForm_Load);
			this.tableLayoutPanel1.ResumeLayout(false);
			this.tableLayoutPanel1.PerformLayout();
			this.groupBox_Luft.ResumeLayout(false);
			this.tableLayoutPanel_Luft.ResumeLayout(false);
			this.tableLayoutPanel_Luft.PerformLayout();
			this.groupBox_Wasser.ResumeLayout(false);
			this.tableLayoutPanel_Wasser.ResumeLayout(false);
			this.tableLayoutPanel_Wasser.PerformLayout();
			this.groupBox_elektro.ResumeLayout(false);
			this.tableLayoutPanel_elektro.ResumeLayout(false);
			this.tableLayoutPanel_elektro.PerformLayout();
			this.ResumeLayout(false);
		}
	}
}
