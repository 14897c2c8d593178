using System;
using System.IO;

using System.Reflection;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using System.Diagnostics;
using System.Linq;
using System.Collections.Generic;
using Autodesk.Revit.Attributes;
using DalroMex;

namespace OpeningsTransfer
{
    //
    // Provides implementation of ExternalCommand for exporting openings
    //
    [Transaction(TransactionMode.Manual)]
    public class ExportOpeningsToDatabase : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message,
            ElementSet elements)
        {
            // Loads the log4net configuration from the XML file next to the add-in on every run of
            // this command.
            log4net.Config.XmlConfigurator.Configure(
                new FileInfo(Path.Combine(Path.GetDirectoryName(
                    Assembly.GetExecutingAssembly().Location),
                      "VelvaTro.log4net.xml")));

            // Returns Cancelled without opening any window when the license check fails.
            if (!Manager.Instance.IsValidLicense(false))
                return Result.Cancelled;
            return Run(commandData, ref message);
        }

        internal Result Run(ExternalCommandData commandData, ref string message)
        {
            UIApplication uiApp = commandData.Application;
            UIDocument uiDoc = uiApp.ActiveUIDocument;
            Document dBdata = uiDoc.Document;

            Dictionary<string, double> projectLevels = new Dictionary<string, double>();
            try
            {
                //Read project levels
                using (FilteredElementCollector levelCollector = new FilteredElementCollector(dBdata))
                {
                    using (ElementClassFilter levelFilter = new ElementClassFilter(typeof(Level)))
                    {
                        // Levels are added in order of rising elevation. Two levels with the same
                        // name make Add throw, which the catch below reports as a failure.
                        foreach (Level lvl in
                            levelCollector.WherePasses(levelFilter).Cast<Level>().OrderBy(
                            e => e.Elevation))
                        {
                            projectLevels.Add(lvl.Name, lvl.Elevation);
                        }
                    }
                }

                App.OpeningsList = OpeningsTransferHelper.ReadElementParameters(dBdata);
                // Any open read window is closed before the write window is shown.
                if (App.ThisApp.MyOTReadForm != null) App.ThisApp.MyOTReadForm.Close();
                App.ThisApp.ShowOTWriteForm(commandData.Application, 
                    App.OpeningsList.Values.ToList(), projectLevels);
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                message = ex.Message;
                return Result.Failed;
            }
            finally
            {
                // The finally block runs even after an exception. For a saved model it deletes the "<model name>_Families" folder next to FileName,
                // e.g. for House.rvt that is ...\House_Families.
                if (App.ThisApp.FileName != null && !string.IsNullOrEmpty(dBdata.PathName))
                {
                    string tmpD = Path.GetDirectoryName(App.ThisApp.FileName);
                    string fName = Path.GetFileNameWithoutExtension(dBdata.PathName);
                    tmpD = Path.Combine(tmpD, fName);
                    tmpD += "_Families";
                    if (Directory.Exists(tmpD))
                    {
                        Directory.Delete(tmpD, true);
                    }
                }
            }

            // Returns Succeeded when the body completed; an exception returns Failed with its message.
            return Result.Succeeded;
        }
    }
}
