/*
 * Two Revit external commands check a license and then open one of the add-in's settings windows.
 * ConfigDialog's Run stores the active document in Data, sets up configuration from the add-in
 * assembly's location, and gathers window family names. Depending on Data.LinkedWindows, those
 * names come from the loaded linked documents or from the host document, and they are passed to
 * the ConfigHZK window. ConfigBypassDialog follows the same license-then-Run pattern but only
 * opens ConfigBypass for the active document. In both commands an exception is written to the
 * trace output, copied into message and returned as Result.Failed.
 */
using System;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System.Windows.Forms;
using System.Configuration;
using System.Diagnostics;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.Attributes;
using log4net;




namespace SOLNENIA
{
    /// <summary>
    /// Manual transaction mode means Revit opens no transaction around the command, so any model
    /// change must start its own.
    /// </summary>
    [TransactionAttribute(TransactionMode.Manual),RegenerationAttribute(RegenerationOption.Manual)]
    public class ConfigDialog:IExternalCommand
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(ConfigDialog));

         public Result Execute(ExternalCommandData commandData,ref string message,ElementSet elements)
         {
             log.Debug("Start logging ConfigDialog");

             // A failed license check returns Cancelled rather than Failed, so Revit reports no
             // error, and Run is never reached.
             if (!DalroMex.Manager.Instance.IsValidLicense(false))
             {
                 return Result.Cancelled;
             }
             return Run(commandData, ref message);
         }

         /// <summary>
         /// The command after the licence check.
         /// </summary>
         internal Result Run(ExternalCommandData commandData, ref string message)
         {
             UIDocument uiDoc=commandData.Application.ActiveUIDocument;
             Document doc= uiDoc.Document;
             Data.Doc = doc;
             try
             {
                 Configuration.InitConfiguration(typeof(App).Assembly.Location);
                 Data.ObtainData(doc);
                 IList<string> linkedFileNames = null;

                 using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                 {
                     // Paths come from each RevitLinkType's external file reference. A link is
                     // matched to an open Document only when d.PathName equals that user-visible
                     // path exactly (ordinal, case-sensitive), so unloaded links, or links opened
                     // under another spelling of the path, contribute no levels or windows.
                     var linkFileRef = collector.OfClass(typeof(RevitLinkType)).Select(x => x.GetExternalFileReference());
                      linkedFileNames = linkFileRef.Select(x => ModelPathUtils.ConvertModelPathToUserVisiblePath(x.GetAbsolutePath())).ToList();
                     // Find the Document of the linked file
                     var linkedDocs = doc.Application.Documents.Cast<Document>().Where(d => linkedFileNames.Any(fileName => d.PathName.Equals(fileName))).ToList();
                     // Each tuple pairs one matched linked document with its levels sorted by
                     // ascending elevation.
                     var linkedLevel = new List<Tuple<Document, List<Level>>>();
                     linkedDocs.ForEach((d) =>
                     {
                         using (FilteredElementCollector collectorLinked = new FilteredElementCollector(d))
                         {
                             var allLevels = collectorLinked.OfClass(typeof(Level)).OfType<Level>()
                             .OrderBy(lev => lev.Elevation).ToList();
                             linkedLevel.Add(new Tuple<Document, List<Level>>(d, allLevels));
                         }
                     });
                     List<string> fams = new List<string>();
                     // The two branches are exclusive: in linked mode the host's own windows are
                     // not collected, and otherwise linked windows are ignored.
                     if(Data.LinkedWindows)
                     {
                        foreach (var tu in linkedLevel)
                        {
                             using (FilteredElementCollector lcollector = new FilteredElementCollector(tu.Item1))
                             {
                                 // Distinct and OrderBy run per linked document. The combined list
                                 // can therefore repeat a name and is sorted only within each
                                 // link's block: links A {W2, W1} and B {W1} give W1, W2, W1.
                                 fams.AddRange(lcollector.OfClass(typeof(FamilyInstance)).WhereElementIsNotElementType().OfCategory(BuiltInCategory.OST_Windows).Cast<FamilyInstance>().Select(x => x.Symbol.Family.Name).Distinct().OrderBy(x => x).ToList());
                             }
                        }

                        
                         
                     }
                     else
                     {
                         using (FilteredElementCollector lcollector = new FilteredElementCollector(doc))
                         {
                             // This takes the family name of each placed window's type in the host
                             // model, without duplicates and in alphabetical order.
                             fams.AddRange(lcollector.OfClass(typeof(FamilyInstance)).WhereElementIsNotElementType().OfCategory(BuiltInCategory.OST_Windows).Cast<FamilyInstance>().Select(x => x.Symbol.Family.Name).Distinct().OrderBy(x => x).ToList());

                         }
                     }
                     ConfigHZK dlg = new ConfigHZK(uiDoc,fams);
                     // ShowDialog returns bool?, so both false and null (closed without
                     // confirming) map to Failed.
                     if (dlg.ShowDialog() != true)
                         return Result.Failed;
                 }
             }
             catch (Exception e)
             {
                // Exceptions are written to the trace output and reported through message, so the
                // command returns Failed.
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
                Trace.Indent();
                Trace.WriteLine(e.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                message = e.Message;
                return Result.Failed;
           
             }
         // Reached only when the ConfigHZK window was confirmed and nothing threw.
         return Result.Succeeded;
         }

    }
    [TransactionAttribute(TransactionMode.Manual), RegenerationAttribute(RegenerationOption.Manual)]
    public class ConfigBypassDialog:IExternalCommand
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(ConfigDialog));

         public Result Execute(ExternalCommandData commandData,ref string message,ElementSet elements)
         {
             log.Debug("Start logging ConfigDialog");
             if (!DalroMex.Manager.Instance.IsValidLicense(false))
             {
                 return Result.Cancelled;
             }
             return Run(commandData, ref message);
         }

         /// <summary>
         /// The command after the licence check.
         /// </summary>
         internal Result Run(ExternalCommandData commandData, ref string message)
         {
             Document doc= commandData.Application.ActiveUIDocument.Document;
             try
             {
                 ConfigBypass dlg=new ConfigBypass(doc);
                 // The dialog's result is not inspected, so Succeeded is returned whether the
                 // window was confirmed or simply closed.
                 dlg.ShowDialog();

             }
             catch (Exception e)
             {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
                Trace.Indent();
                Trace.WriteLine(e.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                message = e.Message;
                return Result.Failed;
           
             }
         return Result.Succeeded;
         }

    }
}
