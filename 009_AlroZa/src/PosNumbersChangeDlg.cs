/*
 * Windows Forms tool window that hosts the WPF control for changing a position number, opened next
 * to the mouse cursor and holding the parent control, handler and external event that the hosted
 * control uses.
 */
using System.Drawing;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using log4net;
using Autodesk.Revit.UI;
using VelvaTro_Utils;

namespace AlroZa
{
  public partial class PosNumbersChangeDlg : Form
  {
    private static readonly ILog log = LogManager.GetLogger(typeof(PosNumbersDlg));
    public RequestHandler Handler { get; private set; }
    public ExternalEvent ExEvent { get; private set; }
    public PosNumbers PosNumbersForm { get; private set; }
    public PosNumbersChange ChildForm;

    public PosNumbersChangeDlg(PosNumbers posNumbersForm, ExternalEvent exEvent, RequestHandler handler)
    {
      InitializeComponent();

      Handler = handler;
      ExEvent = exEvent;
      PosNumbersForm = posNumbersForm;
      // The title holds the plant chosen in the parent control; the hosted control reads it back
      // as the first key of its duplicate check, and it is null when SelectedValue is not a
      // string.
      Text = posNumbersForm.ComboBox_selectPlant.SelectedValue as string;
      elementHost1.Child = new PosNumbersChange(this);
      ChildForm = elementHost1.Child as PosNumbersChange;

      ClientSize = new Size(230, 90);
      // Manual start position lets the Location set below take effect, so the window opens 100
      // pixels right of and 40 pixels above the cursor.
      StartPosition = FormStartPosition.Manual;
      // get current mouse position
      Point location = Cursor.Position;
      // offset location from the mouse position
      location.X += 100;
      location.Y -= 40;
      Location = location;
    }
  }
}
