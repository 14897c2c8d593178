/*
 * Revit command that checks the licence and then shows the Settings form as a modal dialog centred
 * on its parent. Closing the dialog by any means gives Succeeded. An exception while the dialog is
 * shown is written to the trace listeners and gives Failed.
 */
using System;
using System.Diagnostics;
using System.Windows.Forms;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using EvroTix;
using DalroMex;
using Referenced_Element_Planer.Forms;
using Referenced_Element_Planer.Resources;

namespace Referenced_Element_Planer
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class ConfigDialog : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            var doc = commandData.Application.ActiveUIDocument.Document;

            var manager = DalroMex.Manager.Instance;
            // When IsValidLicense on the shared Manager instance returns false, the command ends
            // as Cancelled without showing the form or setting message.
            if (!manager.IsValidLicense(false))
            {
                return Result.Cancelled;
            }

            return Run(commandData);
        }

        /// <summary>
        /// The command after the licence check: shows the settings dialog.
        /// </summary>
        internal Result Run(ExternalCommandData commandData)
        {
            var data = new Data();
            try
            {

                using (var form = new Settings())
                {
                    form.StartPosition = FormStartPosition.CenterParent;
                    // ShowDialog blocks until the form closes. Its DialogResult is not read, so OK
                    // and Cancel lead to the same result.
                    form.ShowDialog();
                    form.Dispose();
                }
                return Result.Succeeded;
            }
            catch (Exception e)
            {
                // A failure while showing the dialog is only traced, and the command fails.
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
                Trace.Indent();
                Trace.WriteLine(e.StackTrace);
                Trace.Unindent();
                Trace.Flush();

            }

            return Result.Failed;
        }
    }
}
