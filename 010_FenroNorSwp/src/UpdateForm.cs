/*
 * Shows the progress of an UpdateManager run and lets the user drive it. The constructor
 * subscribes to the manager's StateChangedEvent and calls the handler once. After that, every
 * state change goes through m_UpdateView, which sets the icon, the progress bar, the update
 * button's text and enabled flag, and finally the status label. When the update button is clicked,
 * it switches on the same manager state and calls Download, CheckUpdate or Install, or closes the
 * form. Dispose removes the subscription again.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using FenroNor.Swp.Resources;
using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
	// Progress form shown during update.
	public class UpdateForm : Form
	{
		// Constructor.
		public UpdateForm(UpdateManager manager)
		{
			m_components = null;
			InitializeComponent();
			Localize();
			// The bar stays hidden until the DownloadStarted state shows it. The checkbox stays
			// hidden until ShowDisableAutomaticUpdateOption is called.
			m_progressBar.Hide();
			m_disableAutomaticUpdateChkBox.Visible = false;

			// Show information icon which later will be animated during state CheckUpdateStarted.
			m_animationPicBox.SetAnimationImage(Resources.Swp.Animation);

			m_manager = manager;
			// While this handler stays subscribed, the manager holds a reference to the form.
			// Dispose removes it.
			m_manager.StateChangedEvent += new StateChangedEventHandler(m_manager_StateChangedEvent);
			// Called once right away so that the view matches whatever state the manager is
			// already in, since no event may follow for that state.
			m_manager_StateChangedEvent();
		}

		public void ShowDisableAutomaticUpdateOption()
		{
			m_disableAutomaticUpdateChkBox.Visible = true;
		}

		public void HideDisableAutomaticUpdateOption()
		{
			m_disableAutomaticUpdateChkBox.Visible = false;
		}

		internal void Localize()
		{
			this.Text = Resources.Swp.UpdateForm_Title;
			m_disableAutomaticUpdateChkBox.Text = Resources.Swp.UpdateForm_DisableAutomaticUpdate;
			m_cancelBtn.Text = PlantToolsCommon.Resources.PlantToolsCommon.Cancel;
			m_updateBtn.Text = Resources.Swp.Update;
		}

		// Getter.
		internal bool IsAutomaticUpdateDisabled()
		{
			return m_disableAutomaticUpdateChkBox.Checked;
		}

		// Updates UI to reflect current state.
		private void m_UpdateView()
		{
			switch (m_manager.State)
			{
				case UpdateState.None:
					m_progressBar.Hide();
					m_animationPicBox.StopAnimation();
					m_progressBar.Value = 0;

					m_updateBtn.Text = Resources.Swp.Download;
					m_updateBtn.Enabled = false;

					break;

				case UpdateState.CheckUpdateStarted:
					// It is required to animated connecting form icon.
					m_animationPicBox.StartAnimation();

					m_updateBtn.Text = Resources.Swp.Download;
					m_updateBtn.Enabled = false;

					break;

				case UpdateState.CheckUpdateCompleted:
					m_animationPicBox.StopAnimation();
					m_animationPicBox.Image = SystemIcons.Information.ToBitmap();

					m_updateBtn.Text = Resources.Swp.Download;
					// Download is offered only when the manager reports a newer version. Otherwise
					// the user can only cancel.
					m_updateBtn.Enabled = m_manager.IsNewVersionAvailable;

					break;

				case UpdateState.CheckUpdateFailed:
					m_animationPicBox.Image = SystemIcons.Error.ToBitmap();
					m_animationPicBox.StopAnimation();

					m_updateBtn.Text = Resources.Swp.TryAgain;
					m_updateBtn.Enabled = true;

					break;

				case UpdateState.DownloadStarted:
					m_animationPicBox.Image = SystemIcons.Information.ToBitmap();

					ProgressInfo progressInfo = m_manager.DownloadProgressInfo;
					// A zero TotalSize leaves the bar at 0 and avoids a division by zero. For
					// example, 30 of 120 downloaded gives 30*100/120 = 25 percent.
					if (progressInfo.TotalSize != 0)
					{
						m_progressBar.Value = (int)(progressInfo.DownloadedSize * 100 / progressInfo.TotalSize);
					}
					else
					{
						m_progressBar.Value = 0;
					}

					// Adding progress bar make it required to resize dialog.
					if (!m_progressBar.Visible)
					{
						m_progressBar.Show();
					}

					// It is essential to update because main thread was free during download.
					m_progressBar.Update();

					m_updateBtn.Text = Resources.Swp.RunInBackground;
					m_updateBtn.Enabled = true;

					break;

				case UpdateState.DownloadCompleted:
					m_progressBar.Value = 100;
					this.Refresh();

					// A plugin updater only needs the user to confirm, so the button reads OK
					// instead of Install.
					m_updateBtn.Text = !m_manager.IsPluginUpdater ? Resources.Swp.Install : Resources.Swp.OK;
					m_updateBtn.Enabled = true;

					break;

				case UpdateState.DownloadFailed:
					m_progressBar.Hide();
					m_animationPicBox.Image = SystemIcons.Error.ToBitmap();
					m_animationPicBox.StopAnimation();

					m_updateBtn.Text = Resources.Swp.TryAgain;
					m_updateBtn.Enabled = true;

					break;

				default:
					break;
			}

			// The label is refreshed after every state, including ones the switch ignores.
			m_statusLbl.Text = m_manager.GetStateDescriptionForUpdateForm();
		}

		// Eventhandler.
		private void m_manager_StateChangedEvent()
		{
			m_UpdateView();
		}

		// Eventhandler.
		private void m_cancelBtn_Click(object sender, EventArgs e)
		{
			// The manager is cancelled before the form closes, so no further state events are
			// acted on for this run.
			m_manager.Cancel();
			Close();
			DialogResult = DialogResult.Cancel;
		}

		// Eventhandler.
		// Depending on actual state do corresponding action.
		private void m_updateBtn_Click(object sender, EventArgs e)
		{
			// Each case matches the button text set in m_UpdateView for that state. TryAgain
			// repeats the step that failed, either CheckUpdate or Download.
			switch (m_manager.State)
			{
				case UpdateState.None:
					// Should not happen because UpdateForm buttons are allowed only after Update() call.
					break;

				case UpdateState.CheckUpdateStarted:
					// Should not happen because UpdateForm buttons are disabled during this state.
					break;

				case UpdateState.CheckUpdateCompleted:
					m_manager.Download();
					break;

				case UpdateState.CheckUpdateFailed:
					m_manager.CheckUpdate();
					break;

				case UpdateState.DownloadStarted:
					// Run in background closes the form with OK without calling Cancel, so the
					// download in the manager continues.
					Close();
					DialogResult = DialogResult.OK;
					break;

				case UpdateState.DownloadCompleted:
					if (!m_manager.IsPluginUpdater)
					{
						m_manager.Install();
					}
					else
					{
						// Update form just has to confirm message displayed by SWP plugin form.
						Close();
						DialogResult = DialogResult.OK;
					}

					break;

				case UpdateState.DownloadFailed:
					m_manager.Download();
					break;

				default:
					break;
			}
		}

		// Eventhandler.
		// Called when form was shown.
		private void m_UpdateFormOnShown(object sender, EventArgs e)
		{
			// Perform update of form shown for the first time.
			m_UpdateView();
		}

		// Releases the unmanaged resources used by the Form and optionally releases the managed resources.
		protected override void Dispose(bool disposing)
		{
			// Designer components and the event subscription are released only on an explicit
			// dispose, not on finalization.
			if ((disposing) && (m_components != null))
			{
				m_components.Dispose();
			}

			if (disposing)
			{
				// A new delegate for the same instance method compares equal to the subscribed
				// one, so this removes the original handler.
				m_manager.StateChangedEvent -= new StateChangedEventHandler(m_manager_StateChangedEvent);
			}

			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code

		// Required method for Designer support - do not modify the contents of this method with the code editor.
		private void InitializeComponent()
		{
			this.m_updateBtn = new System.Windows.Forms.Button();
			this.m_cancelBtn = new System.Windows.Forms.Button();
			this.m_tableLayoutPanel = new FenroNor.PlantToolsCommon.DBufferedTableLayoutPanel();
			this.m_panel1 = new FenroNor.PlantToolsCommon.DBufferedPanel();
			this.m_statusLbl = new System.Windows.Forms.Label();
			this.m_animationPicBox = new FenroNor.PlantToolsCommon.AnimatedPictureBox();
			this.m_progressBar = new System.Windows.Forms.ProgressBar();
			this.m_disableAutomaticUpdateChkBox = new System.Windows.Forms.CheckBox();
			this.m_tableLayoutPanel.SuspendLayout();
			this.m_panel1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.m_animationPicBox)).BeginInit();
			this.SuspendLayout();
			// 
			// m_updateBtn
			// 
			this.m_updateBtn.Location = new System.Drawing.Point(0, 6);
			this.m_updateBtn.Name = "m_updateBtn";
			this.m_updateBtn.Size = new System.Drawing.Size(124, 23);
			this.m_updateBtn.TabIndex = 2;
			this.m_updateBtn.Text = "Update";
			this.m_updateBtn.UseVisualStyleBackColor = true;
			this.m_updateBtn.Click += new System.EventHandler(this.m_updateBtn_Click);
			// 
			// m_cancelBtn
			// 
			this.m_cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.m_cancelBtn.Location = new System.Drawing.Point(130, 6);
			this.m_cancelBtn.Name = "m_cancelBtn";
			this.m_cancelBtn.Size = new System.Drawing.Size(123, 23);
			this.m_cancelBtn.TabIndex = 1;
			this.m_cancelBtn.Text = "Cancel";
			this.m_cancelBtn.UseVisualStyleBackColor = true;
			this.m_cancelBtn.Click += new System.EventHandler(this.m_cancelBtn_Click);
			// 
			// m_tableLayoutPanel
			// 
			this.m_tableLayoutPanel.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
									| System.Windows.Forms.AnchorStyles.Left)
									| System.Windows.Forms.AnchorStyles.Right)));
			this.m_tableLayoutPanel.AutoSize = true;
			this.m_tableLayoutPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.m_tableLayoutPanel.BackColor = System.Drawing.Color.Transparent;
			this.m_tableLayoutPanel.ColumnCount = 2;
			this.m_tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.m_tableLayoutPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.m_tableLayoutPanel.Controls.Add(this.m_panel1, 1, 3);
			this.m_tableLayoutPanel.Controls.Add(this.m_statusLbl, 1, 0);
			this.m_tableLayoutPanel.Controls.Add(this.m_animationPicBox, 0, 0);
			this.m_tableLayoutPanel.Controls.Add(this.m_progressBar, 1, 1);
			this.m_tableLayoutPanel.Controls.Add(this.m_disableAutomaticUpdateChkBox, 1, 4);
			this.m_tableLayoutPanel.Location = new System.Drawing.Point(0, 0);
			this.m_tableLayoutPanel.Name = "m_tableLayoutPanel";
			this.m_tableLayoutPanel.Padding = new System.Windows.Forms.Padding(10, 20, 15, 15);
			this.m_tableLayoutPanel.RowCount = 5;
			this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.m_tableLayoutPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.m_tableLayoutPanel.Size = new System.Drawing.Size(323, 163);
			this.m_tableLayoutPanel.TabIndex = 0;
			// 
			// m_panel1
			// 
			this.m_panel1.AutoSize = true;
			this.m_panel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.m_panel1.Controls.Add(this.m_cancelBtn);
			this.m_panel1.Controls.Add(this.m_updateBtn);
			this.m_panel1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_panel1.Location = new System.Drawing.Point(49, 96);
			this.m_panel1.Margin = new System.Windows.Forms.Padding(3, 20, 3, 0);
			this.m_panel1.Name = "m_panel1";
			this.m_panel1.Size = new System.Drawing.Size(256, 32);
			this.m_panel1.TabIndex = 3;
			// 
			// m_statusLbl
			// 
			this.m_statusLbl.AutoSize = true;
			this.m_statusLbl.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_statusLbl.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.m_statusLbl.Location = new System.Drawing.Point(49, 20);
			this.m_statusLbl.Name = "m_statusLbl";
			this.m_statusLbl.Size = new System.Drawing.Size(256, 36);
			this.m_statusLbl.TabIndex = 0;
			this.m_statusLbl.Text = "Status";
			this.m_statusLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// m_animationPicBox
			// 
			this.m_animationPicBox.Location = new System.Drawing.Point(13, 23);
			this.m_animationPicBox.Name = "m_animationPicBox";
			this.m_animationPicBox.Size = new System.Drawing.Size(30, 30);
			this.m_animationPicBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
			this.m_animationPicBox.TabIndex = 2;
			this.m_animationPicBox.TabStop = false;
			// 
			// m_progressBar
			// 
			this.m_progressBar.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_progressBar.Location = new System.Drawing.Point(49, 61);
			this.m_progressBar.Margin = new System.Windows.Forms.Padding(3, 5, 3, 3);
			this.m_progressBar.Name = "m_progressBar";
			this.m_progressBar.Size = new System.Drawing.Size(256, 12);
			this.m_progressBar.Step = 1;
			this.m_progressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
			this.m_progressBar.TabIndex = 3;
			// 
			// m_disableAutomaticUpdateChkBox
			// 
			this.m_disableAutomaticUpdateChkBox.AutoSize = true;
			this.m_disableAutomaticUpdateChkBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.m_disableAutomaticUpdateChkBox.Location = new System.Drawing.Point(52, 128);
			this.m_disableAutomaticUpdateChkBox.Margin = new System.Windows.Forms.Padding(6, 0, 3, 3);
			this.m_disableAutomaticUpdateChkBox.Name = "m_disableAutomaticUpdateChkBox";
			this.m_disableAutomaticUpdateChkBox.Size = new System.Drawing.Size(253, 17);
			this.m_disableAutomaticUpdateChkBox.TabIndex = 4;
			this.m_disableAutomaticUpdateChkBox.Text = "Disable automatic update check";
			this.m_disableAutomaticUpdateChkBox.UseVisualStyleBackColor = true;
			// 
			// UpdateForm
			// 
			this.AcceptButton = this.m_updateBtn;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.AutoSize = true;
			this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.CancelButton = this.m_cancelBtn;
			this.ClientSize = new System.Drawing.Size(324, 168);
			this.Controls.Add(this.m_tableLayoutPanel);
			this.DoubleBuffered = true;
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MaximumSize = new System.Drawing.Size(330, 800);
			this.MinimizeBox = false;
			this.MinimumSize = new System.Drawing.Size(330, 125);
			this.Name = "UpdateForm";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Update";
			this.Shown += new System.EventHandler(this.m_UpdateFormOnShown);
			this.m_tableLayoutPanel.ResumeLayout(false);
			this.m_tableLayoutPanel.PerformLayout();
			this.m_panel1.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.m_animationPicBox)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion
		// Required designer variable.
		private System.ComponentModel.IContainer m_components = null;

		// Output.
		private DBufferedTableLayoutPanel m_tableLayoutPanel;
		private Label m_statusLbl;
		private Button m_updateBtn;
		private Button m_cancelBtn;
		private AnimatedPictureBox m_animationPicBox;
		private ProgressBar m_progressBar;
		private DBufferedPanel m_panel1;
		private CheckBox m_disableAutomaticUpdateChkBox;

		// Input.
		private readonly UpdateManager m_manager;
	}
}
