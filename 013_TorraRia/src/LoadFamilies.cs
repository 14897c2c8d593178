/*
 * Revit command that, once the licence check passes, reads the last family folder from the
 * "fromPath" registry value into the static m_family_folder. It then prepares a folder browser
 * with that folder and shows the modal DialogShowStatus for the active document. A registry error
 * is only traced and does not stop the dialog from opening. The command reports success whatever
 * the dialog returns.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using log4net;
using UIApp = Autodesk.Revit.UI.UIApplication;
using RevitApp = Autodesk.Revit.ApplicationServices.Application;
using System.Windows.Forms;
using Microsoft.Win32;
using Autodesk.Revit.UI.Selection;
using DalroMex;

namespace TorraRia
{
    [Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)]
    public class LoadFamilies : IExternalCommand, IDisposable
    {
        static readonly ILog log = LogManager.GetLogger(typeof(LoadFamilies));
        static readonly String AddInPath = typeof(App).Assembly.Location;
        static readonly String AddinDirectory = Path.GetDirectoryName(AddInPath);

        private readonly FolderBrowserDialog m_folderBrowserDialog = new FolderBrowserDialog();
        /// <summary>
        /// Static, so a folder read from the registry persists between runs in the same session; it
        /// starts as the add-in's own folder.
        /// </summary>
        internal static string m_family_folder = Path.GetDirectoryName(typeof(LoadFamilies).Assembly.Location);

        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            //Check if license for magicWall is valid. If not add-in will not execute.
            if (!Manager.Instance.IsValidLicense(false))
            {
                // return result cancelled because add-in was properly loaded
                // but magicWall license is invalid
                return Result.Cancelled;
            }
            // Run is reached only with a valid licence; otherwise the command ends as Cancelled.
            return Run(commandData);
        }

        /// <summary>
        /// The command's work once the licence check has passed.
        /// </summary>
        internal Result Run(ExternalCommandData commandData)
        {
            //Get the active DB.
            UIApp uiapp = commandData.Application;
            UIDocument uidoc = uiapp.ActiveUIDocument;
            RevitApp app = uiapp.Application;
            Document doc = uidoc.Document;

            try
            {
                // This is the key that App.OnStartup creates; it is null when absent, and the
                // using block closes it.
                using (RegistryKey registry = Registry.CurrentUser.OpenSubKey("SOFTWARE\\RALDERIO\\REVIT\\2019\\FamilyLoader\\Parameter", true))
                if (registry != null)
                {
                    var path = registry.GetValue("fromPath");
                    // A missing value keeps the folder from an earlier run, or the default.
                    if (path != null)
                        m_family_folder = path.ToString();
                }
            }
            catch (Exception ex)
            { Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message)); Trace.Indent(); Trace.WriteLine(ex.StackTrace); Trace.Unindent(); Trace.Flush(); }

            m_folderBrowserDialog.Description = TorraRia.Resources.VelvaTro.selectFolder;
            m_folderBrowserDialog.SelectedPath = m_family_folder;

            m_folderBrowserDialog.ShowNewFolderButton = false;

            using (DialogShowStatus dialog = new DialogShowStatus(doc))
            {
                dialog.StartPosition = FormStartPosition.CenterScreen;
                // Modal, so the command returns only after the user closes the dialog.
                dialog.ShowDialog();
            }
            return Result.Succeeded;
        }

        /// <summary>
        /// Releases the folder browser owned by this command instance.
        /// </summary>
        public void Dispose()
        {
            m_folderBrowserDialog.Dispose();
            GC.SuppressFinalize(this);
        }

    }
}
