/*
 * Command that asks the user to pick one element and then walks that element's parameters,
 * singling out those stored as doubles. It runs in read-only transaction mode, so it cannot change
 * the document, and it reports Cancelled when the user aborts the pick.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using log4net;
using WinForms = System.Windows.Forms;

namespace ValviLix
{
    [TransactionAttribute(TransactionMode.ReadOnly)]
    class CmdParameterUnitConverter : IExternalCommand
    {
        /// <summary>
        /// The logger is keyed on IExternalCommand rather than this class, so its entries share a
        /// logger name with CreateTransitionPiece's.
        /// </summary>
        static readonly ILog log =
              LogManager.GetLogger(typeof(IExternalCommand));
        public Result Execute(ExternalCommandData commandData,
          ref string message, ElementSet elements)
        {
            UIDocument uidoc = commandData.Application.ActiveUIDocument;
            Document doc = uidoc.Document;

            Reference rf;
            try
            {
                rf = uidoc.Selection.PickObject(ObjectType.Element);
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                return Result.Cancelled;
            }

            Element elem = doc.GetElement(rf.ElementId);

            foreach (Parameter parameter in elem.Parameters)
            {
                if (StorageType.Double == parameter.StorageType)
                {
                    try
                    {
                    }
                    catch (Exception ex)
                    {
                        log.Error("Error: ", ex);
                    }
                }
            }

            return Result.Succeeded;
        }
    }
}
