/*
 * Revit command that lays copies of a picked family instance through the model. After the instance
 * is chosen, each pair of picked points places a copy with its location point at their midpoint,
 * keeping the original height. When Data.Align is set, the copy is also turned about a vertical
 * axis so its hand orientation follows the direction from the first point to the second. Each copy
 * is made in its own transaction, and the new copy becomes the reference for the next pair, so
 * copies keep coming until a pick is cancelled.
 */
using System;
using System.Collections.Generic;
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
    public class CopyElements : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            // Get application and document objects
            var uiApp = commandData.Application;
            var uiDoc = uiApp.ActiveUIDocument;
            var app = uiApp.Application;
            var doc = uiDoc.Document;
            var sel = uiDoc.Selection;

            // Filter for FamilyInstances
            var famInstSelectionFilter = new FamilyInstSelectionFilter(doc);

            try
            {
                // Select reference
                var eRef = sel.PickObject(ObjectType.Element, famInstSelectionFilter, VelvaTro.SelectElement);
                var eRefEl = uiDoc.Document.GetElement(eRef);
                // The loop ends only through an exception or when the element looked up is not a
                // family instance. Copies already committed stay in the model when a later pick is
                // cancelled.
                while (eRefEl is FamilyInstance)
                {
                    // Selection of start point
                    const ObjectSnapTypes osnaps = ObjectSnapTypes.Endpoints | ObjectSnapTypes.Intersections;
                    var startPoint = sel.PickPoint(osnaps,
                        VelvaTro.SelectStartPoint);

                    // Selection of end point
                    var endPoint = sel.PickPoint(osnaps, VelvaTro.SelectEndPoint);

                    var id = copyElement(doc, eRefEl, startPoint, endPoint);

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

        private static ElementId copyElement(Document doc, Element eRefEl, XYZ startPoint, XYZ endPoint, bool center = true)
        {
            ElementId id = null;

            using (var trans = new Transaction(doc))
            {
                trans.Start("copy element");

                // With the default center true, start (0,0,0) and end (4,2,0) give (2,1,0).
                var start = center ? (startPoint + endPoint) / 2 : startPoint;
                var basePoint = (eRefEl.Location as LocationPoint).Point;

                var vec = start - basePoint;
                // The Z part is dropped so the copy keeps the reference's elevation: base (5,5,3)
                // and target (2,1,0) give a move of (-3,-4,0).
                var copy_vec = new XYZ(vec.X, vec.Y, 0);
                var idList = ElementTransformUtils.CopyElement(doc, eRefEl.Id, copy_vec) as List<ElementId>;
                id = idList[0];

                var fInst = doc.GetElement(id) as FamilyInstance;
                // Two picks at the same place give a zero vector, so the direction and the angle
                // below are not usable and the copy is not turned.
                var dOrienA = (endPoint - startPoint).Normalize();
                // AngleTo gives an unsigned angle from 0 to pi; the sign applied at the rotation
                // comes from vect below.
                var angle = fInst.HandOrientation.AngleTo(dOrienA); // angle between DirectionA and DirectionB 

                var tolerance = 0.0000001;
                var fe = 0.0;
                if (Math.Abs(fInst.HandOrientation.Y) < tolerance)
                {
                    fe = Math.Sign(fInst.HandOrientation.X) < 0 ? -dOrienA.Y : dOrienA.Y;
                }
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
                // This is the Z part of the cross product of hand orientation and pick direction.
                // Hand (1,0,0) and direction (0,1,0) give 1, so the angle of pi/2 is applied
                // positive, a counter-clockwise turn seen from above.
                var vect = fInst.HandOrientation.X * dOrienA.Y - fInst.HandOrientation.Y * dOrienA.X;

                if (Data.Align && !dOrienA.IsZeroLength())
                {
                    // Line through the copy's location point and parallel to the vertical direction
                    startPoint = (fInst.Location as LocationPoint).Point;
                    endPoint = startPoint + new XYZ(0, 0, 1);
                    var axix_line = Line.CreateBound(startPoint, endPoint);

                    ElementTransformUtils.RotateElement(doc, idList[0], axix_line,
                        (vect < 0 ? -1 : 1) * angle);
                }

                // Copy and rotation are committed together, so they undo as one step.
                trans.Commit();
            }

            return id;
        }
    }
}
