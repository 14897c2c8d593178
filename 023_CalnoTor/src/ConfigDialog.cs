/*
 * A Revit external command that collects the window family names needed by the main settings
 * dialog and then shows that dialog. After the license check, it stores the active document in
 * Data and reloads Configuration and Data. It then finds which open documents are links of this
 * model and collects each one's levels. Data.LinkedWindows decides whether window family names
 * come from those linked documents or from the active one. Any result from the dialog other than
 * true returns Failed, and so does an exception, whose message is passed back to Revit.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Document = Autodesk.Revit.DB.Document;
using CalnoTor;

namespace CalnoTor
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class ConfigDialog : IExternalCommand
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
            var uidoc = commandData.Application.ActiveUIDocument;
            Document doc = uidoc.Document;
            if (!DalroMex.Manager.Instance.IsValidLicense(false)) return Result.Cancelled;

            Data.Doc = doc;
            try
            {
                Configuration.InitConfiguration(typeof(CalnoTor.App).Assembly.Location);
                Data.ObtainData(doc);

                using (var collector = new FilteredElementCollector(doc))
                {
                    // Each link type's external reference is turned into the path a user sees, so
                    // it can be compared with Document.PathName below.
                    var linkedFileNames = collector.OfClass(typeof(RevitLinkType))
                        .Select(x => x.GetExternalFileReference())
                        .Select(x => ModelPathUtils.ConvertModelPathToUserVisiblePath(x.GetAbsolutePath()))
                        .ToList();

                    // Only links that are open in this session are in Application.Documents, and
                    // the path match is an exact, case-sensitive string comparison.
                    var linksDocs = doc.Application.Documents
                        .Cast<Document>()
                        .Where(x => linkedFileNames.Any(fileName => x.PathName.Equals(fileName)))
                        .ToList();



                    var linkInfoLevels = new List<Tuple<Document, List<Level>>>();
                    foreach (var linkedDoc in linksDocs)
                    {
                        using (var fc = new FilteredElementCollector(linkedDoc))
                        {
                            // Each linked document is paired with its levels, sorted from lowest
                            // to highest elevation.
                            var linkedLevels = fc.OfClass(typeof(Level)).OfType<Level>()
                                .OrderBy(lev => lev.Elevation).ToList();
                            linkInfoLevels.Add(new Tuple<Document, List<Level>>(linkedDoc, linkedLevels));
                        }
                    }






                    var windowsFamilyName = new List<string>();

                    if (Data.LinkedWindows)
                    {
                        foreach (var link in linkInfoLevels)
                        {
                            using (var fc = new FilteredElementCollector(link.Item1))
                            {
                                // Distinct and sorting apply to each link separately. A family
                                // used in two links therefore appears twice, and the list is
                                // grouped by link rather than sorted as a whole.
                                windowsFamilyName.AddRange(fc.OfClass(typeof(FamilyInstance)).
                                    WhereElementIsNotElementType().OfCategory(BuiltInCategory.OST_Windows).Cast<FamilyInstance>()
                                    .Select(x => x.Symbol.Family.Name)
                                    .Distinct().OrderBy(x => x).ToList());
                            }
                        }
                    }
                    else
                    {
                        using (var fc = new FilteredElementCollector(doc))
                        {
                            windowsFamilyName.AddRange(fc.OfClass(typeof(FamilyInstance)).
                                WhereElementIsNotElementType().OfCategory(BuiltInCategory.OST_Windows).Cast<FamilyInstance>()
                                .Select(x => x.Symbol.Family.Name)
                                .Distinct().OrderBy(x => x).ToList());
                        }
                    }

                    ConfigHZK dialog = new ConfigHZK(uidoc, windowsFamilyName);
                    // ShowDialog returns a nullable bool, so closing without a true result counts
                    // as Failed.
                    if (dialog.ShowDialog() != true) return Result.Failed;
                }
            }
            catch (Exception ex)
            {
                // Any exception is written to the trace output, and the command returns Failed.
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                // message returns the exception text to Revit along with the Failed result.
                message = ex.Message;
                return Result.Failed;
            }
            return Result.Succeeded;
        }
    }
}
