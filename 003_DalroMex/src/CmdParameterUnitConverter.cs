/*
 * Lets the user pick one element inside a read-only command, then walks its parameters, handling
 * only those stored as doubles and sending any exception there to the trace output.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using System.Diagnostics;

namespace DalroMex
{
    [Transaction(TransactionMode.ReadOnly)]
    internal class CmdParameterUnitConverter : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            UIDocument uidoc = commandData.Application.ActiveUIDocument;
            Document doc = uidoc.Document;
            Reference room;
            try
            {
                // Pressing Esc during the pick throws OperationCanceledException, which ends the
                // command as Cancelled.
                room = uidoc.Selection.PickObject(ObjectType.Element);
            }
            catch (OperationCanceledException)
            {
                return Result.Cancelled;
            }
            foreach (Parameter param in doc.GetElement(room.ElementId).Parameters)
            {
                if (StorageType.Double == param.StorageType)
                {
                    try
                    {
                    }
                    catch(System.Exception e)
                    {
                        // Writes a line with a timestamp and the message, then the stack trace
                        // indented one level, and flushes so the listeners receive it at once.
                        Trace.WriteLine(string.Format("[{0}]:{1}", System.DateTime.Now, e.Message));
                        Trace.Indent();
                        Trace.WriteLine(e.StackTrace);
                        Trace.Unindent();
                        Trace.Flush();
                    }
                }
            }
            return Result.Succeeded;
        }
    }
}
