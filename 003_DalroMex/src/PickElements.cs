/*
 * Lets the user pick a point on an element in the Revit UI and resolves it to the curve, or the
 * curve endpoint, that the pick lies on. Each Pick method reads the element's geometry and walks
 * its top-level GeometryInstance objects. It hands each one to a recursive search that descends
 * into nested instances, moves symbol curves into model coordinates and tests them against the
 * pick's GlobalPoint with a 1e-6 foot tolerance. The best match and a running distance pass
 * through ref parameters, so one result and one m_dist are shared across the whole walk. Null is
 * returned when nothing matches.
 */
namespace DalroMex
{
    using Autodesk.Revit.DB;
    using Autodesk.Revit.UI;
    using Autodesk.Revit.UI.Selection;
    using log4net;
    using System;
    using System.Collections.Generic;

    public class PickElements
    {
        /// <summary>
        /// Used only to log geometry types the curve search does not handle.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(PickElements));

        /// <summary>
        /// Returns the line, arc or polyline segment under the picked point, or null. Lines and
        /// segments are rebuilt to start at the endpoint nearer the pick. Only GeometryInstance
        /// objects at the top level of the element's geometry are searched; anything placed
        /// directly on the element is ignored.
        /// </summary>
        public Curve PickOneElement(UIDocument uidoc, string message)
        {
            Document document = uidoc.Document;
            Autodesk.Revit.ApplicationServices.Application application = uidoc.Application.Application;
            Selection selection = uidoc.Selection;
            Curve rawElementCurve = null;
            // PickObject blocks until the user picks. If the pick is cancelled, Revit throws and
            // the exception reaches the caller.
            Reference r = selection.PickObject(ObjectType.PointOnElement, message);
            Element element = uidoc.Document.GetElement(r.ElementId);
            using (Options options = new Options
            {
                View = uidoc.Document.ActiveView
            })
            {
                // Geometry is read with fine detail and computed references. No view is set on
                // these options.
                Options options2 = application.Create.NewGeometryOptions();
                if (options2 != null)
                {
                    options2.ComputeReferences = true;
                    options2.DetailLevel = ViewDetailLevel.Fine;
                }
                GeometryElement geometryElement = element.get_Geometry(options2);
                // m_dist starts at MaxValue, so the first accepted line or arc is always stored.
                // Later ones replace it only when strictly closer.
                double m_dist = double.MaxValue;
                foreach (GeometryObject geometryObject in geometryElement)
                {
                    if (null != geometryObject as GeometryInstance)
                    {
                        int recursionCounter = 0;
                        GetGeometryElement(document, r, geometryObject as GeometryInstance, ref m_dist, ref rawElementCurve, ref recursionCounter);
                    }
                }
                // Still null when no instance curve passed the tests.
                return rawElementCurve;
            }
        }

        /// <summary>
        /// Same search as the first overload, but geometry is read as the active view shows it, and
        /// the picked element's LevelId is also returned. lid is set before the geometry walk, so
        /// it is filled even when the returned curve is null.
        /// </summary>
        public Curve PickOneElement(UIDocument uidoc, string message, out ElementId lid)
        {
            Curve rawElementCurve = null;
            Document document = uidoc.Document;
            Selection selection = uidoc.Selection;
            Reference reference = selection.PickObject(ObjectType.PointOnElement, message);
            Element element = uidoc.Document.GetElement(reference.ElementId);
            lid = element.LevelId;
            Options options = new Options
            {
                View = uidoc.Document.ActiveView
            };
            GeometryElement geometryElement = element.get_Geometry(options);
            double m_dist = double.MaxValue;
            foreach (GeometryObject geometryObject in geometryElement)
            {
                if (null != geometryObject as GeometryInstance)
                {
                    int recursionCounter = 0;
                    GetGeometryElement(document, reference, geometryObject as GeometryInstance, ref m_dist, ref rawElementCurve, ref recursionCounter);
                }
            }
            return rawElementCurve;
        }

        /// <summary>
        /// Get a Line or Arc Object of a geometry instance an compare it to Reference r.
        /// If the line is closer to r than m_dist, write it to ref rawElementCurve.
        /// </summary>
        public static void GetGeometryElement(Document doc, Reference r,
            GeometryInstance instance, ref double m_dist, ref Curve rawElementCurve, ref int recursionCounter)
        {
            int unknownTyps = 0;
            // Symbol geometry is in the symbol's own coordinates. Each line, polyline and arc
            // below is therefore moved by this instance's Transform before it is compared with the
            // pick's GlobalPoint, which is in model coordinates.
            Transform transform = instance.Transform;
            instance.GetInstanceGeometry();
            foreach (GeometryObject geometryObject in instance.SymbolGeometry)
            {
                if (geometryObject is GeometryInstance)
                {
                    // recursionCounter only tracks the current nesting depth: it is raised before
                    // descending and restored afterwards, and it does not stop the recursion.
                    // m_dist and rawElementCurve pass through by ref, so a match inside a nested
                    // instance competes with matches at this level.
                    recursionCounter += 1;
                    GetGeometryElement(doc, r, geometryObject as GeometryInstance, ref m_dist, ref rawElementCurve, ref recursionCounter);
                    recursionCounter -= 1;
                }
                else if (geometryObject is Line line)
                {
                    // Project gives the closest point on the line and its distance from the pick.
                    // ComputeNormalizedParameter maps that point to 0 at the start and 1 at the
                    // end.
                    line = (Line)line.CreateTransformed(transform);
                    IntersectionResult intersectionResult = line.Project(r.GlobalPoint);
                    double normalizedParameter = line.ComputeNormalizedParameter(intersectionResult.Parameter);

                    // The pick must lie on the line within 1e-6 feet and strictly inside it.
                    // Normalized 0 or 1 means an exact endpoint, which is rejected. Example: a
                    // line from (0,0,0) to (10,0,0) picked at (3,0,0) gives normalizedParameter 0.3 and distance
                    // 0, so it is accepted.
                    if (intersectionResult.Distance < 0.000001 && normalizedParameter > 0 && normalizedParameter < 1)
                    {
                        XYZ start = line.GetEndPoint(0);
                        XYZ end = line.GetEndPoint(1);

                        double startDist = start.DistanceTo(r.GlobalPoint);
                        double endDist = end.DistanceTo(r.GlobalPoint);

                        // Accepted lines are ranked by the distance from the pick to their nearer
                        // endpoint, and the stored copy starts at that endpoint. Example: a line
                        // from (0,0,0) to (10,0,0) picked at (7,0,0) gives startDist 7 and endDist
                        // 3. m_dist becomes 3 and the result runs from (10,0,0) to (0,0,0). On a
                        // tie the else branch stores the reversed line.
                        if (startDist < endDist)
                        {
                            if (startDist < m_dist)
                            {
                                m_dist = startDist;
                                rawElementCurve = Line.CreateBound(line.GetEndPoint(0), line.GetEndPoint(1));
                            }
                        }
                        else
                        {
                            if (endDist < m_dist)
                            {
                                m_dist = endDist;
                                rawElementCurve = Line.CreateBound(line.GetEndPoint(1), line.GetEndPoint(0));
                            }
                        }
                    }
                }
                else if (geometryObject is PolyLine polyLine)
                {
                    // The polyline's bounding outline, widened by 1e-6, is a quick filter.
                    // Segments are tested only when the pick lies inside that box.
                    polyLine = polyLine.GetTransformed(transform);
                    Outline outline = polyLine.GetOutline();
                    XYZ maximumPoint = outline.MaximumPoint;
                    XYZ minimumPoint = outline.MinimumPoint;
                    if (polyLine.GetOutline().Contains(r.GlobalPoint, 0.000001))
                    {
                        IList<XYZ> coordinates = polyLine.GetCoordinates();
                        int segmentIndex = 0;
                        // Each consecutive vertex pair forms a segment, and pairs that CreateBound
                        // rejects, such as points too close together, are skipped. The first
                        // segment holding the pick is stored, starting at its vertex nearer the
                        // pick. This neither reads nor updates m_dist, so it overwrites any
                        // earlier match unconditionally.
                        for (; segmentIndex < coordinates.Count - 1; segmentIndex++)
                        {
                            Line segmentLine = null;
                            try
                            {
                                segmentLine = Line.CreateBound(coordinates[segmentIndex], coordinates[segmentIndex + 1]);
                            }
                            catch (Exception)
                            {
                                continue;
                            }
                            if (segmentLine.Project(r.GlobalPoint).Distance < 0.000001)
                            {
                                if (coordinates[segmentIndex].DistanceTo(r.GlobalPoint) < coordinates[segmentIndex + 1].DistanceTo(r.GlobalPoint))
                                {
                                    rawElementCurve = Line.CreateBound(coordinates[segmentIndex], coordinates[segmentIndex + 1]);
                                    break;
                                }
                                rawElementCurve = Line.CreateBound(coordinates[segmentIndex + 1], coordinates[segmentIndex]);
                                break;
                            }
                        }
                        // segmentIndex stays below Count - 1 only after a break, so a hit ends the whole
                        // search of this instance at once. Polylines with fewer than two vertices
                        // never reach this.
                        if (segmentIndex < coordinates.Count - 1)
                        {
                            return;
                        }
                    }
                    unknownTyps++;
                }
                else if (geometryObject is Arc arc)
                {
                    arc = (Arc)arc.CreateTransformed(transform);
                    IntersectionResult arcProjection = arc.Project(r.GlobalPoint);
                    double radialDistance = Math.Abs(arc.Center.DistanceTo(r.GlobalPoint) - arc.Radius);
                    // Unbound arcs such as full circles are skipped. A bound arc is kept when it
                    // holds the pick within 1e-6 feet, as a line must, and its projection distance
                    // beats m_dist. It is returned in its transformed orientation, not re-oriented.
                    if (arc.IsBound)
                    {
                        double arcParameter = arc.ComputeNormalizedParameter(arcProjection.Parameter);
                        if (arcParameter > 0.0 && arcParameter < 1.0 && arcProjection.Distance < 0.000001 && arcProjection.Distance < m_dist)
                        {
                            // After an arc is stored, m_dist is below 1e-6. A later line then
                            // replaces it only if the pick lies within that distance of the line's
                            // nearer endpoint.
                            m_dist = arcProjection.Distance;
                            rawElementCurve = arc;
                        }
                    }
                }
                else
                {
                    // All other geometry types are logged and otherwise ignored.
                    log.DebugFormat("unhandled Type: {0}", geometryObject.GetType().ToString());
                }
            }
        }




        /// <summary>
        /// Pick Point from Element and return the nearst Elementpoint.
        /// </summary>
        public XYZ PickOnePoint(UIDocument uidoc, string message)
        {
            XYZ rawPoint = null;
            Reference r;
            Element element;
            // Only the arc branch of GetGeometryPoint reads or updates m_dist. Lines, splines and
            // polylines take the first hit.
            double m_dist = double.MaxValue;
            Document doc = uidoc.Document;
            Selection sel = uidoc.Selection;
            r = sel.PickObject(ObjectType.PointOnElement, message);
            element = uidoc.Document.GetElement(r.ElementId);

            Options geomOptions = new Options();
            geomOptions.View = uidoc.Document.ActiveView;

            GeometryElement geomElem = element.get_Geometry(geomOptions);

            foreach (GeometryObject geomObj in geomElem)
            {
                GeometryInstance geomInstance = geomObj as GeometryInstance;
                if (null != geomInstance)
                {
                    int recursionCounter = 0;
                    GetGeometryPoint(doc, r, geomInstance, ref m_dist, ref rawPoint, ref recursionCounter);
                }
            }
            return rawPoint;
        }

        /// <summary>
        /// Same as the first overload, but also returns the picked element's LevelId. lid is
        /// assigned before the search, so it is set even when the returned point is null.
        /// </summary>
        public XYZ PickOnePoint(UIDocument uidoc, string message, out ElementId lid)
        {
            XYZ rawPoint = null;
            Reference r;
            Element element;
            double m_dist = double.MaxValue;
            Document doc = uidoc.Document;
            Selection sel = uidoc.Selection;
            r = sel.PickObject(ObjectType.PointOnElement, message);
            element = uidoc.Document.GetElement(r.ElementId);
            lid = element.LevelId;
            Options geomOptions = new Options();
            geomOptions.View = uidoc.Document.ActiveView;
            GeometryElement geomElem = element.get_Geometry(geomOptions);

            foreach (GeometryObject geomObj in geomElem)
            {
                GeometryInstance geom_instance = geomObj as GeometryInstance;
                if (null != geom_instance)
                {
                    int recursionCounter = 0;
                    GetGeometryPoint(doc, r, geom_instance, ref m_dist, ref rawPoint, ref recursionCounter);
                }
            }
            return rawPoint;
        }

        /// <summary>
        /// Writes into rawPoint the endpoint nearer the pick of the curve in this instance's symbol
        /// geometry that holds the pick. Lines, NURBS splines and polyline segments end the search
        /// of this instance at their first hit. Arcs compete through m_dist, and the search
        /// continues past them. Curves are moved by this instance's Transform before testing.
        /// </summary>
        public void GetGeometryPoint(Document doc, Reference r,
            GeometryInstance instance, ref double m_dist, ref XYZ rawPoint, ref int recursionCounter)
        {
            int unknownTyps = 0;
            Transform instanceTransform = instance.Transform;
            instance.GetInstanceGeometry();
            using (Options opt = new Options())
            {
                opt.View = doc.ActiveView;
                foreach (GeometryObject geomObj in instance.SymbolGeometry)
                {
                    if (geomObj is GeometryInstance)
                    {
                        recursionCounter += 1;
                        GetGeometryPoint(doc, r, geomObj as GeometryInstance, ref m_dist, ref rawPoint, ref recursionCounter);
                        recursionCounter -= 1;
                    }
                    else if (geomObj is Line line)
                    {
                        // Unlike GetGeometryElement, a line counts even when the pick projects
                        // onto one of its exact ends. The nearer endpoint wins only by strict
                        // less-than, so a pick at (5,0,0) on (0,0,0)-(10,0,0) returns (10,0,0).
                        line = (Line)line.CreateTransformed(instanceTransform);
                        IntersectionResult intersection = line.Project(r.GlobalPoint);

                        if (intersection.Distance < 0.000001)
                        {
                            if (line.GetEndPoint(0).DistanceTo(r.GlobalPoint) < line.GetEndPoint(1).DistanceTo(r.GlobalPoint))
                            {
                                rawPoint = line.GetEndPoint(0);
                            }
                            else
                            {
                                rawPoint = line.GetEndPoint(1);
                            }
                            // Returning skips the rest of this instance's geometry. The caller's
                            // loop over sibling instances still runs, and a later hit there
                            // overwrites rawPoint.
                            return;
                        }
                    }
                    else if (geomObj is NurbSpline nurbsSpline)
                    {
                        // NURBS splines are handled like lines: the pick must lie within 1e-6 of
                        // the curve, and the nearer endpoint is returned.
                        nurbsSpline = (NurbSpline)nurbsSpline.CreateTransformed(instanceTransform);
                        IntersectionResult intersection = nurbsSpline.Project(r.GlobalPoint);

                        if (intersection.Distance < 0.000001)
                        {
                            if (nurbsSpline.GetEndPoint(0).DistanceTo(r.GlobalPoint) < nurbsSpline.GetEndPoint(1).DistanceTo(r.GlobalPoint))
                            {
                                rawPoint = nurbsSpline.GetEndPoint(0);
                            }
                            else
                            {
                                rawPoint = nurbsSpline.GetEndPoint(1);
                            }
                            return;
                        }
                    }
                    else if (geomObj is PolyLine polyLine)
                    {
                        polyLine = polyLine.GetTransformed(instanceTransform);
                        Outline outline = polyLine.GetOutline();
                        XYZ maximumPoint = outline.MaximumPoint;
                        XYZ minimumPoint = outline.MinimumPoint;
                        if (polyLine.GetOutline().Contains(r.GlobalPoint, 0.000001))
                        {
                            IList<XYZ> coordinates = polyLine.GetCoordinates();
                            int segmentIndex = 0;
                            // This is the same segment walk as in GetGeometryElement, written as a
                            // while loop. segmentIndex advances on a skipped or missed segment and
                            // stays put on a hit, so the check below returns only after a hit.
                            while (segmentIndex < coordinates.Count - 1)
                            {
                                Line segmentLine = null;
                                try
                                {
                                    segmentLine = Line.CreateBound(coordinates[segmentIndex], coordinates[segmentIndex + 1]);
                                }
                                catch (Exception)
                                {
                                    segmentIndex++;
                                    continue;
                                }
                                IntersectionResult segmentProjection = segmentLine.Project(r.GlobalPoint);
                                if (segmentProjection.Distance < 0.000001)
                                {
                                    if (coordinates[segmentIndex].DistanceTo(r.GlobalPoint) < coordinates[segmentIndex + 1].DistanceTo(r.GlobalPoint))
                                    {
                                        rawPoint = coordinates[segmentIndex];
                                        break;
                                    }
                                    rawPoint = coordinates[segmentIndex + 1];
                                    break;
                                }
                                else
                                {
                                    segmentIndex++;
                                }
                            }
                            if (segmentIndex < coordinates.Count - 1)
                            {
                                return;
                            }
                        }
                        unknownTyps++;
                    }
                    else if (geomObj is Arc arc)
                    {
                        // Only bound arcs are considered. Unlike GetGeometryElement, the
                        // projection is not restricted to the arc's open interior, so a pick at an
                        // arc end is accepted. An accepted arc sets m_dist to its near-zero
                        // projection distance; a later arc replaces it only when strictly closer.
                        if (arc.IsBound)
                        {
                            arc = (Arc)arc.CreateTransformed(instanceTransform);
                            IntersectionResult arcProjection = arc.Project(r.GlobalPoint);
                            double radialDistance = Math.Abs(arc.Center.DistanceTo(r.GlobalPoint) - arc.Radius);
                            if (arcProjection.Distance < 0.000001 && arcProjection.Distance < m_dist)
                            {
                                m_dist = arcProjection.Distance;

                                // On equal endpoint distances, endpoint 1 is chosen.
                                if (arc.GetEndPoint(0).DistanceTo(r.GlobalPoint) < arc.GetEndPoint(1).DistanceTo(r.GlobalPoint))
                                    rawPoint = arc.GetEndPoint(0);

                                else
                                    rawPoint = arc.GetEndPoint(1);
                            }
                        }

                    }
                }
            }
        }
    }
}
