/*
 * Builds level-based openings for picked channels. Each picked MEP curve with a straight location
 * line is intersected with the horizontal plane at the start level. A 10-unit circular probe is
 * extruded upward by the opening height and intersected with the channel. The horizontal faces of
 * the result are projected, rotated by the alignment angle and reduced to an X/Y box. In Magic
 * mode all boxes merge into one shared opening; in Standard mode each channel keeps its own box,
 * centre and angle and gets its own opening. CreateOpeningLevelAndHeight resolves the start level
 * and sets the static Uiapp that CheckCollision later reads; the other methods are parameter and
 * polygon helpers.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using DalroMex;
using MivaRia.Resources;
using VelvaTro_Utils;
using MathNet.Spatial.Euclidean;
using MathNet.Spatial.Units;
using Element = Autodesk.Revit.DB.Element;
using Face = Autodesk.Revit.DB.Face;
using Line = Autodesk.Revit.DB.Line;
using Plane = Autodesk.Revit.DB.Plane;
using Util = VelvaTro_Utils.Util;
using SOLNENIA;

namespace MivaRia
{
    public partial class CreateOpening : IExternalCommand
    {
        /// <summary>
        /// Returns the last opening created, or null when the Magic box has no channel or any step
        /// throws. Cancelling a pick, a channel with no matching connector and a failed transaction
        /// all end in the catch at the bottom.
        /// </summary>
        private static Element CreateOpeningByLevels(UIDocument uidoc, Selection sel, Level startLevel,
            double openingHeight)
        {
            try
            {
                Document doc = uidoc.Document;
                // Horizontal plane at the level height; its normal is +Z because the basis is
                // world X and Y. The variable is replaced for each channel further down.
                Plane plane = Plane.CreateByOriginAndBasis(new XYZ(0, 0, startLevel.Elevation), XYZ.BasisX, XYZ.BasisY);

                ISelectionFilter selFilter = new ChannelSelectionFilter(doc);
                // If the user presses Escape, PickObjects throws, and the catch below turns that
                // into a null result.
                var refList = sel.PickObjects(ObjectType.Element, selFilter, Resources.VelvaTro.SelectChannels);

                // The bounds start at opposite extremes so the first projected vertex sets all
                // four. In Magic mode they grow across every channel; in Standard mode they are
                // reset after each channel.
                double minX = double.MaxValue;
                double minY = double.MaxValue;
                double maxX = double.MinValue;
                double maxY = double.MinValue;

                var trans = Transform.Identity;

                // Tuple layout: Item1 = {minX, maxX, minY, maxY}, Item2 = box centre position,
                // Item3 = channel id, Item4 = alignment angle in radians.
                var tupelList = new List<Tuple<double[], XYZ, ElementId, double>>();
                Solid solidCropBox = null;

                var elIdList = new List<ElementId>();

                // With theta left at zero, vertices are not rotated and the later rotation steps
                // are skipped.
                Angle theta = Angle.FromDegrees(0);
                var alignCh = new Vector3D(0, 0, 0);
                var planePoint = plane.Origin.ToPoint3D();
                // coordDir is (0,0,1) here. It serves as the axis for rotating projected vertices
                // and as the axis for rotating the finished opening.
                var coordDir = plane.Normal.ToVector3D().Normalize();
                var v1Plane = plane.XVec.ToVector3D().Normalize();
                var v2Plane = plane.YVec.ToVector3D().Normalize();
                var axis = coordDir;
                // MathNet plane through the level origin; projecting onto it flattens points to
                // the level height.
                var refPlane = new MathNet.Spatial.Euclidean.Plane(coordDir, planePoint);

                // In Magic mode with alignment, one angle is taken from a single target channel
                // and used for all channels. With several picks, the user chooses that target from
                // the picked ids.
                if (App.CreateAlignedOpenings && Data.OpeningCommonType == (int)ApplicationMode.Magic)
                {
                    Element element = null;
                    if (refList.Count > 1)
                    {
                        var elIds = refList.Select(r => r.ElementId).ToList();
                        var alignChSelectionFilter = new AlignChannelSelectionFilter(doc, elIds);
                        var alignTargetReference =
                            uidoc.Selection.PickObject(ObjectType.Element, alignChSelectionFilter,
                                "Kanal wählen, an dem ausgerichtet werden soll");
                        element = uidoc.Document.GetElement(alignTargetReference);
                    }
                    else element = uidoc.Document.GetElement(refList[0]);

                    if (element is MEPCurve curve)
                    {
                        // Takes the first connector whose Z axis points the same vertical way as
                        // the plane normal. First throws if there is none, which ends in the
                        // catch.
                        var connector = curve.ConnectorManager.Connectors.Cast<Connector>()
                            .Select(c => c).ToList().Where(c => Math.Sign(c.CoordinateSystem.BasisZ.Z) == Math.Sign(coordDir.Z)).First();
                        var projVec = refPlane.Project(connector.CoordinateSystem.BasisX.ToVector3D()).Direction;
                        // AngleTo is unsigned (0..π), so the signs of the projected X and Y give
                        // it a sign. A direction exactly along an axis has a zero sign, which
                        // makes theta zero.
                        theta = Math.Sign(projVec.ToXYZ().Y) * Math.Sign(projVec.ToXYZ().X) * projVec.AngleTo(v1Plane);
                        // Folds the angle into a quarter turn. Example: 30° with x>0 and y>0 stays
                        // +30°, then becomes −30° because it is under 90°. For 120° with x<0 and
                        // y>0, the angle is first −120°; since that exceeds 90° it becomes −120° +
                        // 90° = −30°.
                        theta = Math.Abs(theta.Radians) > Math.PI / 2 ? theta - Math.Sign(theta.Radians) * Angle.FromRadians(Math.PI / 2) : -theta;
                    }
                }

                // Only MEPCurve picks with a straight location line get a real crossing point. For
                // any other curve the origin stays above the global origin at the level height.
                foreach (Reference r in refList)
                {
                    // Default crossing point used when the location curve is not a straight Line.
                    var origin = new XYZ(0, 0, startLevel.Elevation);
                    if (doc.GetElement(r.ElementId) is MEPCurve directDuct)
                    {
                        if (directDuct.Location is LocationCurve crv)
                        {
                            if (crv.Curve is Line line)
                            {
                                // Crossing point of the channel's line with the current horizontal
                                // plane, passed as origin plus two basis vectors and the two end
                                // points.
                                origin = OpeningUtil.IntersectPlaneLine(
                                    plane.Origin, plane.XVec, plane.YVec,
                                    crv.Curve.GetEndPoint(0), crv.Curve.GetEndPoint(1));
                            }
                        }

                        // Re-centres the plane on the crossing point with the same X/Y basis, so
                        // the probe circle is centred on this channel.
                        plane = Plane.CreateByOriginAndBasis(origin, XYZ.BasisX, XYZ.BasisY);

                        // Standard mode with alignment computes one angle per channel, using the
                        // connector that faces upward (positive BasisZ.Z). It is folded the same
                        // way as above.
                        if (Data.OpeningCommonType == (int)ApplicationMode.Standard && App.CreateAlignedOpenings)
                        {
                            var connector = directDuct.ConnectorManager.Connectors.Cast<Connector>()
                                .Select(c => c).ToList().Where(c => c.CoordinateSystem.BasisZ.Z > 0).First();
                            var projVec = refPlane.Project(connector.CoordinateSystem.BasisX.ToVector3D()).Direction;
                            theta = Math.Sign(projVec.ToXYZ().Y) * Math.Sign(projVec.ToXYZ().X) * projVec.AngleTo(v1Plane);
                            theta = Math.Abs(theta.Radians) > Math.PI / 2 ? theta - Math.Sign(theta.Radians) * Angle.FromRadians(Math.PI / 2) : -theta;
                        }

                        var curveLoops = new List<CurveLoop>();
                        var loop = new CurveLoop();
                        // A closed circle of radius 10 internal units (feet in Revit), built as
                        // two half arcs because the loop needs separate curves that close on each
                        // other.
                        loop.Append(Arc.Create(plane, 10, 0, Math.PI));
                        loop.Append(Arc.Create(plane, 10, Math.PI, 2 * Math.PI));

                        curveLoops.Add(loop);

                        // Plane of the probe loop; its normal selects the faces that lie parallel
                        // to the level.
                        var psFace = curveLoops[0].GetPlane();
                        using (var t2 = new Transaction(doc, "Create detail curve"))
                        {
                            t2.Start();
                            // Extrudes the circle from the level upward by openingHeight.
                            // Intersecting this with the channel keeps only the part of the
                            // channel inside that vertical slab.
                            solidCropBox = GeometryCreationUtilities.CreateExtrusionGeometry(curveLoops, plane.Normal,
                                openingHeight);
                            var solidList = BrarinixSolidUtils.GetSolidIntersections(doc.Application, directDuct, solidCropBox);
                            t2.Commit();

                            // An empty result means the channel does not reach the probe. It is
                            // then added to neither the tuple list nor the id list, so it gets no
                            // opening.
                            if (solidList.Count != 0)
                            {
                                foreach (var sol in solidList)
                                {
                                    foreach (var f in sol.Faces)
                                    {
                                        // Exact type check keeps only planar faces. The next test
                                        // then keeps only faces whose normal is ± the level
                                        // normal, such as the caps where the probe cuts the
                                        // channel.
                                        if (f.GetType() != typeof(PlanarFace)) continue;
                                        var face = f as PlanarFace;
                                        var orig = face.Origin;
                                        if (!face.FaceNormal.IsAlmostEqualTo(psFace.Normal) &&
                                            !face.FaceNormal.IsAlmostEqualTo(psFace.Normal.Negate())) continue;
                                        foreach (EdgeArray edgeArray in face.EdgeLoops)
                                        {
                                            foreach (Edge edge in edgeArray)
                                            {
                                                var pList = edge.Tessellate();
                                                foreach (var vertex in pList)
                                                {
                                                    // Each tessellated edge point is flattened onto the
                                                    // level plane, then rotated by theta about the Z
                                                    // axis through the origin. This takes the box in the
                                                    // channel-aligned frame; rotating the opening later
                                                    // by −theta about the same axis maps its centre back
                                                    // to model coordinates.
                                                    var tes = refPlane.Project(vertex.ToPoint3D());
                                                    tes =  tes.Rotate(axis, theta);
                                                    if (tes.X < minX) minX = tes.X;
                                                    if (tes.Y < minY) minY = tes.Y;
                                                    if (tes.X > maxX) maxX = tes.X;
                                                    if (tes.Y > maxY) maxY = tes.Y;
                                                }
                                            }
                                        }
                                    }
                                }

                                if (Data.OpeningCommonType == (int)ApplicationMode.Standard)
                                {
                                    // Box centre. Example: min (1,2) and max (3,6) give (2,4);
                                    // with height 2 the position is (2,4,1), because Z is half the
                                    // opening height along the normal.
                                    var mitte = new UV(minX, minY) +
                                                0.5 * (new UV(maxX, maxY) - new UV(minX, minY));
                                    var position = new XYZ(mitte.U, mitte.V, 0) +
                                                   openingHeight * 0.5 * plane.Normal;
                                    double[] coordinates = new[] { minX, maxX, minY, maxY };
                                    tupelList.Add(
                                        new Tuple<double[], XYZ, ElementId, double>(coordinates, position, directDuct.Id, theta.Radians));

                                    // Resetting here gives every Standard-mode channel a box of
                                    // its own.
                                    minX = double.MaxValue;
                                    minY = double.MaxValue;
                                    maxX = double.MinValue;
                                    maxY = double.MinValue;
                                }
                                else elIdList.Add(directDuct.Id);
                            }
                        }
                    }
                }

                Element createdOpening = null;
                // The shared opening uses the box collected from all channels. If no channel hit
                // the probe, no opening is created.
                if (Data.OpeningCommonType == (int)ApplicationMode.Magic)
                {
                    // No channel hit the probe, so no opening is made and null is returned.
                    if (elIdList.Count == 0) return null;
                    var mitte = new UV(minX, minY) +
                                0.5 * (new UV(maxX, maxY) - new UV(minX, minY));
                    var position = new XYZ(mitte.U, mitte.V, 0) +
                                   openingHeight * 0.5 * plane.Normal;

                    double valOffsY = 0;
                    double valOffsX = 0;
                    // The merged box extents and the configured offsets go to
                    // GetOpeningDimensions. Its out values are passed with the centre to
                    // CreateOpeningFamilyDD.
                    GetOpeningDimensions(doc, minX, maxX, minY, maxY,
                        Data.OpeningOffsetX_DD, Data.OpeningOffsetY_DD, out valOffsX, out valOffsY);
                    createdOpening = CreateOpeningFamilyDD(uidoc, elIdList, trans, solidCropBox,
                        position, valOffsX, valOffsY);
                    // The rotation runs in its own transaction after creation, and only when
                    // alignment is on and Util.IsZero does not treat the angle as zero.
                    if (App.CreateAlignedOpenings && !Util.IsZero(theta.Radians))
                    {
                        using (Transaction t = new Transaction(doc))
                        {
                            t.Start("create opening");

                            // Rotates by −theta about the world Z axis through the origin, undoing
                            // the vertex rotation used to build the box.
                            createdOpening.Location.Rotate(
                                Line.CreateBound(XYZ.Zero, XYZ.Zero + coordDir.ToXYZ()),
                                -theta.Radians);

                            t.Commit();
                        }
                    }
                }
                else
                {
                    // One opening is made per channel tuple. createdOpening is overwritten on each
                    // pass, so the method returns the last one.
                    foreach (var tupel in tupelList)
                    {
                        double valOffsY = 0;
                        double valOffsX = 0;
                        GetOpeningDimensions(doc, tupel.Item1[0], tupel.Item1[1], tupel.Item1[2], tupel.Item1[3],
                            Data.OpeningOffsetX_DD, Data.OpeningOffsetY_DD, out valOffsX, out valOffsY);
                        createdOpening = CreateOpeningFamilyDD(uidoc, new List<ElementId> { tupel.Item3 }, trans, solidCropBox,
                            tupel.Item2, valOffsX, valOffsY);
                        if (App.CreateAlignedOpenings && !Util.IsZero(tupel.Item4))
                        {
                            using (Transaction t = new Transaction(doc))
                            {
                                t.Start("create opening");

                                // The rotation for each opening uses the angle stored with its
                                // tuple. The check before it uses that stored angle too.
                                createdOpening.Location.Rotate(
                                    Line.CreateBound(XYZ.Zero, XYZ.Zero + coordDir.ToXYZ()),
                                    -tupel.Item4);

                                t.Commit();
                            }
                        }
                    }
                }

                return createdOpening;
            }
            catch (Exception exc)
            {
                // Logs the message and stack trace to Trace and gives the caller null instead of
                // propagating the exception.
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
                return null;
            }
        }

        /// <summary>
        /// Entry point that stores the application in the static Uiapp and takes the start level
        /// from Data.StartLevelDD. If that id is not a Level, startLevel is null; the inner method
        /// then throws at its first use of Elevation, handles it in its own catch and returns null.
        /// </summary>
        private static Element CreateOpeningLevelAndHeight(ExternalCommandData commandData,
            double openingHeight)
        {
            Uiapp = commandData.Application;
            UIDocument pUiDoc = Uiapp.ActiveUIDocument;
            Document pDoc = pUiDoc.Document;

            Element creationElement = null;
            var sel = pUiDoc.Selection;
            try
            {
                var startLevel = pDoc.GetElement(Data.StartLevelDD.LevelId) as Level;
                creationElement = CreateOpeningByLevels(pUiDoc, sel, startLevel, openingHeight);
            }
            catch (Exception exc)
            {
                // Timestamped message, then the stack trace indented under it.
                Trace.WriteLine($"[{DateTime.Now}]:{exc.Message}");
                Trace.Indent();
                Trace.WriteLine($"{exc.StackTrace}");
                Trace.Unindent();
                Trace.Flush();
                return null;
            }

            return creationElement;
        }

        /// <summary>
        /// Writes CAx values onto a new instance. Every LookupParameter result is used through ?.,
        /// so a family without one of these named parameters skips that step without error.
        /// </summary>
        private static void SetCAxParameter(Document doc, FamilyInstance familyInst)
        {
            var para = familyInst.Parameters;
            var parameter = familyInst.get_Parameter((BuiltInParameter)(-1001364));
            // The built-in value is copied as a raw double only when CAx_Util reports that the
            // parameter is among the instance's parameters.
            if (CAx_Util.ContainedInCollection(parameter, para))
            {
                double val = parameter.AsDouble();
                var param = familyInst.LookupParameter("CAx_Versatzhöhe_Bauteil");
                param?.Set(val);
            }

            var paraLevel = familyInst.get_Parameter(BuiltInParameter.RBS_START_LEVEL_PARAM);
            // Prefers the start-level parameter when the instance has it. If that parameter exists
            // but its id is not a Level, ducLevel is null and LevelId is not tried.
            var ducLevel = paraLevel != null
                ? doc.GetElement(paraLevel.AsElementId()) as Level
                : doc.GetElement(familyInst.LevelId) as Level;

            if (ducLevel != null)
            {
                var param = familyInst.LookupParameter("CAx_Ebenenhöhenwert");
                param?.Set(ducLevel.Elevation);
            }

            var usageStringParameter = familyInst.LookupParameter("CAx Nutzung");
            var usageString = usageStringParameter?.AsString();
            var set = OpeningUtil.GetOpeningUseSet(doc, familyInst);

            if (set != null)
            {
                // The usage set is joined with commas, for example {"A","B"} gives "A,B", in the
                // set's enumeration order. The same text goes to both the usage and the trade
                // parameter.
                var strArr = set.ToArray();
                var param = familyInst.LookupParameter("CAx Nutzung");
                param?.Set(string.Join(",", strArr));

                param = familyInst.LookupParameter("CAx_Gewerk");
                param?.Set(string.Join(",", strArr));
            }

            // The three comment parameters are reset to an empty string on each call.
            var architektKommentarParameter = familyInst.LookupParameter("CAx_Architekt_Kommentar");
            architektKommentarParameter?.Set(string.Empty);

            var statikKommentarParam = familyInst.LookupParameter("CAx_Tragwerk_Kommentar");
            statikKommentarParam?.Set(string.Empty);

            var gebaudeTechnikKommentarParam = familyInst.LookupParameter("CAx_Gebäudetechnik_Kommentar");
            gebaudeTechnikKommentarParam?.Set(string.Empty);
        }

        /// <summary>
        /// Computes the plane n·x = dist of a polygon with unit normal n, plus its area. Null or
        /// fewer than three points, or a zero-length normal by Util.IsZero (collinear points),
        /// return false with zero outputs.
        /// </summary>
        internal static bool GetPolygonPlane(List<XYZ> polygon, out XYZ normal, out double dist, out double area)
        {
            normal = XYZ.Zero;
            dist = area = 0;
            int n = (null == polygon) ? 0 : polygon.Count;
            bool rc = 2 < n;

            if (3 == n) // For triangles:
            {
                XYZ p = polygon[0];
                XYZ q = polygon[1];
                XYZ r = polygon[2];
                XYZ pq = q - p;
                // The cross product of two edges has length twice the triangle's area. Example:
                // (0,0,0),(1,0,0),(0,1,0) give normal (0,0,1) and dist 0, and after normalising an
                // area of 0.5.
                normal = pq.CrossProduct(r - p);
                dist = normal.DotProduct(p);
            }
            else if (4 == n) // For quadrilaterals:
            {
                XYZ p = polygon[0];
                XYZ q = polygon[1];
                XYZ r = polygon[2];
                XYZ s = polygon[3];

                // Cross product of the diagonals (r−p)×(s−q); for a planar quadrilateral its
                // length is twice the area.
                normal = new XYZ(
                    (r.Y - p.Y) * (s.Z - q.Z) +
                    (r.Z - p.Z) * (q.Y - s.Y),
                    (r.Z - p.Z) * (s.X - q.X) +
                    (r.X - p.X) * (q.Z - s.Z),
                    (r.X - p.X) * (s.Y - q.Y) +
                    (r.Y - p.Y) * (q.X - s.X));

                // dist is the normal dotted with the average of the four corners.
                dist = 0.25 * (normal.X * (p.X + q.X + r.X + s.X)
                               + normal.Y * (p.Y + q.Y + r.Y + s.Y)
                               + normal.Z * (p.Z + q.Z + r.Z + s.Z));
            }
            else if (4 < n) // For general polygons:
            {
                XYZ p;
                // p, q and r slide around the polygon so that each vertex is q once, with its
                // previous and next neighbours as p and r. The first pass uses the last two points
                // as p and q and the first point as r.
                XYZ q = polygon[n - 2];
                XYZ r = polygon[n - 1];
                XYZ a = XYZ.Zero;
                for (int i = 0; i < n; ++i)
                {
                    p = q;
                    q = r;
                    r = polygon[i];
                    // Sums q.Y·(r.Z−p.Z) and its cyclic forms over all vertices. This gives an
                    // area vector whose length is twice the polygon area, as in the other cases.
                    normal = new XYZ(
                        normal.X + q.Y * (r.Z - p.Z),
                        normal.Y + q.Z * (r.X - p.X),
                        normal.Z + q.X * (r.Y - p.Y));
                    a += r;
                }
                // Plane distance through the vertex average.
                dist = a.DotProduct(normal) / n;
            }

            if (rc)
            {
                double lenNormal = normal.GetLength();
                rc = !Util.IsZero(lenNormal);
                if (rc)
                {
                    // Dividing the normal and dist by the same length keeps n·x = dist true while
                    // making n a unit vector.
                    normal = normal / lenNormal;
                    dist = dist / lenNormal;
                    area = 0.5 * lenNormal;
                }
            }

            return rc;
        }

        /// <summary>
        /// Returns a new list with each point mapped by OfPoint, which includes translation, in the
        /// input order; the input list is not changed.
        /// </summary>
        private static List<XYZ> ApplyTransform(List<XYZ> polygon, Transform t)
        {
            var tPoly = new List<XYZ>(polygon.Count);
            foreach (XYZ p in polygon)
            {
                tPoly.Add(t.OfPoint(p));
            }

            return tPoly;
        }

        /// <summary>
        /// Calculates the intersection points of a reference line with an element of a wall or ceiling
        /// </summary>
        /// <param name="wallOrCeillingRef">Reference of the element that shall be checked for intersections</param>
        /// <param name="channelRef">Reference of the element that is checked for intersections (channel)</param>
        /// <param name="isRefLink">a value indicating if the given reference is a link or a document element</param>
        /// <param name="transRef">set to null</param>
        /// <param name="isList">List of the intersection points of the element, sorted along the channel</param>
        /// <param name="evenIdx">not used</param>
        /// <returns>a value indicating if the check was completed</returns>
        public static bool CheckCollision(Reference wallOrCeillingRef, Reference channelRef, bool isRefLink, out Transform transRef,
            out List<Intersection> isList, bool evenIdx = true)
        {
            // Reads the active document from the static Uiapp, so Uiapp must already hold the
            // application, as CreateOpeningLevelAndHeight sets it.
            var doc = Uiapp.ActiveUIDocument.Document;
            Element element = null;

            var t = Transform.Identity;
            transRef = null;
            if (isRefLink)
            {
                var revitLinkInstance = doc.GetElement(wallOrCeillingRef) as RevitLinkInstance;
                var lDoc = revitLinkInstance.GetLinkDocument();
                // For a link, the element comes from the link document. Its geometry is then moved
                // into host coordinates with the link instance transform.
                t = revitLinkInstance.GetTransform();
                element = lDoc.GetElement(wallOrCeillingRef.LinkedElementId);
            }
            else
            {
                element = doc.GetElement(wallOrCeillingRef);
            }

            element.GetType();

            var wall = element;
            var options = new Options { ComputeReferences = true };
            isList = new List<Intersection>();
            var allIntersections = new List<Intersection>();

            GeometryElement geo = wall.get_Geometry(options).GetTransformed(t);

            //Get the curve element of the channel of the row
            var rawElementCurve = GetReferenceLine(doc, channelRef);

            // Only Solid objects at the top level of the geometry are tested.
            foreach (var obj in geo)
            {
                if (obj is Solid)
                {
                    foreach (Face f in (obj as Solid).Faces)
                    {
                        try
                        {
                            if (rawElementCurve != null)
                            {
                                // Every point where the channel line crosses a face is recorded
                                // together with that face.
                                f.Intersect(rawElementCurve, out var intersectionResults);
                                if (intersectionResults != null && !intersectionResults.IsEmpty)
                                    foreach (IntersectionResult ir in intersectionResults)
                                    {
                                        allIntersections.Add(new Intersection(f, ir.XYZPoint));
                                    }
                            }
                        }
                        catch (NullReferenceException)
                        {
                            // A NullReferenceException during the face tests ends the check with
                            // false, leaving isList empty.
                            return false;
                        }
                    }
                }
            }

            // With more than two hits, the extremes are kept: the hit farthest from the first,
            // then the hit farthest from that one. Example: hits at 0, 1, 4, 5 along the line give
            // 5, then 0, and the sort below orders them 0, 5.
            if (allIntersections.Count > 2)
            {
                double max = 0;
                Intersection inters1 = null;
                Intersection inters2 = null;
                // When the first hit lies on a cylindrical face, every hit is copied into isList
                // in the loop that finds the first extreme.
                if (allIntersections.First().IntersectionFace is CylindricalFace)
                {
                    // This lookup is null when the element has no LocationCurve.
                    var len = (wall.Location as LocationCurve)?.Curve;
                    for (var i = 0; i < allIntersections.Count; i++)
                    {
                        var d = allIntersections[i].IntersectionPoint.DistanceTo(allIntersections.First().IntersectionPoint);
                        if (d > max)
                        {
                            max = d;
                            inters1 = allIntersections[i];
                        }
                        isList.Add(allIntersections[i]);
                    }

                    max = 0;
                    foreach (var intersection in allIntersections)
                    {
                        var d = intersection.IntersectionPoint.DistanceTo(inters1.IntersectionPoint);
                        if (d > max)
                        {
                            max = d;
                            inters2 = intersection;
                        }
                    }
                }
                else
                {
                    foreach (var intersection in allIntersections)
                    {
                        var d = intersection.IntersectionPoint.DistanceTo(allIntersections.First().IntersectionPoint);
                        if (d > max)
                        {
                            max = d;
                            inters1 = intersection;
                        }
                    }
                    isList.Add(inters1);

                    max = 0;
                    foreach (var intersection in allIntersections)
                    {
                        var d = intersection.IntersectionPoint.DistanceTo(inters1.IntersectionPoint);
                        if (d > max)
                        {
                            max = d;
                            inters2 = intersection;
                        }
                    }
                    isList.Add(inters2);
                }
            }
            else
            {
                // Two or fewer hits are kept as they are; isList is then the same list object as
                // allIntersections.
                isList = allIntersections;
            }
            // Orders the points by their projected parameter on the channel's reference line, from
            // its start toward its end.
            isList.Sort((a, b) => rawElementCurve.Project(a.IntersectionPoint).Parameter.CompareTo(rawElementCurve.Project(b.IntersectionPoint).Parameter));
            return true;
        }
    }
}
