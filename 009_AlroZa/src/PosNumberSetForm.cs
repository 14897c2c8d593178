/*
 * Tool window that hosts the PosNumberSet WPF control through an ElementHost and holds the
 * RequestHandler, ExternalEvent and parent PosNumbers form the control reads through its
 * FormsWindow reference. The constructor stores these before creating the child, titles the window
 * with the selected plant and places it next to the mouse cursor.
 */
using Autodesk.Revit.UI;
using log4net;
using System.Drawing;
using System.Windows.Forms;

namespace AlroZa
{
  /// <summary>
  /// Form
  /// </summary>
  public class PosNumberSetForm : System.Windows.Forms.Form
  {
    private static readonly log4net.ILog
log = log4net.LogManager.GetLogger(typeof(PosNumberSetForm));
    public PosNumberSet ChildForm;

    public RequestHandler Handler { get; private set; }
    public ExternalEvent ExEvent { get; private set; }
    public PosNumbers PosNumbersForm { get; private set; }

    /// <summary>
    /// initialisiert die PosnumberPopupForms
    /// </summary>
    /// <param name="exEvent"></param>
    /// <param name="handler"></param>
    public PosNumberSetForm(PosNumbers posNumbersForm, ExternalEvent exEvent, RequestHandler handler)
    {
      InitializeComponent();
      Handler = handler;
      ExEvent = exEvent;
      PosNumbersForm = posNumbersForm;
      
      
      
      // The child keeps this form as FormsWindow and reaches Handler, ExEvent and PosNumbersForm
      // through it.
      this.elementHost1.Child = new PosNumberSet(this);
      ChildForm = this.elementHost1.Child as PosNumberSet;
      // Title is null when the selected value is not a string.
      this.Text = posNumbersForm.ComboBox_selectPlant.SelectedValue as string;

      // set the size as appropriate
      this.ClientSize = new System.Drawing.Size(210, 172);
      // Manual placement at the cursor shifted 100 px right and 40 px up; the client size set just
      // above replaces the designer's 284 x 261.
      this.StartPosition = FormStartPosition.Manual;
      System.Drawing.Point pt = new System.Drawing.Point(Cursor.Position.X, Cursor.Position.Y);
      pt.X += 100;
      pt.Y -= 40;
      
      this.Location = pt;      
    }

    private void PosNumberSetForm_FormClosed(object sender, FormClosedEventArgs e)
    {
      
    }

    /// <summary> 
    /// Clean up any resources being used.
    /// </summary>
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
      this.elementHost1 = new System.Windows.Forms.Integration.ElementHost();
      this.SuspendLayout();
      // 
      // elementHost1
      // 
      this.elementHost1.Dock = System.Windows.Forms.DockStyle.Fill;
      this.elementHost1.Location = new System.Drawing.Point(0, 0);
      this.elementHost1.Name = "elementHost1";
      this.elementHost1.Size = new System.Drawing.Size(284, 261);
      this.elementHost1.TabIndex = 0;
      this.elementHost1.Text = "elementHost1";
      this.elementHost1.Child = null;
      // 
      // PosNumberSetForm
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(284, 261);
      this.ControlBox = false;
      this.Controls.Add(this.elementHost1);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "PosNumberSetForm";
      this.ShowIcon = false;
      this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
      this.Text = "PosNumberSetForm";
      this.TopMost = true;
      this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.PosNumberSetForm_FormClosed);
      this.ResumeLayout(false);

    }

    #endregion

    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.Integration.ElementHost elementHost1;
  } // class
}
