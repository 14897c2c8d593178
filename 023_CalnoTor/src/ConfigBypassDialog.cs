/*
 * A Revit external command that checks the license and then shows the bypass settings form
 * modally, centred on its parent. A failed license check returns Cancelled. If building or showing
 * the form throws, the error is written to the trace output with a timestamp and stack trace, and
 * the command returns Failed. Otherwise it returns Succeeded.
 */
using System;
using System.Diagnostics;
using System.Windows.Interop;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Document = Autodesk.Revit.DB.Document;
using CalnoTor;

namespace CalnoTor
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class ConfigBypassDialog : IExternalCommand
    {
        /// <summary>
        /// Logger
        /// </summary>
        private static readonly log4net.ILog log =
            log4net.LogManager.GetLogger(typeof(ConfigDialog));

        public Result Execute(
          ExternalCommandData commandData,
          ref string message,
          ElementSet elements)
        {
            log.Debug("Start logging ConfigDialog");
            var uiApp = commandData.Application;
            var uiDoc = uiApp.ActiveUIDocument;
            Document doc = uiDoc.Document;
            // The license is checked before any UI is created, so the form never opens without a
            // valid license.
            if (!DalroMex.Manager.Instance.IsValidLicense(false)) return Result.Cancelled;

            try
            {
                using (ConfigBypassDlg dlg = new ConfigBypassDlg(doc))
                {
                    dlg.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
                    dlg.ShowDialog();
                    dlg.Dispose();
                }
                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
            return Result.Failed;
        }
    }
}
