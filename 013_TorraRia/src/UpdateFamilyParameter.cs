using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using log4net;
using UIApp = Autodesk.Revit.UI.UIApplication;
using RevitApp = Autodesk.Revit.ApplicationServices.Application;
using Microsoft.Win32;
using System.Windows.Forms;
using DalroMex;
using FamilyLoader;

namespace TorraRia
{
    [Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)]
    public class UpdateFamilyParameter : IExternalCommand
    {
        static readonly ILog log = LogManager.GetLogger(typeof(UpdateFamilyParameter));
        /// <summary>
        /// Initialised to the add-in folder and overwritten from the registry when a saved path
        /// exists.
        /// </summary>
        private static string m_family_folder = Path.GetDirectoryName(typeof(UpdateFamilyParameter).Assembly.Location);

        /// <summary>
        /// Öffnet das UpdateFamilieParameterFenster
        /// </summary>
        /// <param name="commandData"></param>
        /// <param name="message"></param>
        /// <param name="elements"></param>
        /// <returns></returns>
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            //Check if license for magicWall is valid. If not add-in will not execute.
            if (!Manager.Instance.IsValidLicense(false))
            {
                // return result cancelled because add-in was properly loaded
                // but magicWall license is invalid
                return Result.Cancelled;
            }
            return Run(commandData, ref message);
        }

        /// <summary>
        /// The command's work once the licence check has passed.
        /// </summary>
        internal Result Run(ExternalCommandData commandData, ref string message)
        {
            UIApp uiapp = commandData.Application;
            UIDocument uidoc = uiapp.ActiveUIDocument;
            RevitApp app = uiapp.Application;
            Document doc = uidoc.Document;

            try
            {
                //read last familyfolder from Registry
                RegistryKey registry = Registry.CurrentUser.OpenSubKey(
                    "SOFTWARE\\RALDERIO\\REVIT\\2018\\UpdateFamilyParameter\\Parameter", true);
                
                if (registry != null)
                {
                    var path = registry.GetValue("fromPath");
                    if (path != null)
                        m_family_folder = path.ToString();
                    registry.Close();
                }

                DialogParameterUpdateFamily dlg = new DialogParameterUpdateFamily(uiapp);
                // Modeless: the command returns Succeeded at once.
                dlg.Show();
            }
            catch (Exception ex)
            { Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message)); Trace.Indent(); Trace.WriteLine(ex.StackTrace); Trace.Unindent(); Trace.Flush(); message = ex.Message; return Result.Failed; }

            return Result.Succeeded;
        }

    }
}
