/*
 * Sizes, places and tracks opening family instances in a Revit document, working in internal feet.
 * Each opening keeps the ids of the channel elements it serves (ducts, pipes, cable trays and
 * similar) in the "ElementIdList" field of an extensible-storage entity. recalcOpening reads that
 * list to resize and move the opening. The Add/Del methods change the list and keep
 * App.IdReference in step with it; that dictionary, keyed by project Guid, maps each channel or
 * insulation id to references back to openings. CreateIdReferenceList rebuilds a project's entry
 * by calling AddToIdReferenceList for every configured opening family instance, and the other
 * dictionary methods expect that entry to exist.
 */
using System.Linq;
using System.Collections.Generic;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;

using MathNet.Spatial.Euclidean;
using Plane = Autodesk.Revit.DB.Plane;

using System;
using System.IO;
using Autodesk.Revit.DB.Mechanical;

namespace MivaRia
{
    using VelvaTro_Utils;
    using System.Configuration;
    using System.Diagnostics;
    using log4net;
    using SOLNENIA;

    /// <summary>
    /// All members are static, so the class holds no state of its own; the state it changes is the
    /// document and the App.IdReference dictionary.
    /// </summary>
    class OpeningUtil
    {
        /// <summary>
        /// logger
        /// </summary>
        private static readonly ILog logger = LogManager.GetLogger(typeof(OpeningUtil));

        private const double _eps = 1.0e-9;

        /// <summary>
        /// Read-only access to the fixed tolerance of 1e-9.
        /// </summary>
        public static double Eps
        {
            get { return _eps; }
        }

        public static XYZ IntersectPlaneLine(XYZ Q, XYZ u, XYZ v, XYZ p0, XYZ p1)
        {
            // The plane is the point Q spanned by u and v, so its normal is u×v. The line is p0 +
            // t·(p1 − p0), and solving (p0 + t·P − Q)·n = 0 gives t = −(p0 − Q)·n / (P·n). t is
            // not clamped, so the point can lie beyond p0 or p1. Example: Q=(0,0,0), u=(1,0,0),
            // v=(0,1,0) gives n=(0,0,1); p0=(0,0,−1), p1=(0,0,1) gives P=(0,0,2), denom 2, numer
            // 1, t 0.5 and the point (0,0,0).
            var P = p1 - p0;
            var n = u.CrossProduct(v);

            var denom = P.DotProduct(n);
            // The test is exact: only a line exactly parallel to the plane returns null, while a
            // nearly parallel one yields a very large t.
            if (denom == 0.0)
            {
                // n and P are orthogonal, line does not intersect plane at a single point.
                return null;
            }

            var numer = -(p0 - Q).DotProduct(n);
            var t = numer / denom;
            return p0 + P * t;
        }

        // All values throughout are expected to be in feet
        public static XYZ intersectPlaneLine2Points(XYZ pointOnPlane, Plane plane, XYZ p0, XYZ p1)
        {
            XYZ P = p1 - p0;
            // The direction is not normalized, so the parameter d found later is a fraction of
            // the p0 to p1 segment.
            XYZ lineDir = P;
            // Passing true keeps only hits with 0 <= d <= 1, that is, within the segment from p0
            // to p1.
            return intersectPlaneLinePointDirection(pointOnPlane, plane, p0, lineDir, true);
        }

        // All values throughout are expected to be in feet
        public static XYZ intersectPlaneLinePointDirection(XYZ pointOnPlane, Plane plane, XYZ p0, XYZ lineDir, bool betweenPoints)
        {
            // Solves n·(p0 + d·lineDir − pointOnPlane) = 0 for d = n·(pointOnPlane − p0) /
            // n·lineDir. It uses the plane's normal with the separate pointOnPlane, not
            // plane.Origin. The result stays null for a parallel line, for d < 0 (a hit behind
            // p0), and with betweenPoints for d > 1. Example: n=(0,0,1), pointOnPlane=(0,0,5),
            // p0=origin, lineDir=(0,0,2) give d = 5/2 = 2.5, so the call returns null with
            // betweenPoints and (0,0,5) without it.
            XYZ result = null;

            // The parallel test goes through the IsZero extension rather than an exact compare
            // against 0.
            if (!plane.Normal.DotProduct(lineDir).IsZero())
            {
                double d = plane.Normal.DotProduct(pointOnPlane - p0) / plane.Normal.DotProduct(lineDir);
                if (d >= 0)
                {
                    if (betweenPoints)
                    {
                        if (d <= 1)
                        {
                            result = p0 + lineDir * d;
                        }
                    }
                    else
                    {
                        result = p0 + lineDir * d;
                    }
                }
            }
            return result;
        }

        public static IList<ElementId> selectOpenings(Document doc, string pName, string pValue)
        {
            // Returns the ids of element types (not instances) whose parameter named pName holds
            // the string pValue. The candidate parameters are those filterable for the single
            // category id below. Any exception in the lookup or the collection goes to the catch,
            // which traces it and returns null, not an empty list.
            IList<ParameterFilterableValueProvider> r1 = ParameterFilterUtilities.GetAllFilterableCategories();
            HashSet<ElementId> r2 = new HashSet<ElementId>();
            // A fixed built-in category id; filterable parameters are gathered for this one
            // category only.
            ElementId categoryId = new ElementId(-2001140);
            ICollection<ElementId> filterableParameterIds = ParameterFilterUtilities.GetFilterableParametersInCommon(doc, new ElementId[] { categoryId });
            ElementFilter elementFilter = null;
            try
            {
                foreach (ElementId parameterId in filterableParameterIds)
                {
                    // Built-in parameters have negative ids and no element of their own, so only
                    // non-negative ids are resolved and compared by name. If several parameters
                    // share pName, the last one in the loop decides the filter.
                    if ((parameterId.IntegerValue >= 0 && doc.GetElement(parameterId).Name.Equals(pName)))
                    {
                        // The filter stays alive so that the collector below can use it.
                        elementFilter = new ElementParameterFilter(new FilterStringRule(new ParameterValueProvider(parameterId), new FilterStringEquals(), pValue, false));
                    }
                }
                using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                {
                    // WhereElementIsElementType limits the result to types, so openings are found
                    // through their family types.
                    return collector.WhereElementIsElementType().WherePasses(elementFilter).ToElementIds().ToList();
                }
            }
            catch (Exception ex)
            {
                // Errors are only traced; the caller gets default (null) back in that case.
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
            return default;
        }


        public static void recalcOpening(Document doc, Data data, IList<ElementId> openingsList)
        {
            // For each opening, rebuilds its size and position from the channels listed in its
            // stored ElementIdList. It extrudes a disc-shaped solid in front of the opening and
            // intersects each channel with it. The faces cut out at the front and back are bounded
            // in the front plane, the bounds are widened by margins from Data, and sizes and a new
            // location are written to the instance. These writes change the model, so the call
            // must run inside an open Revit transaction.
            foreach (ElementId openingId in openingsList)
            {
                // Invalid ids in the input list are skipped and not resolved.
                if (openingId == ElementId.InvalidElementId)
                {
                    continue;
                }

                Element openingElmnt = doc.GetElement(openingId);

                // An opening that has "CAx Autoupdate" but no value, or the value 0, is left
                // unchanged; an opening without that parameter is always processed.
                if (openingElmnt.ParametersMap.Contains("CAx Autoupdate"))
                {
                    Parameter p = openingElmnt.ParametersMap["CAx Autoupdate"];
                    if (!p.HasValue || p.AsInteger() == 0)
                        continue;
                }

                Schema schema = ElementSchemaHelper.GetElementSchema();
                Entity entity = openingElmnt.GetEntity(schema);
                // The code treats an entity whose Schema is null as "no stored channel list" and
                // skips the opening.
                if (entity.Schema == null)
                    continue;

                IList<ElementId> ductElmntIds = entity.Get<IList<ElementId>>("ElementIdList");
                // The type must match exactly; elements of any other runtime type are passed over
                // without a message.
                if (openingElmnt.GetType() == typeof(FamilyInstance))
                {
                    FamilyInstance familyInstanceElmnt = openingElmnt as FamilyInstance;
                    XYZ orientation = familyInstanceElmnt.FacingOrientation;
                    XYZ location = (familyInstanceElmnt.Location as LocationPoint).Point;
                    Level level = doc.GetElement(familyInstanceElmnt.LevelId) as Level;

                    // Builds a basis from the instance orientation: up = Hand × Facing and right =
                    // up × Facing. Example: Hand (1,0,0) and Facing (0,1,0) give up (0,0,1) and
                    // right (−1,0,0).
                    XYZ up = familyInstanceElmnt.HandOrientation.CrossProduct(familyInstanceElmnt.FacingOrientation);
                    XYZ right = up.CrossProduct(familyInstanceElmnt.FacingOrientation);

                    // Depth defaults to 0.5 ft. It is both the extrusion length and, halved, the
                    // distance the front plane sits ahead of the location point.
                    double length = 0.5;
                    if (familyInstanceElmnt.LookupParameter("Tiefe") != null)
                        length = familyInstanceElmnt.LookupParameter("Tiefe").AsDouble();

                    // "OKB_zu_Achse" is added to the instance point together with the level
                    // elevation, which counts as 0 when there is no level.
                    if (familyInstanceElmnt.LookupParameter("OKB_zu_Achse") != null)
                    {
                        double z_value = familyInstanceElmnt.LookupParameter("OKB_zu_Achse").AsDouble();
                        location = new XYZ(location.X, location.Y, location.Z + z_value + (level != null ? level.Elevation : 0.0));
                    }

                    double offsetV = 0.0;                    //Vertikal
                    // When "Deckenhöhe" exists it overrides the depth read from "Tiefe", because
                    // both assign the same variable.
                    if (familyInstanceElmnt.LookupParameter("Deckenhöhe") != null)
                        length = familyInstanceElmnt.LookupParameter("Deckenhöhe").AsDouble();

                    // With "Versatz" present the basis turns: the depth direction becomes Facing ×
                    // Hand (the earlier up, negated), up becomes Facing and right becomes Hand.
                    // offsetV takes the current value, which is written back unchanged at the end.
                    if (familyInstanceElmnt.LookupParameter("Versatz") != null)
                    {
                        orientation = familyInstanceElmnt.FacingOrientation.CrossProduct(familyInstanceElmnt.HandOrientation);
                        up = familyInstanceElmnt.FacingOrientation;
                        right = familyInstanceElmnt.HandOrientation;
                        offsetV = familyInstanceElmnt.LookupParameter("Versatz").AsDouble();
                    }                    

                    // CreateByOriginAndBasis gives the normal right × up; in the earlier example
                    // (−1,0,0) × (0,0,1) = (0,1,0), which is Facing. The origin is shifted half
                    // the depth along orientation.
                    Plane openingPlane = Plane.CreateByOriginAndBasis(location + orientation * (length / 2.0), right, up);

                    Plane startPlane = null;

                    #region Elbow-Rund
                    CurveLoop loop = new CurveLoop();
                    List<CurveLoop> loops = new List<CurveLoop>();

                    // Two half arcs of radius 20 around the plane origin close into one full
                    // circle, which becomes the profile of the extrusion below.
                    loop = new CurveLoop();
                        loop.Append(Arc.Create(openingPlane, 20, 0, Math.PI));
                        loop.Append(Arc.Create(openingPlane, 20, Math.PI, 2 * Math.PI));
                    loops.Add(loop);
                    #endregion           

                    Plane plane = loops[0].GetPlane();
                    // The bounds start at the opposite extremes, so the first projected point sets
                    // both the minimum and the maximum.
                    double xMin = double.MaxValue, yMin = double.MaxValue, xMax = double.MinValue, yMax = double.MinValue;
                    List<FaceListElement> faceListElmntList = new List<FaceListElement>();

                    XYZ vektor0 = openingPlane.Normal.Negate();
                    // Extruding along the negated normal by the full depth gives a cylinder whose
                    // front cap lies on openingPlane and whose back cap is one depth behind it.
                    Solid nSolid = GeometryCreationUtilities.CreateExtrusionGeometry(loops, vektor0, length);

                    PlanarFace openingPlanarFace = null;
                    PlanarFace startPlanarFace = null;

                    // The cylinder's side face is not planar and is ignored. The cap whose normal
                    // matches openingPlane becomes the front face, and the other planar cap
                    // becomes the start face, whose plane is startPlane.
                    foreach (Autodesk.Revit.DB.Face face in nSolid.Faces)
                    {
                        PlanarFace planarFace = face as PlanarFace;
                        if (planarFace != null)
                        {
                            if (planarFace.FaceNormal.IsAlmostEqualTo(openingPlane.Normal))
                            {
                                openingPlanarFace = planarFace;
                            }
                            else
                            {
                                startPlanarFace = planarFace;
                                startPlane = startPlanarFace.GetEdgesAsCurveLoops()[0].GetPlane();
                            }
                        }
                    }

                    //capture all intersections with ducts and cableTray
                    try
                    {
                        // For each listed channel, the solids where it meets the cylinder are
                        // searched for two faces: one parallel to the front plane and nearest to
                        // it, and one parallel to startPlane and nearest to that plane.
                        foreach (ElementId elmntId in ductElmntIds)
                        {
                            if (elmntId == ElementId.InvalidElementId)
                                continue;

                            Element elmnt = doc.GetElement(elmntId);
                            List<Solid> solids = BrarinixSolidUtils.GetSolidIntersections(doc.Application, elmnt, nSolid);
                            PlanarFace openingPlanarFaceXYZPoint = null;
                            PlanarFace startPlanarFaceXYZPoint = null;

                            foreach (Solid solid in solids)
                            {
                                // The distances restart for each intersection solid, so a later
                                // solid that has matching faces replaces the faces picked from an
                                // earlier one.
                                double openingDist = Double.MaxValue;
                                double startDist = Double.MaxValue;

                                foreach (Autodesk.Revit.DB.Face face in solid.Faces)
                                {
                                    if (face.GetType() == typeof(PlanarFace))
                                    {
                                        PlanarFace planarFace = face as PlanarFace;
                                        XYZ origin = planarFace.Origin;
                                        XYZ normal = planarFace.FaceNormal;
                                        planarFace.Project(origin);

                                        if (normal.IsAlmostEqualTo(openingPlane.Normal))
                                        {
                                            double dist = Math.Abs(openingPlane.SignedDistanceTo(origin));
                                            if (openingDist > dist)
                                            {
                                                openingDist = dist;
                                                openingPlanarFaceXYZPoint = planarFace;
                                            }
                                        }
                                        else
                                        {
                                            double distPlane = openingPlane.SignedDistanceTo(startPlane.Origin);
                                            if (normal.IsAlmostEqualTo(startPlane.Normal))
                                            {
                                                double dist = Math.Abs(startPlane.SignedDistanceTo(origin));
                                                if (startDist > dist)
                                                {
                                                    startDist = dist;
                                                    startPlanarFaceXYZPoint = planarFace;
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            // A channel counts only where both its front and its start face were
                            // found.
                            if (openingPlanarFaceXYZPoint != null && startPlanarFaceXYZPoint != null)
                                faceListElmntList.Add(new FaceListElement(0.0, new List<Tuple<PlanarFace, PlanarFace>> { new Tuple<PlanarFace, PlanarFace>(openingPlanarFaceXYZPoint, startPlanarFaceXYZPoint) }));
                        }

                        // The bounds take in the outline of both faces of each channel, in the UV
                        // coordinates of the front face.
                        foreach (FaceListElement e in faceListElmntList)
                        {
                            foreach (Tuple<PlanarFace, PlanarFace> facePair in e.faces)
                                foreach (PlanarFace channelFace in new[] { facePair.Item1, facePair.Item2 })
                                    foreach (EdgeArray edgeArray in channelFace.EdgeLoops)
                                        foreach (Edge edge in edgeArray)
                                            foreach (XYZ point in edge.Tessellate())
                                            {
                                                // Each tessellated edge point is taken into the UV
                                                // frame of the front plane, so the bounds are
                                                // measured in that plane's own axes.
                                                UV uv = openingPlanarFace.GetPlane().ProjectInto(point);
                                                xMin = Math.Min(xMin, uv.U);
                                                yMin = Math.Min(yMin, uv.V);
                                                xMax = Math.Max(xMax, uv.U);
                                                yMax = Math.Max(yMax, uv.V);
                                            }
                        }
                        double height, width;
                        int significance;

                        #region BerechneBreiteHoeheMitRundung
                        // The number of decimals used when rounding millimetre values depends on
                        // the document's length display unit: 4 for metres, 1 for millimetres and
                        // 2 for any other unit.
                        DisplayUnitType displayUnitTypeLength = (doc.GetUnits().GetFormatOptions(UnitType.UT_Length)).DisplayUnits;

                        switch (displayUnitTypeLength)
                        {
                            case DisplayUnitType.DUT_METERS:
                                significance = 4;
                                break;
                            case DisplayUnitType.DUT_MILLIMETERS:
                                significance = 1;
                                break;
                            default:
                                significance = 2;
                                break;
                        }

                        // Multiplying by 304.8 converts feet to millimetres (1 ft = 304.8 mm); the
                        // value is rounded in mm and converted back. Example with 1 decimal:
                        // 0.33333 ft → 101.598984 mm → 101.6 mm → 0.3333333 ft.
                        double offsetWidth = Math.Round(Data.OpeningOffsetX_WD * 304.8, significance) / 304.8;
                        double offsetHeight = Math.Round(Data.OpeningOffsetY_WD * 304.8, significance) / 304.8;                       

                        width = Math.Round(Math.Abs(xMax - xMin) * 304.8, significance) / 304.8;   //NACH mm
                        height = Math.Round(Math.Abs(yMax - yMin) * 304.8, significance) / 304.8;


                        // The width with both side offsets goes through
                        // Data.GetOpeningWidthOffset, and the returned value is used below as an
                        // extra margin on each side.
                        width = Data.GetOpeningWidthOffset(width + 2.0 * offsetWidth);
                        height = Data.GetOpeningHeightOffset(height + 2.0 * offsetHeight);

                        // Each side grows by the offset plus the returned margin. Example: xMin 0,
                        // xMax 1, offsetWidth 0.1 and a returned width of 0.2 give xMin −0.3, xMax
                        // 1.3 and a final width of 1.6.
                        xMin -= offsetWidth + width;
                        yMin -= offsetHeight + height;
                        xMax += offsetWidth + width;
                        yMax += offsetHeight + height;

                        width = Math.Abs(xMax - xMin);
                        height = Math.Abs(yMax - yMin);

                        #endregion

                        // The centre of the UV box is its minimum corner plus half the diagonal.
                        UV center = new UV(xMin, yMin) + 0.5 * (new UV(xMax, yMax) - new UV(xMin, yMin));

                        // Evaluate turns the UV centre back into a 3D point on the front face of
                        // the cylinder.
                        XYZ centerPoint = openingPlanarFace.Evaluate(center);

                        // The centre is projected onto the back cap, which gives the matching
                        // point at the far end of the depth.
                        IntersectionResult xyzPt = startPlanarFace.Project(centerPoint);

                        double zCoordinate = level != null ? level.Elevation : 0.0;

                        // Heights are made relative to the level elevation, which counts as 0 when
                        // the instance has no level.
                        centerPoint = new XYZ(centerPoint.X, centerPoint.Y, centerPoint.Z - zCoordinate);

                        // The new location is the midpoint between the front centre and its back
                        // projection, both relative to the level. Example: centre (0,0,3) and back
                        // point (0,1,3) with elevation 0 give (0,0.5,3).
                        XYZ location1 = centerPoint + 0.5 * (xyzPt.XYZPoint - zCoordinate * XYZ.BasisZ - centerPoint);

                        if (familyInstanceElmnt.LookupParameter("OKB_zu_Achse") != null)
                        {
                            double z_value1 = (centerPoint - openingPlane.Origin).GetLength();
                            var z_value2 = familyInstanceElmnt.LookupParameter("OKB_zu_Achse").AsDouble();
                            // The parameter receives the centre's level-relative Z.
                            familyInstanceElmnt.LookupParameter("OKB_zu_Achse").Set(centerPoint.Z);
                        }

                        XYZ right1 = familyInstanceElmnt.FacingOrientation.CrossProduct(familyInstanceElmnt.HandOrientation);

                        LocationPoint locationPoint = familyInstanceElmnt.Location as LocationPoint;

                        // The rotation is rounded to 12 places and compared with 0, 2π and π. At
                        // those angles width and height are swapped; at π/2, for example, they are
                        // not.
                        if ((Math.Round(locationPoint.Rotation, 12).Equals(0.0))
                            || (Math.Round(locationPoint.Rotation, 12).Equals(Math.Round(2.0 * Math.PI, 12)))
                            || (Math.Round(locationPoint.Rotation, 12).Equals(Math.Round(Math.PI, 12))))
                        {
                            //swap
                            double tmp = width;
                            width = height;
                            height = tmp;
                        }

                        //Werte werden im MS-ReferenceWert abgelegt.
                        if (familyInstanceElmnt.LookupParameter("Breite_Obj") != null)
                            familyInstanceElmnt.LookupParameter("Breite_Obj").Set(height);
                        // Breite_Obj receives height and Tiefe_Obj receives width, while
                        // Trassenbreite and Trassenhöhe take width and height directly. Each is
                        // set only if the family defines it.
                        if (familyInstanceElmnt.LookupParameter("Tiefe_Obj") != null)
                            familyInstanceElmnt.LookupParameter("Tiefe_Obj").Set(width);
                        if (familyInstanceElmnt.LookupParameter("Trassenbreite") != null)
                            familyInstanceElmnt.LookupParameter("Trassenbreite").Set(width);
                        if (familyInstanceElmnt.LookupParameter("Trassenhöhe") != null)
                            familyInstanceElmnt.LookupParameter("Trassenhöhe").Set(height);

                        locationPoint = familyInstanceElmnt.Location as LocationPoint;
                        // Setting Point moves the instance to the computed midpoint.
                        locationPoint.Point = location1;
                        if (familyInstanceElmnt.LookupParameter("Versatz") != null)
                            familyInstanceElmnt.LookupParameter("Versatz").Set(offsetV);
                    }
                    catch (Exception exception)
                    {
                        // A failure ends work on this opening only. Parameters already set for it
                        // stay set, and the loop goes on to the next id.
                        logger.Error("Error: ", exception);
                        continue;
                    }
                }
            }
        }

        /// <summary>
        /// add elementIds to extensible storage of opening element and Id references to static dictionary of opening family instances to channel etc. families
        /// </summary>
        /// <param name="openingElmnt"></param>
        /// <param name="channelElmntIds"></param>
        /// <returns></returns>
        public static IList<ElementId> AddToElementIdList(Document doc, Element openingElmnt, IList<ElementId> channelElmntIds, Guid projectIdentifier_Guid)
        {
            // Merges channelElmntIds into the opening's stored ElementIdList, adding the duct or
            // pipe insulation of each newly added channel. It then writes the list back through a
            // fresh entity and registers the opening in App.IdReference for every passed channel
            // and its insulation. openingList and result are the same list object, so the returned
            // list already includes the additions.
            IList<ElementId> result = null;

            Schema schema = ElementSchemaHelper.GetElementSchema();
            Entity entity = openingElmnt.GetEntity(schema);
            if (entity.Schema == null)
                entity = new Entity(schema);

            Field fld = entity.Schema.GetField("ElementIdList");
            result = entity.Get<IList<ElementId>>("ElementIdList");
            // When the schema defines the field, the old entity is deleted and an empty one
            // created; the SetEntity below then stores exactly the merged list.
            if (fld != null)
            {
                openingElmnt.DeleteEntity(schema);
                entity = new Entity(schema);
            }

            IList<ElementId> openingList = result;

            foreach (ElementId elmntId in result)
            {
                if (elmntId == ElementId.InvalidElementId)
                    continue;

                if (openingList.Contains(elmntId))
                    continue;

                openingList.Add(elmntId);
            }

            #region isoComponent
            // Invalid ids and ids already stored are skipped, so insulation is looked up only for
            // channels that are new to the list.
            foreach (ElementId elmntId in channelElmntIds)
            {
                if (elmntId == ElementId.InvalidElementId)
                    continue;

                if (openingList.Contains(elmntId))
                    continue;

                openingList.Add(elmntId);

                InsulationLiningBase iso = Util.GetInsulationLiningBaseFromElement(doc.GetElement(elmntId));
                if (iso != null)
                {
                    // Only insulation of the duct-insulation or pipe-insulation category is
                    // recorded.
                    if (iso.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctInsulations ||
                        iso.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeInsulations)
                    {
                        // Insulation is added only if its id is not yet in the list.
                        if (!openingList.Contains(iso.Id))
                            openingList.Add(iso.Id);
                    }
                }
            }
            #endregion

            // Setting the field and attaching the entity changes the element, so the call needs an
            // open transaction.
            entity.Set<IList<ElementId>>("ElementIdList", openingList);
            openingElmnt.SetEntity(entity);

            // The file name without its extension is stored in each reference, together with the
            // project Guid.
            string fileName = Path.GetFileNameWithoutExtension(doc.PathName);
            // Every passed id is registered here, keyed by its integer value, including ids the
            // merge above skipped as already stored.
            foreach (ElementId elmntId in channelElmntIds)
            {
                Element duct = doc.GetElement(elmntId);
                bool isSupportLine = false;
                // Placeholder pipes and ducts count as support lines; every other element keeps
                // false.
                if (duct is Autodesk.Revit.DB.Plumbing.Pipe)
                {
                    isSupportLine = (duct as Autodesk.Revit.DB.Plumbing.Pipe).IsPlaceholder;
                }
                else
                {
                    if (duct is Duct)
                        isSupportLine = (duct as Duct).IsPlaceholder;
                }

                InsulationLiningBase iso = Util.GetInsulationLiningBaseFromElement(duct);
                // The insulation key is created here with a new channel key, or further below.
                if (!App.IdReference[projectIdentifier_Guid].ContainsKey(elmntId.IntegerValue))
                {
                    App.IdReference[projectIdentifier_Guid].Add(elmntId.IntegerValue, new List<OpeningIdReference>());
                    if (iso != null)
                    {
                        if (iso.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctInsulations ||
                            iso.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeInsulations)
                        {
                            if (!App.IdReference[projectIdentifier_Guid].ContainsKey(iso.Id.IntegerValue))
                                App.IdReference[projectIdentifier_Guid].Add(iso.Id.IntegerValue, new List<OpeningIdReference>());
                        }
                    }
                }

                // The insulation receives its own reference, which carries the insulation id in
                // place of the channel id.
                if (iso != null)
                {
                    if (iso.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctInsulations ||
                        iso.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeInsulations)
                    {
                        var openingIdReferenceIso = new OpeningIdReference(projectIdentifier_Guid, fileName, openingElmnt.Id, iso.Id);
                        // A key for iso.Id is created here when the channel key already existed
                        // without one.
                        if (!App.IdReference[projectIdentifier_Guid].ContainsKey(iso.Id.IntegerValue))
                            App.IdReference[projectIdentifier_Guid].Add(iso.Id.IntegerValue, new List<OpeningIdReference>());
                        App.IdReference[projectIdentifier_Guid][iso.Id.IntegerValue].Add(openingIdReferenceIso);
                    }
                }

                MEPCurve mepCurve = duct as MEPCurve;
                // For a placeholder curve, this opening's first existing reference is dropped and
                // a new one carries the line's origin and direction. Only a straight Line location
                // is recorded.
                if (mepCurve != null && isSupportLine)
                {
                    IEnumerable<OpeningIdReference> openingIdListQuery = from p in App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue]
                                                                            where p.OpeningId == openingElmnt.Id.IntegerValue
                                                                            select p;
                    if (openingIdListQuery.Any())
                    {
                        int index = App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue].IndexOf(openingIdListQuery.First());
                        App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue].RemoveAt(index);
                    }

                    Line curve = (mepCurve.Location as LocationCurve)?.Curve as Line;
                    if (curve != null)
                    {
                        var openingIdReference = new OpeningIdReference(projectIdentifier_Guid, fileName, openingElmnt.Id, elmntId, isSupportLine, curve.Origin, curve.Direction);
                        App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue].Add(openingIdReference);
                        Debug.WriteLine(string.Format("openingIdReference[{0}][{1}]:", projectIdentifier_Guid, elmntId.IntegerValue));
                        Debug.WriteLine(openingIdReference.ToString());
                    }
                }
                else
                {
                    // Other channels get a plain reference appended to their list.
                    var openingIdReference = new OpeningIdReference(projectIdentifier_Guid, fileName, openingElmnt.Id, elmntId);
                    App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue].Add(openingIdReference);
                    Debug.WriteLine(string.Format("openingIdReference[{0}][{1}]:", projectIdentifier_Guid, elmntId.IntegerValue));
                    Debug.WriteLine(openingIdReference.ToString());
                }
            }
            return result;
        }

        /// <summary>
        /// eintragen der in der Id-Liste des Durchbruches gespeicherten channel (duct, pipe, cableTray etc.) ElementIds in die Id-Referenceliste (pipe etc. -> opening)
        /// </summary>
        /// <param name="openingElmnt"></param>
        /// <returns></returns>
        public static bool AddToIdReferenceList(Document doc, Element openingElmnt, Guid projectIdentifier_Guid)
        {
            // Registers in App.IdReference every channel stored on the opening. It returns false
            // when the opening has no entity or the schema has no "ElementIdList" field, and true
            // otherwise. The project Guid must already be a key in App.IdReference.
            Schema schema = ElementSchemaHelper.GetElementSchema();
            Entity entity = openingElmnt.GetEntity(schema);
            if (entity.Schema == null)
                return false;

            Field fld = entity.Schema.GetField("ElementIdList");
            if (fld == null)
                return false;

            IList<ElementId> result = entity.Get<IList<ElementId>>("ElementIdList");

            string fileName = Path.GetFileNameWithoutExtension(doc.PathName);

            foreach (ElementId elmntId in result)
            {
                if (elmntId == ElementId.InvalidElementId)
                    continue;

                Element duct = doc.GetElement(elmntId);
                bool isSupportLine = false;

                // Both type checks run; for a given element at most one of them applies.
                if (duct is Autodesk.Revit.DB.Plumbing.Pipe)
                {
                    isSupportLine = (duct as Autodesk.Revit.DB.Plumbing.Pipe).IsPlaceholder;
                }
                if (duct is Duct)
                    isSupportLine = (duct as Duct).IsPlaceholder;

                InsulationLiningBase iso = Util.GetInsulationLiningBaseFromElement(duct);
                // A new channel key comes with an insulation key if the channel has duct or pipe
                // insulation.
                if (!App.IdReference[projectIdentifier_Guid].ContainsKey(elmntId.IntegerValue))
                {
                    App.IdReference[projectIdentifier_Guid].Add(elmntId.IntegerValue, new List<OpeningIdReference>());
                    if (iso != null)
                    {
                        if (iso.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctInsulations ||
                            iso.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeInsulations)
                        {
                            if (!App.IdReference[projectIdentifier_Guid].ContainsKey(iso.Id.IntegerValue))
                                App.IdReference[projectIdentifier_Guid].Add(iso.Id.IntegerValue, new List<OpeningIdReference>());
                        }
                    }
                }

                // This opening's first earlier reference under the channel is removed before the
                // new one is added. If the list held at most one, a repeated call still leaves one
                // reference per opening and channel.
                IEnumerable<OpeningIdReference> openingIdListQuery = from p in App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue]
                                                                        where p.OpeningId == openingElmnt.Id.IntegerValue
                                                                        select p;
                if (openingIdListQuery.Any())
                {
                    int index = App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue].IndexOf(openingIdListQuery.First());
                    App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue].RemoveAt(index);
                }

                MEPCurve mepCurve = duct as MEPCurve;
                if (mepCurve != null && isSupportLine)
                {
                    Line curve = (mepCurve.Location as LocationCurve)?.Curve as Line;
                    if (curve != null)
                    {
                        var openingIdReference = new OpeningIdReference(projectIdentifier_Guid, fileName, openingElmnt.Id, elmntId, isSupportLine, curve.Origin, curve.Direction);
                        App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue].Add(openingIdReference);
                        // A placeholder's reference is also added to its insulation's list, looked
                        // up by the insulation id.
                        if (iso != null)
                        {
                            if (iso.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctInsulations ||
                                iso.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeInsulations)
                            {
                                App.IdReference[projectIdentifier_Guid][iso.Id.IntegerValue].Add(openingIdReference);
                            }
                        }
                        Debug.WriteLine(string.Format("openingIdReference[{0}][{1}]:", projectIdentifier_Guid, elmntId.IntegerValue));
                        Debug.WriteLine(openingIdReference.ToString());
                    }
                }
                else
                {
                    var openingIdReference = new OpeningIdReference(projectIdentifier_Guid, fileName, openingElmnt.Id, elmntId);
                    App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue].Add(openingIdReference);
                    Debug.WriteLine(string.Format("openingIdReference[{0}][{1}]:", projectIdentifier_Guid, elmntId.IntegerValue));
                    Debug.WriteLine(openingIdReference.ToString());
                }
            }
            return true;
        }

        public static HashSet<string> GetOpeningUseSet(Document doc, Element openingElmnt)
        {
            // Collects short system codes for the channels stored on the opening. Pipes and flex
            // pipes give the first two characters of their system abbreviation (the whole value if
            // it has one character). Ducts, flex ducts and duct-terminal instances give AirAbbrev,
            // and cable trays and conduits give ElAbbrev. Other elements add nothing. The result
            // is null when the opening has no entity.
            Schema schema = ElementSchemaHelper.GetElementSchema();
            Entity entity = openingElmnt.GetEntity(schema);
            if (entity.Schema == null)
                return null;

            IList<ElementId> result = entity.Get<IList<ElementId>>("ElementIdList");

            HashSet<string> openingSet = new HashSet<string>();

            foreach (ElementId elmntId in result)
            {
                Element duct = doc.GetElement(elmntId);

                if (duct is Autodesk.Revit.DB.Plumbing.Pipe || duct is Autodesk.Revit.DB.Plumbing.FlexPipe)
                {
                    string system = string.Empty;
                    string abbrevSystemName = duct.get_Parameter(BuiltInParameter.RBS_DUCT_PIPE_SYSTEM_ABBREVIATION_PARAM).AsString();
                    // A null or empty abbreviation is skipped.
                    if (!string.IsNullOrEmpty(abbrevSystemName))
                    {
                        if (abbrevSystemName.Length > 1)
                        {
                            // Example: the abbreviation "ABC" yields "AB"; the set keeps each code
                            // only once.
                            system = abbrevSystemName.Substring(0, 2);
                        }
                        else
                        {
                            system = abbrevSystemName;
                        }
                        openingSet.Add(system);
                    }
                }
                else if (duct is Autodesk.Revit.DB.Mechanical.Duct || duct is Autodesk.Revit.DB.Mechanical.FlexDuct || (duct is FamilyInstance && duct.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctTerminal))
                {
                    openingSet.Add(Resources.VelvaTro.AirAbbrev);
                }
                else if (duct is Autodesk.Revit.DB.Electrical.CableTray || duct is Autodesk.Revit.DB.Electrical.Conduit)
                {
                    openingSet.Add(Resources.VelvaTro.ElAbbrev);
                }
            }
            return openingSet;
        }

        /// <summary>
        /// installierte Durchbrüche in die Verweisliste der RevitInstanzen eintragen
        /// </summary>
        /// <param name="doc"></param>
        public static void CreateIdReferenceList(Document doc, Guid projectIdentifier_Guid)
        {
            // Rebuilds the App.IdReference entry for one project from all placed opening
            // instances. Family names come from the "FamiliesList" setting of the
            // "OpeningFamilies" section in the config file beside the App assembly. Any exception
            // is traced and not rethrown, so the entry may be left partly filled.
            try
            {
                FilteredElementCollector elementCollector = new FilteredElementCollector(doc);

                System.Configuration.AppSettingsSection appSection = ConfigurationManager.OpenMappedExeConfiguration(
                    new ExeConfigurationFileMap() { ExeConfigFilename = typeof(App).Assembly.Location + ".config" },
                    ConfigurationUserLevel.None).GetSection("OpeningFamilies") as AppSettingsSection;

                // The comma-separated names are trimmed: "A, B" becomes ["A","B"]. Matching
                // against family names is exact and case-sensitive.
                List<string> familyNames = (appSection.Settings["FamiliesList"].Value.Split(',')
                                                    .Select(familyName => familyName.Trim()).ToList());
                var openingQuery = elementCollector.OfClass(typeof(FamilyInstance)).WhereElementIsNotElementType().Cast<FamilyInstance>().Where(fi => familyNames.Contains(fi.Symbol.Family.Name));
                string fileName = Path.GetFileNameWithoutExtension(doc.PathName);

                // Only this project's entry is cleared, and then an empty dictionary is made for
                // this Guid before it is filled.
                App.IdReference.Remove(projectIdentifier_Guid);
                Dictionary<int, List<OpeningIdReference>> openingIdReference;
                // Right after the Remove the key is always absent, so each call starts this
                // project with a new empty dictionary.
                if(!App.IdReference.ContainsKey(projectIdentifier_Guid))
                {
                    openingIdReference = new Dictionary<int, List<OpeningIdReference>>();
                    App.IdReference.Add(projectIdentifier_Guid, openingIdReference);
                }

                Schema schema = ElementSchemaHelper.GetElementSchema();
                foreach (Element opening in openingQuery)
                {
                    // The return value is ignored, so openings without stored channels are simply
                    // left out.
                    AddToIdReferenceList(doc, opening, projectIdentifier_Guid);
                }
                // Disposal is reached only when no exception occurred.
                elementCollector.Dispose();
            }
            catch (Exception e)
            {
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
            }
        }

        public static IList<ElementId> DelFromElementIdList(Element elmnt, List<ElementId> elmntIds, Guid projectIdentifier_Guid)
        {
            // Rewrites the stored list without invalid ids and without the ids in elmntIds, then
            // removes this opening's first reference under each removed id. Example: stored [5, 7,
            // invalid, 9] and elmntIds [7] give [5, 9]. The dictionary indexer requires every id
            // in elmntIds to be a key under the project Guid; a missing key throws
            // KeyNotFoundException.
            IList<ElementId> result = new List<ElementId>();

            Schema schema = ElementSchemaHelper.GetElementSchema();
            Entity entity = elmnt.GetEntity(schema);
            if (entity.Schema == null)
                entity = new Entity(schema);

            Field fld = entity.Schema.GetField("ElementIdList");
            IList<ElementId> idList = entity.Get<IList<ElementId>>("ElementIdList");
            if (fld != null)
            {
                // Replacing the entity means only the filtered list remains stored.
                elmnt.DeleteEntity(schema);
                entity = new Entity(schema);
            }

            foreach (ElementId elmntId in idList)
            {
                if (elmntId == ElementId.InvalidElementId)
                    continue;

                if (elmntIds.Contains(elmntId))
                    continue;

                result.Add(elmntId);
            }

            entity.Set<IList<ElementId>>("ElementIdList", result);
            elmnt.SetEntity(entity);

            foreach (ElementId elmntId in elmntIds)
            {
                IEnumerable<OpeningIdReference> openingIdListQuery = from p in App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue] where p.OpeningId == elmnt.Id.IntegerValue select p;
                if (openingIdListQuery.Any())
                {
                    int index = App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue].IndexOf(openingIdListQuery.First());
                    App.IdReference[projectIdentifier_Guid][elmntId.IntegerValue].RemoveAt(index);
                }
            }

            return result;
        }

        /// <summary>
        /// get direction of the opening from the first channel element stored in the opening's element id list
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="opening"></param>
        /// <returns></returns>
        public static UnitVector3D GetOpeningDirection(Document doc, Element opening)
        {
            // Returns the parameterless UnitVector3D when the opening has no entity or an empty
            // list; otherwise it uses only the first stored channel.
            UnitVector3D openingOrientation = new UnitVector3D();

            Schema schema = ElementSchemaHelper.GetElementSchema();
            Entity entity = opening.GetEntity(schema);
            if (entity.Schema != null)
            {
                IList<ElementId> channelElmntIds = entity.Get<IList<ElementId>>("ElementIdList");
                if (channelElmntIds != null && channelElmntIds.Any())
                {
                    Element channelElmnt = doc.GetElement(channelElmntIds.First());
                    openingOrientation = GetOpeningDirection(opening, channelElmnt);
                }
            }
            return openingOrientation;
        }

        /// <summary>
        /// ermittelt die Normale der Brandschottfläche, die von der Leitungsachse (Wirklinie der Leitung) geschnitten wird.
        /// </summary>
        /// <param name="opening">Brandschottelement</param>
        /// <param name="channel">Leitung bzw. Bauteil mit Anschlüssen</param>
        /// <returns>Normale der geschnittenen Fläche des Brandschotts.</returns>
        public static UnitVector3D GetOpeningDirection(Element opening, Element channel)
        {
            // Lays a line along the channel's axis through the opening's solid and returns the
            // normal of the face it crosses. When several faces are crossed, the last one in face
            // order wins, and the parameterless vector is returned when no face is crossed.
            UnitVector3D result = new UnitVector3D();

            Options options = new Options();
            options.ComputeReferences = true;

            Solid openingSolid = OpeningUtil.GetSolid(opening);
            if (openingSolid != null)
            {
                Line line = null;
                //check, if it is a family instance, with ducts connected
                ConnectorSet connectorSet = null;
                if (channel is FamilyInstance fi)
                {
                    // For a family instance, the axis starts at the first connector of type End
                    // and runs along the Z axis of its coordinate system.
                    connectorSet = fi.MEPModel.ConnectorManager.Connectors;

                    if (!connectorSet.IsEmpty && connectorSet.Size > 0)
                    {
                        Connector connector = connectorSet.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList().First();
                        line = Line.CreateUnbound(connector.CoordinateSystem.Origin, connector.CoordinateSystem.BasisZ);
                    }
                }
                else
                {
                    if (channel is MEPCurve mep)
                    {
                        // For an MEP curve, the axis is its location line, made unbound so that it
                        // reaches the opening even when the segment stops short of it.
                        Line connectedLine = (mep.Location as LocationCurve).Curve as Line;

                        line = Line.CreateBound(connectedLine.GetEndPoint(0), connectedLine.GetEndPoint(1));
                        line.MakeUnbound();
                    }
                }

                foreach (Face face in openingSolid.Faces)
                {
                    try
                    {
                        if (line != null)
                        {
                            IntersectionResultArray iResult;
                            // Face.Intersect fills iResult with the crossing points; any non-empty
                            // result makes this face the current answer.
                            var eCrv = face.Intersect(line, out iResult);
                            if (iResult != null && !iResult.IsEmpty)
                            {
                                var interSects = iResult.Cast<IntersectionResult>().Select(p => p).ToList();
                                PlanarFace pf = face as PlanarFace;
                                // A face that is not planar leaves pf null; the resulting
                                // NullReferenceException is caught and that face skipped.
                                result = UnitVector3D.Create(pf.FaceNormal.X, pf.FaceNormal.Y, pf.FaceNormal.Z);
                            }
                        }
                    }
                    catch (NullReferenceException)
                    {
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Returns the first solid in the specified element 
        /// geometry which is not empty, viz. has at least 
        /// one face. Transformations \textit{are} taken 
        /// into account. Solids for all available 
        /// geometry objects in the specified element 
        /// geometry are collected, including nested 
        /// graphic symbols, so this method also works 
        /// for Revit family instances. 
        /// </summary>
        /// <param name="e"></param>
        /// <returns></returns>
        public static Solid GetSolid(Element e)
        {
            // Geometry is read at fine detail with references and without invisible objects. The
            // scan stops at the first solid with faces, at top level or inside a nested instance.
            // If no object qualifies, the result is whatever the last examined object cast to,
            // which may be null or a solid with no faces.
            Solid solid = null;
            Options opt = new Options();
            opt.DetailLevel = ViewDetailLevel.Fine;
            opt.ComputeReferences = true;
            opt.IncludeNonVisibleObjects = false;
            GeometryElement geo = e.get_Geometry(opt);
            if (null != geo)
            {
                if (e is FamilyInstance)
                {
                    geo = geo.GetTransformed(Transform.Identity);
                }

                foreach (GeometryObject obj in geo)
                {
                    solid = obj as Solid;

                    if (null != solid && 0 < solid.Faces.Size)
                    {
                        break;
                    }

                    // The inner break leaves only the inner loop, so the outer loop is stopped
                    // after it once a solid has been found.
                    if (obj is GeometryInstance)
                    {
                        foreach (GeometryObject o in (obj as GeometryInstance).GetSymbolGeometry())
                        {
                            solid = o as Solid;

                            if (null != solid && 0 < solid.Faces.Size)
                            {
                                break;
                            }
                        }
                        if (null != solid && 0 < solid.Faces.Size)
                        {
                            break;
                        }
                    }
                }
            }
            return solid;
        }

        /// <summary>
        /// opening choose the next level, if no level is set, else use chosen level
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="startPoint"></param>
        /// <param name="openingLevel"></param>
        /// <param name="refDist"></param>
        public static void GetLevel(Document doc, XYZ startPoint, out Level openingLevel, out double refDist)
        {
            // Uses the level stored in Data.StartLevelWD when it resolves, and refDist then stays
            // double.MaxValue. Otherwise the level nearest in elevation to startPoint is taken,
            // and refDist is its signed distance (positive when the level is above). Example: Z 10
            // with levels at 0 and 12 gives the level at 12 and refDist 2.
            openingLevel = doc.GetElement(Data.StartLevelWD.LevelId) as Level;
            refDist = double.MaxValue;
            if (openingLevel == null)
            {
                Level closestLevel = null;
                using (FilteredElementCollector levelCollector = new FilteredElementCollector(doc))
                {
                    IEnumerable<Level> levels = levelCollector.OfClass(typeof(Level)).ToElements().Cast<Level>();
                    foreach (Level level in levels)
                    {
                        // The strict comparison keeps the first level found on a tie. Without any
                        // level, openingLevel ends as null.
                        if (Math.Abs(level.Elevation - startPoint.Z) < Math.Abs(refDist))
                        {
                            closestLevel = level;
                            refDist = level.Elevation - startPoint.Z;
                        }
                    }
                    openingLevel = closestLevel;
                }
            }
        }
    }
}
