/*
 * Revit command that repositions a picked family instance. Each pair of picked points moves it so
 * its location point sits at their midpoint at its current height. When Data.Align is set, the
 * instance is also turned about a vertical axis so its hand orientation follows the direction from
 * the first point to the second. Each move runs in its own transaction, and because the same
 * element id comes back, the loop keeps working on that one instance until a pick is cancelled.
 */
using System;
using System.Diagnostics;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Referenced_Element_Planer.Resources;

namespace Referenced_Element_Planer
{
    [Transaction(TransactionMode.Manual)]
    public class MoveElements : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            // Get application and document objects
            var uiApp = commandData.Application;
            var uiDoc = uiApp.ActiveUIDocument;
            var app = uiApp.Application;
            var doc = uiDoc.Document;
            var sel = uiDoc.Selection;

            ISelectionFilter FamilyInstSelectionFilter = new FamilyInstSelectionFilter(doc);

            try
            {
                // Select reference
                var eRef = sel.PickObject(ObjectType.Element, FamilyInstSelectionFilter, VelvaTro.SelectElement);
                var eRefEl = uiDoc.Document.GetElement(eRef);
                // moveElement returns the id it was given, so every pass moves the same instance
                // again. Escape at any pick ends the command as Succeeded, keeping earlier moves.
                while (eRefEl is FamilyInstance)
                {
                    // Selection of start point
                    const ObjectSnapTypes osnaps = ObjectSnapTypes.Endpoints | ObjectSnapTypes.Intersections;
                    var startPoint = sel.PickPoint(osnaps,
                        VelvaTro.SelectStartPoint);

                    // Selection of end point
                    var endPoint = sel.PickPoint(osnaps, VelvaTro.SelectEndPoint);

                    var id = moveElement(doc, eRefEl, startPoint, endPoint);
                    eRefEl = uiDoc.Document.GetElement(id);
                }
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                return Result.Succeeded;
            }
            catch (Exception e)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
                Trace.Indent();
                Trace.WriteLine(e.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return Result.Failed;
            }

            return Result.Succeeded;
        }

        private static ElementId moveElement(Document doc, Element eRefEl, XYZ startPoint, XYZ endPoint, bool center = true)
        {
            // The element keeps its id through a move, so this id is both the one read again after
            // moving and the one returned.
            var idList = eRefEl.Id;

            using (var trans = new Transaction(doc))
            {
                trans.Start("move element");

                var start = center ? (startPoint + endPoint) / 2 : startPoint;
                var basePoint = (eRefEl.Location as LocationPoint).Point;

                var vec = start - basePoint;
                // Only X and Y change: base (5,5,3) with picks (0,0,0) and (4,2,0) moves by
                // (-3,-4,0) to (2,1,3).
                var copy_vec = new XYZ(vec.X, vec.Y, 0);
                ElementTransformUtils.MoveElement(doc, eRefEl.Id, copy_vec);
                // The instance is read again after the move so the location used for the rotation
                // axis below is the moved one.
                var fInst = doc.GetElement(idList) as FamilyInstance;
                // Two picks at the same place give no direction, so the current hand orientation
                // is kept and the angle below is zero.
                var dOrienA = startPoint.IsAlmostEqualTo(endPoint) ? fInst.HandOrientation : (endPoint - startPoint).Normalize();
                // AngleTo is unsigned, from 0 to pi; vect below decides which way the turn goes.
                var angle = fInst.HandOrientation.AngleTo(dOrienA); // angle between DirectionA and DirectionB

                var tolerance = 0.0000001;
                var fe = 0.0;
                if (Math.Abs(fInst.HandOrientation.Y) < tolerance)
                {
                    fe = (Math.Sign(fInst.HandOrientation.X) < 0) ? -dOrienA.Y : dOrienA.Y;
                }
                // if the X component of the hand orientation is close to 0
                else if (Math.Abs(fInst.HandOrientation.X) < tolerance)
                {
                    fe = (Math.Sign(fInst.HandOrientation.Y) < 0) ? dOrienA.X : -dOrienA.X;
                }
                else
                {
                    fe = fInst.HandOrientation.Y / fInst.HandOrientation.X * dOrienA.X + fInst.HandOrientation.Y;
                    if (Math.Abs(fe) < tolerance)
                    {
                        fe = 0;
                    }
                    if (fe > 0)
                    {
                        fe *= -1;
                    }
                }
                // Sign of the vertical cross-product part: hand (0,1,0) and direction (1,0,0) give
                // -1, so a quarter turn is applied clockwise seen from above.
                var vect = fInst.HandOrientation.X * dOrienA.Y - fInst.HandOrientation.Y * dOrienA.X;

                // Unlike the copy command there is no zero-length check here, as equal picks
                // already give an angle of zero.
                if (Data.Align)
                {
                    // Line through the element's location point and parallel to the vertical direction
                    startPoint = (fInst.Location as LocationPoint).Point;
                    endPoint = startPoint + new XYZ(0, 0, 1);
                    var axix_line = Line.CreateBound(startPoint, endPoint);
                    
                    ElementTransformUtils.RotateElement(doc, idList, axix_line,
                        (vect < 0 ? -1 : 1) * angle);
                }

                trans.Commit();
            }

            return idList;
        }
    }
}
