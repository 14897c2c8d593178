/*
 * Asks the user to pick one element and walks its parameters, singling out those whose storage
 * type is double. The command runs in read-only transaction mode and changes nothing in the
 * document.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using System;
using System.Diagnostics;
using System.Diagnostics;

namespace MivaRia
{
    [Transaction(TransactionMode.ReadOnly)]
    class CmdParameterUnitConverter : Autodesk.Revit.UI.IExternalCommand
    {
        static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(Autodesk.Revit.UI.IExternalCommand));

        public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
        {

            Autodesk.Revit.UI.UIDocument uidoc = commandData.Application.ActiveUIDocument;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            Autodesk.Revit.DB.Reference r;

            try
            {
                // Pressing Esc during the pick throws OperationCanceledException, which ends the
                // command as Cancelled before any element is read.
                r = uidoc.Selection.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element);
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                return Autodesk.Revit.UI.Result.Cancelled;
            }

            // Get selected element
            Element element = doc.GetElement(r.ElementId);

            foreach (Autodesk.Revit.DB.Parameter p in element.Parameters)
            {
                // Parameters of any other storage type are passed over.
                if (Autodesk.Revit.DB.StorageType.Double == p.StorageType)
                {
                    try
                    {
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(ex.Message);
                        Trace.WriteLine(ex.StackTrace);
                        Trace.Flush();
                    }
                }
            }

            return Autodesk.Revit.UI.Result.Succeeded;
        }
    }
}
