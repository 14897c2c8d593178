/*
 * Lets the user pick model geometry interactively. PickOneElement asks for a point on an element
 * and returns the line, polyline segment or arc of that element's instance geometry that passes
 * through the point. JoinPicked asks for two runs, uses FacingEnds to pair their closest
 * unconnected end connectors, and passes that pair to a caller-supplied join action inside one
 * named transaction. Cancelling a pick yields Cancelled, and any other exception yields Failed
 * with the exception's message.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using Autodesk.Revit;
using Autodesk.Revit.UI;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.UI.Selection;

using System;
using System.Collections.Generic;
using System.Linq;

namespace Transitions
{
    public class PickElements
    {

        /// <summary>
        /// Returns null when no GeometryInstance of the picked element holds a curve at the picked
        /// point; a cancelled pick is not caught here and reaches the caller.
        /// </summary>
        public Autodesk.Revit.DB.Curve PickOneElement(Autodesk.Revit.UI.UIDocument uidoc,string message)
        {
            Document doc = uidoc.Document;
            Selection sel = uidoc.Selection;
            Curve curve_result = null;
            // PointOnElement gives a reference whose GlobalPoint is the clicked position, and
            // every curve below is matched against that point.
            Reference ductRef = sel.PickObject(ObjectType.PointOnElement, message);


            int aCountPolyline = 0;
            Element element= uidoc.Document.GetElement(ductRef.ElementId);
                
            Autodesk.Revit.DB.Options options = new Autodesk.Revit.DB.Options();
            options.View = uidoc.Document.ActiveView;
            foreach (GeometryObject geometryObject in element.get_Geometry(options))
            {
                // Only GeometryInstance objects are searched; any other top-level geometry of the
                // element is skipped.
                GeometryInstance ele=geometryObject as GeometryInstance;
                if(null!=ele)
                {
                    // Symbol geometry is in the family's own coordinates, so each curve is moved
                    // by this transform into model coordinates before it is compared with
                    // GlobalPoint.
                    Transform ttf = ele.Transform;
                    Autodesk.Revit.DB.Options options_ele = new Autodesk.Revit.DB.Options();
                    options_ele.View = doc.ActiveView;
                    GeometryElement list = ele.GetInstanceGeometry();

                    foreach (var item in ele.SymbolGeometry)
                    {
                        if (item is Autodesk.Revit.DB.Line)
                        {
                            Line line_ele = (Line)item;

                            line_ele = (Line)line_ele.CreateTransformed(ttf);
                            // Project returns the nearest point on the line; a distance below
                            // 0.000001 means the click lies on it. The break leaves only the inner
                            // loop, so a match in a later GeometryInstance replaces this one.
                            if (line_ele.Project(ductRef.GlobalPoint).Distance<0.000001)
                            {

                                curve_result= line_ele;
                                break;
                            }

                        }
                        else if (item is PolyLine)
                        {
                            PolyLine polyLine = (PolyLine)item;
                            PolyLine polyLine_ele= polyLine.GetTransformed(ttf);
                            // The bounding outline with zero tolerance rejects polylines that
                            // cannot hold the point before each segment is tested.
                            if (polyLine_ele.GetOutline().Contains(ductRef.GlobalPoint, 0))
                            {
                                IList<XYZ> points = polyLine_ele.GetCoordinates();
                                int loopCount;
                                // Consecutive coordinates form the segments: 4 points give
                                // segments 0–1, 1–2 and 2–3.
                                for (loopCount = 0; loopCount < points.Count - 1; loopCount++)
                                {
                                    {
                                        Line tpLine = Line.CreateBound(points[loopCount], points[loopCount + 1]);
                                        if (tpLine.Project(ductRef.GlobalPoint).Distance < 0.000001)
                                        {

                                            curve_result = tpLine;
                                            break;
                                        }
                                    }
                                }
                                // A match breaks out with loopCount below Count−1; if the loop ran
                                // through, loopCount equals Count−1 and the search moves on to the
                                // next symbol curve.
                                if(loopCount<points.Count-1)
                                { break; }
                            }
                            aCountPolyline++;


                        }
                        else if(item is Arc)
                        {
                            Arc arc_ele = (Arc)item;

                            arc_ele = (Arc)arc_ele.CreateTransformed(ttf);
                            // Arcs are matched with a much looser tolerance (0.1) than lines and
                            // polyline segments.
                            if(arc_ele.Project(ductRef.GlobalPoint).Distance < 0.1)
                            {
                                curve_result = arc_ele;
                                break; 
                            }
                        }
                    }
                    
                    

                }
            }
            
            return curve_result;



        }

        /// <summary>
        /// Picks two ducts (or other runs that the ChannelSelectionFilter lets through) and joins
        /// their facing open ends in one transaction. Esc cancels; a join that fails leaves the
        /// model as it was and reports why.
        /// </summary>
        public static Result JoinPicked(ExternalCommandData commandData, ref string message, string transactionName, Action<Document, Connector[]> join)
        {
            UIDocument uidoc = commandData.Application.ActiveUIDocument;
            Document doc = uidoc.Document;
            try
            {
                // The ChannelSelectionFilter limits which elements can be picked, and the resource
                // string is the prompt shown.
                Element first = doc.GetElement(uidoc.Selection.PickObject(ObjectType.Element, new ChannelSelectionFilter(doc), Resources.VelvaTro.PickFirstDuct));
                Element second = doc.GetElement(uidoc.Selection.PickObject(ObjectType.Element, new ChannelSelectionFilter(doc), Resources.VelvaTro.PickSecondDuct));
                // An element that is not an MEPCurve becomes null here, which FacingEnds rejects
                // with an exception.
                Connector[] ends = FacingEnds(first as MEPCurve, second as MEPCurve);
                // If join throws, Commit is skipped and disposing the still-open transaction rolls
                // back its changes.
                using (Transaction t = new Transaction(doc, transactionName))
                {
                    t.Start();
                    join(doc, ends);
                    t.Commit();
                }
                return Result.Succeeded;
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException) { return Result.Cancelled; }
            catch (Exception e)
            {
                message = e.Message;
                return Result.Failed;
            }
        }

        /// <summary>
        /// The pair of unconnected end connectors, one of each curve, that lie closest together.
        /// </summary>
        public static Connector[] FacingEnds(MEPCurve a, MEPCurve b)
        {
            // A null argument means an element that is not an MEPCurve; equal ids mean the same
            // element was picked twice.
            if (a == null || b == null || a.Id == b.Id)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException(Resources.VelvaTro.PickSecondDuct);
            Connector[] best = null;
            // Every unused connector of a is paired with every unused connector of b, and the
            // closest pair wins. Example: ends at x=0 and x=10 against x=12 and x=20 give
            // distances 12, 20, 2 and 10, so the x=10/x=12 pair is chosen. Because the comparison
            // is strict, ties keep the pair found first.
            foreach (Connector ca in a.ConnectorManager.UnusedConnectors)
                foreach (Connector cb in b.ConnectorManager.UnusedConnectors)
                    if (best == null || ca.Origin.DistanceTo(cb.Origin) < best[0].Origin.DistanceTo(best[1].Origin))
                        best = new[] { ca, cb };
            // Still null when either curve has no unused connectors.
            if (best == null)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException(Resources.VelvaTro.PickSecondDuct);
            // Index 0 is always the connector from a and index 1 the connector from b.
            return best;
        }
    }
}
