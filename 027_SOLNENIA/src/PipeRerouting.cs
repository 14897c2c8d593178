/*
 * Lets the user pick a linear element, then traces a path from its start point by casting rays
 * against wall faces in the first non-template 3D view. Execute resets the shared step counter and
 * hands the element's line to createModelLines, which recurses. A wall hit backs the point off the
 * wall face by m_offset and turns along that face. A miss either stops at a MEPCurve or steps onto
 * an offset plane of a wall joined to the last wall hit, as supplied by getConnectedWalls. The
 * static counters testcount and itercount are shared by all recursive calls of one run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;

using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.DB.Analysis;

using VelvaTro_Utils;
using log4net;


using log4net.Config;

namespace SOLNENIA
{
    /// <summary>
    /// 
    /// this command lets the user pick a channel element and follows its 
    /// direction to find obstructing walls, then computes a detour that 
    /// keeps an offset from the wall faces along the connected walls.
    /// 
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    public class PipeRerouting : IExternalCommand
    {
        static readonly ILog log = LogManager.GetLogger(typeof(SOLNENIA.CopyElements));

        /// <summary>
        /// Clearance from a wall face, given in millimetres since every use goes through
        /// Util.MmToFoot; it sets how far a hit point is backed off and how far the fallback planes
        /// sit from the faces.
        /// </summary>
        static double m_offset = 800;
        /// <summary>
        /// Cap on testcount: a step is taken only while testcount is at most this value, so after
        /// Execute resets it to 0 at most 21 recursive steps follow.
        /// </summary>
        const int m_maxCount = 20;
        const int m_minWallLength = 500;

        /// <summary>
        /// Returns Cancelled when the pick is aborted, Failed on any other exception after writing
        /// it to Trace, and Succeeded otherwise.
        /// </summary>
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            UIApplication uiapp = commandData.Application;
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.ApplicationServices.Application app = uiapp.Application;
            Autodesk.Revit.DB.Document doc = uidoc.Document;

            try
            {
                Selection sel = uidoc.Selection;


                // Pressing Esc during the pick throws OperationCanceledException, which the first
                // catch turns into Cancelled.
                Reference selElem = uidoc.Selection.PickObject(ObjectType.Element, Resources.VelvaTro.SelectChannel);
                Autodesk.Revit.DB.Element elem = uidoc.Document.GetElement(selElem);

                CAx_Util.ExecuteElementCheck(doc, elem, null);

                using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                {
                    // First throws when the document has no non-template 3D view, which lands in
                    // the general catch and returns Failed; this view also scopes what the ray
                    // casts in createModelLines can hit.
                    Autodesk.Revit.DB.View3D view3D = collector.WhereElementIsNotElementType().OfClass(typeof(Autodesk.Revit.DB.View3D)).Cast<View3D>().Where(f => !f.IsTemplate).First();
                    // The cast throws if the element has no location curve, and a curved location
                    // gives null, which fails at the first GetEndPoint call; both end as Failed.
                    Autodesk.Revit.DB.Line startLine = ((LocationCurve)elem.Location).Curve as Autodesk.Revit.DB.Line;
                    // testcount is static, so it must be reset on every run or the previous run's
                    // steps would count against m_maxCount.
                    testcount = 0;
                    createModelLines(uiapp, view3D, startLine);
                }
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
            {
                log.Error("Error: ", ex);
                return Result.Cancelled;
            }
            catch (Exception ex)
            {
                // The message is written with a timestamp, then the stack trace one indent level
                // deeper; Flush pushes both to the listeners before returning.
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();

                return Result.Failed;
            }
            return Autodesk.Revit.UI.Result.Succeeded;
        }

        /// <summary>
        /// Steps taken in the current run; every recursive call of createModelLines is preceded by
        /// exactly one increment.
        /// </summary>
        static int testcount = 0;
        /// <summary>
        /// Current recursion depth: raised on entry and lowered before every normal return from
        /// createModelLines; unlike testcount it is not reset by Execute.
        /// </summary>
        static int itercount = 0;
        /// <summary>
        /// Casts a ray from the line's start point along its direction and recurses with a new line
        /// until nothing continues the path, a MEPCurve is hit, or the step cap is reached.
        /// wallList carries the walls joined to the last wall hit and is only consulted when the
        /// ray misses every wall.
        /// </summary>
        private static void createModelLines(UIApplication uiapp, View3D view3D, Autodesk.Revit.DB.Line startLine, Wall startWall = null, List<Wall> wallList = null)
        {
            itercount++;
            using (ReferenceIntersector refIntersector = new ReferenceIntersector(new ElementClassFilter(typeof(Wall)), FindReferenceTarget.Face, view3D))
            {
                // Only the first endpoint and the unit direction are used, so the ray reaches past
                // the line's length; FindNearest returns null when no wall face lies ahead.
                ReferenceWithContext refWithContext = refIntersector.FindNearest(startLine.GetEndPoint(0), startLine.Direction);

                Autodesk.Revit.ApplicationServices.Application app = uiapp.Application;
                Autodesk.Revit.DB.Document doc = uiapp.ActiveUIDocument.Document;

                Autodesk.Revit.DB.Options ops = app.Create.NewGeometryOptions();


                if (refWithContext != null)
                {
                    Reference reference = refWithContext.GetReference();

                    ElementReferenceType refType = reference.ElementReferenceType;
                    if (doc.GetElement(reference.ElementId) is Wall)
                    {
                        Wall wall = doc.GetElement(reference.ElementId) as Wall;
                        // Refreshed on every wall hit so that a later miss can fall back to the
                        // walls joined to this one.
                        wallList = getConnectedWalls(wall);
                        XYZ point = reference.GlobalPoint;
                        Autodesk.Revit.DB.Line line = Autodesk.Revit.DB.Line.CreateBound(startLine.GetEndPoint(0), point);
                        foreach (GeometryObject geomObj in wall.get_Geometry(ops))
                        {
                            Solid solid = geomObj as Solid;
                            if (null != solid && 0 < solid.Faces.Size)
                            {
                                foreach (Face face in solid.Faces)
                                {
                                    PlanarFace face2 = face as PlanarFace;
                                    if (null != face2)
                                    {
                                        var origin = face2.Origin;
                                        // A planar face has the same normal at every UV, so the UV
                                        // built from the origin's X and Y does not change the
                                        // result.
                                        XYZ normal = face2.ComputeNormal(new UV(origin.X, origin.Y));
                                        var cl = face2.EdgeLoops[0][0].Evaluate(0);
                                        // Selects the face the ray struck: its normal points back
                                        // along the ray and the hit point lies on it. For a ray
                                        // along (1,0,0) only a face with normal (-1,0,0)
                                        // qualifies, so the far face of the same wall is ignored.
                                        if (normal.IsAlmostEqualTo(startLine.Direction.Negate()) && Util.IsZero(face2.Project(point).Distance))
                                        {
                                            // Stops once testcount passes m_maxCount, lowering
                                            // itercount because this return skips the decrement at
                                            // the end.
                                            if (testcount > m_maxCount)
                                            {
                                                itercount--;
                                                return;
                                            }
                                            testcount++;

                                            foreach (EdgeArray edgeArray in face2.EdgeLoops)
                                            {
                                                foreach (Edge edge in edgeArray)
                                                {
                                                    Autodesk.Revit.DB.Line curve = edge.AsCurve() as Autodesk.Revit.DB.Line;
                                                    if (curve == null) continue;
                                                    Autodesk.Revit.DB.IntersectionResultArray ira = new IntersectionResultArray();
                                                    var line1 = Line.CreateUnbound(point, face2.XVector);
                                                    SetComparisonResult scr = line1.Intersect(curve, out ira);
                                                    if (ira != null && !ira.IsEmpty)
                                                    {
                                                        var pt3 = ira[0].XYZPoint;
                                                    }
                                                }
                                            }

                                            // Backs the hit point off toward where the ray came
                                            // from. For a ray along (1,0,0) hitting at x = 10 ft,
                                            // 800 mm is about 2.62 ft, so the new start lies at x
                                            // ≈ 7.38 ft.
                                            var orgPoint = point - startLine.Direction * Util.MmToFoot(m_offset);
                                            // The new line runs along the face's XVector, parallel
                                            // to the wall face, so the next ray travels beside the
                                            // wall at the clearance distance; only its start and
                                            // direction matter.
                                            var line2 = Autodesk.Revit.DB.Line.CreateBound(orgPoint, orgPoint + face2.XVector);


                                            // Runs once per qualifying face; when the recursion
                                            // returns, the face loop carries on with the remaining
                                            // faces.
                                            createModelLines(uiapp, view3D, line2, wall, wallList);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Reached only when no wall lies ahead; a MEPCurve in the ray's path ends this
                    // step without further recursion.
                    using (ReferenceIntersector refIntersector2 = new ReferenceIntersector(new ElementClassFilter(typeof(MEPCurve)), FindReferenceTarget.Face, view3D))
                    {
                        refWithContext = refIntersector2.FindNearest(startLine.GetEndPoint(0), startLine.Direction);

                        if (refWithContext != null)
                        {
                            Reference reference = refWithContext.GetReference();

                            ElementReferenceType refType = reference.ElementReferenceType;
                            if (doc.GetElement(reference.ElementId) is MEPCurve)
                            {
                                MEPCurve MEPCurvePipe = doc.GetElement(reference.ElementId) as MEPCurve;


                                XYZ point = reference.GlobalPoint;
                                // Lowered here because this return bypasses the decrement at the
                                // end of the method.
                                itercount--;
                                return;
                            }
                        }
                        // With neither a wall nor a MEPCurve ahead, the path tries to turn onto a
                        // wall joined to the last one; on the first call wallList is null and the
                        // method simply ends.
                        if (wallList != null && wallList.Any())
                        {
                            // Default choice, replaced only when some offset plane yields an
                            // intersection point.
                            var wall = wallList.First();

                            // Starting at double.MaxValue guarantees the first intersecting plane
                            // is accepted.
                            double distance = double.MaxValue;
                            Plane outputPlane = null;
                            XYZ point = null;

                            foreach (Wall w in wallList)
                            {
                                foreach (GeometryObject geomObj in w.get_Geometry(ops))
                                {
                                    Solid solid = geomObj as Solid;
                                    if (null != solid && 0 < solid.Faces.Size)
                                    {
                                        foreach (Face face in solid.Faces)
                                        {
                                            PlanarFace face2 = face as PlanarFace;
                                            if (null != face2)
                                            {
                                                // A plane parallel to the face, moved m_offset
                                                // outward along its normal, so a point on it keeps
                                                // the clearance from that face.
                                                Plane plane = Plane.CreateByOriginAndBasis(face2.Origin + face2.FaceNormal * Util.MmToFoot(m_offset), face2.XVector, face2.YVector);
                                                var pt = CAx_Util.IntersectPlaneLinePointDirection(plane.Origin, plane, startLine.GetEndPoint(0), startLine.Direction, false);
                                                // A null result means this plane gives no point for
                                                // the ray and is skipped.
                                                if (pt != null)
                                                {
                                                    // The absolute distance picks the plane, so the
                                                    // nearest plane wins whichever side of the start
                                                    // point it lies on.
                                                    double testDist = Math.Abs(plane.SignedDistanceTo(startLine.GetEndPoint(0)));
                                                    if (testDist < distance)
                                                    {
                                                        distance = testDist;
                                                        wall = w;
                                                        outputPlane = plane;
                                                        point = pt;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            // Runs even when no plane matched; then wall is still the first list
                            // entry and no recursion follows.
                            wallList = getConnectedWalls(wall);
                            // Same cap as the wall branch: a step is taken only while testcount is
                            // at most m_maxCount.
                            if (point != null && testcount <= m_maxCount)
                            {
                                testcount++;
                                // The next ray starts on the chosen offset plane and runs along
                                // its XVec, following the chosen face.
                                var line = Autodesk.Revit.DB.Line.CreateBound(point, point + outputPlane.XVec);
                                createModelLines(uiapp, view3D, line, wall, wallList);
                            }
                        }
                    }
                }
                // Balances the entry increment for every path that reaches the end of the method.
                itercount--;
            }
        }


        /// <summary>
        /// Collects the walls joined at either end of the wall's location curve, leaving out the
        /// wall itself. A wall joined at both ends appears twice, and a wall without a location
        /// curve yields an empty list.
        /// </summary>
        static List<Wall> getConnectedWalls(Wall wall)
        {
            string elementDescription = Util.ElementDescription(wall);
            string s = string.Empty;
            List<Wall> connectedWalls = new List<Wall>();


            LocationCurve curve = wall.Location as LocationCurve;
            if (curve == null)
            {
                s = elementDescription + ": No wall curve found.";
            }
            else
            {
                s = string.Empty;

                // Index 0 is the start of the location curve and 1 the end, matching the labels
                // written into s.
                for (int i = 0; i < 2; ++i)
                {
                    ElementArray a = curve.get_ElementsAtJoin(i);
                    int n = a.Size;
                    s += string.Format("\n{0} {1} point has {2} neighbour{3}{4}",
                        elementDescription, (0 == i ? "start" : "end"), n,
                        Util.PluralSuffix(n), Util.DotOrColon(n));

                    foreach (Wall w in a)
                    {
                        // Only other walls go into the result, while the text in s still lists
                        // every joined element.
                        if (w.Id != wall.Id)
                        {
                            connectedWalls.Add(w);
                        }
                        s += "\n  " + Util.ElementDescription(w);
                    }
                }
            }

            return connectedWalls;
        }

        /// <summary>
        /// Makes the element behind eCut cut the element behind eRef, inside a transaction of its
        /// own because the command runs in manual transaction mode.
        /// </summary>
        static void CutElement(Reference eRef, Reference eCut, UIDocument uidoc, Autodesk.Revit.DB.Document doc)
        {
            // get the integer representation of the references
            int intElemCut = uidoc.Document.GetElement(eCut).Id.IntegerValue;
            int intElemRef = uidoc.Document.GetElement(eRef).Id.IntegerValue;

            // get the actual elements to be cut and the cut 
            // using the ids and the Document.GetElement method
            Autodesk.Revit.DB.Element cuttingElement = doc.GetElement(new ElementId(intElemCut));
            Autodesk.Revit.DB.Element cutElement = doc.GetElement(new ElementId(intElemRef));

            // The using block disposes the transaction, so if AddCutBetweenSolids throws, Commit
            // is never reached and disposal rolls the change back.
            using (Transaction tr = new Transaction(doc))
            {
                tr.Start("AddCutBetweenSolids");
                SolidSolidCutUtils.AddCutBetweenSolids(doc, cuttingElement, cutElement);
                tr.Commit();
            }
        }
    }
}
