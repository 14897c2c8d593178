/*
 * Writes to the trace output the App.IdReference entries for the document's project identifier
 * GUID: a header with the GUID, then each key in brackets followed by the ToString of each of its
 * entries. It runs in read-only transaction mode and changes nothing in the document.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB;
using System;
using System.Diagnostics;
using System.Diagnostics;

namespace MivaRia
{
    [Transaction(TransactionMode.ReadOnly)]
    class CmdDisplayIdReferenceDict : Autodesk.Revit.UI.IExternalCommand
    {
        static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(Autodesk.Revit.UI.IExternalCommand));

        public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
        {

            Autodesk.Revit.DB.Document doc = commandData.Application.ActiveUIDocument.Document;

            string prnamespace = "GUID_project_identifier";
            Guid projectIdentifier_Guid = Guid.Empty;
            // The GUID read here picks which entry of App.IdReference is listed.
            DalroMex.NamedGuidStorage.Get(doc, prnamespace, out projectIdentifier_Guid, true);

            try
            {
                Trace.WriteLine(String.Format("\r\nopeningIdReference[{0}]", projectIdentifier_Guid));
                foreach (var key in App.IdReference[projectIdentifier_Guid])
                {
                    Trace.WriteLine(String.Format("[{0}]",key.Key));
                    foreach (var openingIdReference in App.IdReference[projectIdentifier_Guid][key.Key])
                    {
                        Trace.WriteLine(openingIdReference.ToString());
                    }
                }

            }
            catch (Exception ex)
            {
                // Errors are only traced; the command reports Succeeded either way.
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }

            return Autodesk.Revit.UI.Result.Succeeded;
        }
    }
}
