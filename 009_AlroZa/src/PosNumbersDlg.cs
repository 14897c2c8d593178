/*
 * Main Windows Forms window of the position numbers tool, which hosts the WPF PosNumbers control
 * in an ElementHost and passes update and enable or disable calls on to it. Requests from the UI
 * are stored in the shared RequestHandler and then the Revit ExternalEvent is raised so that Revit
 * runs them later through the handler. Closing the window also asks for the tooltip form to be
 * closed.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using log4net;
using Autodesk.Revit.UI;
using VelvaTro_Utils;

namespace AlroZa
{
  /// <summary>
  /// Windows Forms window hosting the position numbers dialog.
  /// </summary>
  public partial class PosNumbersDlg : Form
  {
    private static readonly ILog log = LogManager.GetLogger(typeof( PosNumbersDlg ));
    private static readonly string m_addInPath = typeof(App).Assembly.Location;

    public UIApplication UiApp { get; }
    public RequestHandler Handler { get; }
    public ExternalEvent ExEvent { get; }
    public PosNumbers ChildForm;

    public PosNumbersDlg(UIApplication uiapp, ExternalEvent exEvent, RequestHandler handler)
    {
      InitializeComponent();

      UiApp = uiapp;
      Handler = handler;
      ExEvent = exEvent;

      // Create child form
      elementHost1.Child = new PosNumbers(this);                               // Übergibt Referenz (PosNumbersDlg) an PosNumbers
      ChildForm = elementHost1.Child as PosNumbers;                            // Übergibt Referenz (UserControl) des ElementHost-Fensters

      ClientSize = new Size(600, 400);
    }

    public void MakeRequest(ExchangeRequest request)
    {
      // Without a handler the request is dropped; it must be stored before Raise so the handler
      // finds it when Revit calls back.
      if (Handler == null) return;
      Handler.Request.MakeXRequest(request);
      ExEvent.Raise();
    }

    public void updateDialog(string plantName = null, string sysAbbrev = null)
    {
      ChildForm.updateDialog(plantName, sysAbbrev);
    }

    public void enableFormControls(System.Collections.Generic.List<PosNumberDlgControls> ctrls)
    {
      ChildForm.enableFormControls(ctrls);
    }

    public void disableFormControls()
    {
      ChildForm.disableFormControls();
    }

    /// <summary>
    /// Runs on every way the window is closed; a failing close request is only logged and does not
    /// stop the close.
    /// </summary>
    private void PosNumbersDlg_FormClosing(object sender, FormClosingEventArgs e)
    {
      try
      {
        var request = new ExchangeRequest { ReqId = RequestId.CloseTooltipForm };
        MakeRequest(request);
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }
  }
}
