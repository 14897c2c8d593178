/*
 * A fixed, always-on-top WinForms tool window that hosts the PlantNamesChange WPF control and
 * holds the Revit ExternalEvent, the RequestHandler and the main PosNumbers form that the control
 * uses.
 */
using System.Configuration.Internal;
using System.Drawing;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using log4net;

namespace AlroZa
{
    public partial class PlantNamesChangeDlg : Form
    {
        public RequestHandler Handler { get; private set; }
        public ExternalEvent ExEvent { get; private set; }
        public PosNumbers PosNumbersForm { get; private set; }
        public PlantNamesChange ChildForm;

        private static readonly ILog log = LogManager.GetLogger(typeof(PlantNamesChangeDlg));
        /// <summary>
        /// The properties are assigned before the child control is created, because its constructor
        /// reads PosNumbersForm and calls MakeRequest through Handler and ExEvent. The window opens
        /// offset from the cursor: with the cursor at (500, 300) it is placed at (600, 260).
        /// </summary>
        public PlantNamesChangeDlg(PosNumbers posNumbersForm, ExternalEvent exEvent, RequestHandler handler)
        {
            InitializeComponent();
            Handler = handler;
            ExEvent = exEvent;
            PosNumbersForm = posNumbersForm;
            Text  = posNumbersForm.ComboBox_selectPlant.SelectedValue as string;
            elementHost1.Child = new PlantNamesChange(this);
            ChildForm = elementHost1.Child as PlantNamesChange;
            ClientSize = new Size(230, 150);
            StartPosition = FormStartPosition.Manual;
            var eW = Cursor.Position;
            eW.X += 100;
            eW.Y -= 40;
            Location = eW;
        }
    }
}
