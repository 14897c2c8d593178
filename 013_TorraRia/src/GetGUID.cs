using System;
using System.Collections.Generic;
using System.Diagnostics;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using log4net;
using UIApp = Autodesk.Revit.UI.UIApplication;
using System.Windows.Forms;


using DalroMex;
namespace TorraRia
{
    [Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)]
    public class GetGUID : IExternalCommand, IDisposable
    {
        static readonly ILog log = LogManager.GetLogger(typeof(GetGUID));

        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            //Check if license for magicWall is valid. If not add-in will not execute.
            if (!Manager.Instance.IsValidLicense(false))
            {
                // return result cancelled because add-in was properly loaded
                // but magicWall license is invalid
                return Result.Cancelled;
            }
            return Run(commandData);
        }

        /// <summary>
        /// The command's work once the licence check has passed.
        /// </summary>
        internal Result Run(ExternalCommandData commandData)
        {
            UIApp uiapp = commandData.Application;
            Document doc = uiapp.ActiveUIDocument.Document;

            List<Type> elemTypes = new List<Type>();
            elemTypes.Add(typeof(MEPCurve));
            elemTypes.Add(typeof(SpatialElement));
            
            // This instance is not used; ObtainData is called statically.
            TorraRia.Data info = new TorraRia.Data();

            //get selection EntityTypes and ParameterGroups (for not opened Documents)
            if (!(TorraRia.Data.ObtainData(doc)))
                return Result.Failed;

            
            try
            {
                using (DialogGetGUID dlg = new DialogGetGUID(uiapp))
                {
                    dlg.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
                    // Any result other than OK reports Cancelled; the using block still disposes the
                    // dialog.
                    if (System.Windows.Forms.DialogResult.OK != dlg.ShowDialog())
                        return Result.Cancelled;
                    // The using block disposes the dialog again; a second Dispose on a Form has no
                    // further effect.
                    dlg.Dispose();
                }
            }
            catch (Exception ex)
            { Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message)); Trace.Indent(); Trace.WriteLine(ex.StackTrace); Trace.Unindent(); Trace.Flush(); return Result.Cancelled; }

            return Result.Succeeded;
        }

        public void Dispose()
        {

            GC.SuppressFinalize(this);
        }
    }
}
