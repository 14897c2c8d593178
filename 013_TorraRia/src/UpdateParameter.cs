/*
 * Revit command that, after the licence check, loads data for the active document with
 * Data.ObtainData and then opens the DialogParameterUpdate window modelessly. It keeps a reference
 * to that window in App.DialogParameterUpdateForm. Failure to obtain data returns Failed, and an
 * exception while creating or showing the window is traced and returns Cancelled.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using log4net;
using UIApp = Autodesk.Revit.UI.UIApplication;
using DalroMex;

namespace TorraRia
{
    [Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)]
    public class UpdateParameter : IExternalCommand, IDisposable
    {

        static readonly ILog log = LogManager.GetLogger(typeof(UpdateParameter));
        static readonly String AddInPath = typeof(App).Assembly.Location;
        static readonly String AddinDirectory = Path.GetDirectoryName(AddInPath);
        private readonly FolderBrowserDialog m_folderBrowserDialog = new FolderBrowserDialog();


        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            //Check if license for magicWall is valid. If not add-in will not execute.
            if (!Manager.Instance.IsValidLicense(false))
            {
                // return result cancelled because add-in was properly loaded
                // but magicWall license is invalid
                return Result.Cancelled;
            }
            // Run does the work only after a valid licence; otherwise the command ends as
            // Cancelled.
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

            //get selection EntityTypes and ParameterGroups (for not opened Documents)
            if (!(Data.ObtainData(doc)))
                return Result.Failed;

            try
            {
                // Each run stores the new window in App, replacing any earlier reference. Show
                // returns at once, so the command finishes while the window stays open.
                App.DialogParameterUpdateForm = new DialogParameterUpdate(uiapp);
                App.DialogParameterUpdateForm.Show();
            }
            catch (Exception ex)
            { Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message)); Trace.Indent(); Trace.WriteLine(ex.StackTrace); Trace.Unindent(); Trace.Flush(); return Result.Cancelled; }

            return Result.Succeeded;
        }
        /// <summary>
        /// Releases the folder browser that this command instance owns.
        /// </summary>
        public void Dispose()
        {
            m_folderBrowserDialog.Dispose();
            GC.SuppressFinalize(this);
        }
    }
}
