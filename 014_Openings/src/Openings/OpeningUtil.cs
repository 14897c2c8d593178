/*
 * Helpers for openings that are Revit family instances placed where MEP elements (pipes, ducts,
 * cable trays and the like) pass through. The plane–line methods do the geometry, and
 * RecalcOpening uses intersection solids to resize and recentre each opening around the elements
 * it serves. Each opening keeps the ids of those elements in the "ElementIdList" field of an
 * extensible-storage entity. AddToElementIdList and DelFromElementIdList rewrite that list, and
 * together with AddToIdReferenceList they mirror it into App.IdReference, which is keyed first by
 * project Guid and then by element id. The project's entry must exist before these methods index
 * into it, and CreateIdReferenceList is the method here that creates or clears it.
 */
using log4net;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Media.Imaging;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;

using MathNet.Spatial.Euclidean;
using VelvaTro_Utils;
using Plane = Autodesk.Revit.DB.Plane;

namespace Openings
{
    /// <summary>
    /// Holds no instance state: every member is static, and the only shared state outside the Revit
    /// document is App.IdReference.
    /// </summary>
    internal class OpeningUtil
    {
        #region Private Fields

        /// <summary>
        /// Tolerance value, exposed through the Eps property.
        /// </summary>
        private const double _eps = 1.0e-9;
        
        /// <summary>
        /// log4net logger for this class; it records the exceptions that RecalcOpening catches for
        /// each opening.
        /// </summary>
        private static readonly ILog logger = LogManager.GetLogger(typeof(OpeningUtil));

        #endregion

        #region Properties

        /// <summary>
        /// The small number.
        /// </summary>
        public static double Eps
        {
            get
            {
                return _eps;
            }
        }
        #endregion

        #region Public methods

        /// <summary>
        /// Liniengerade zwischen den Punkten p0 und p1 mit Ebene
        /// </summary>
        /// <param name="Q">Ebenenpunkt 1</param>
        /// <param name="u">Ebenenrichtung A (normiert)</param>
        /// <param name="v">Ebenenrichtung B (normiert)</param>
        /// <param name="p0">Liniengeradenpunkt</param>
        /// <param name="p1">Liniengeradenpunkt</param>
        /// <returns> gibt den Schnittpunkt zwichen der Ebene E und der Liniengerader zurück </returns>
        public static XYZ IntersectPlaneLine(XYZ Q, XYZ u, XYZ v, XYZ p0, XYZ p1)
        {
            // The line is taken as infinite, so the result may lie outside p0–p1. n needs no unit
            // length because its length cancels in s. Only an exact zero of w·n counts as
            // parallel, and the method returns null in that case.
            var w = p1 - p0;
            var n = u.CrossProduct(v);
            var t = w.DotProduct(n);

            //Liniengerade ist zur Ebene parallel
            if (t == 0.0)
            {
                return null;
            }

            // Solves (p0 + w·s − Q)·n = 0 for s. Example: Q = origin, u = (1,0,0), v = (0,1,0)
            // give n = (0,0,1); p0 = (0,0,−1) and p1 = (0,0,1) give w = (0,0,2) and t = 2, so s =
            // 1/2 and the point is (0,0,0).
            var s = -(p0 - Q).DotProduct(n) / t;
            return p0 + w * s;
        }

        /// <summary>
        /// Liniengerade mit 2 Punkten an Ebene
        /// </summary>
        public static XYZ IntersectPlaneLine2Points(XYZ pointOnPlane, Plane plane, XYZ p0, XYZ p1)
        {
            // Passes the whole vector p1 − p0 as the direction and turns on segment mode. The
            // result is null when the segment is parallel to the plane or does not reach it.
            var w = p1 - p0;
            return IntersectPlaneLinePointDirection(pointOnPlane, plane, p0, w, true);
        }

        /// <summary>
        /// Liniengerade mit Punkt und Richtung an Ebene
        /// </summary>
        public static XYZ IntersectPlaneLinePointDirection(XYZ pointOnPlane, Plane plane, XYZ p0, XYZ lineDir, bool betweenPoints = false)
        {
            // Only the plane's normal is used. pointOnPlane fixes where the plane lies, and
            // plane.Origin is ignored. The method returns null when the direction is parallel to
            // the plane (IsZero) or when the hit lies behind p0 (d < 0).
            XYZ p1 = null;

            if (!plane.Normal.DotProduct(lineDir).IsZero())
            {
                // d = n·(P − p0) / n·dir. Example: n = (0,0,1), P = (0,0,5), p0 = origin and dir =
                // (0,0,2) give d = 5 / 2 = 2.5. Without segment mode the hit is (0,0,5). In
                // segment mode d > 1, so the result is null.
                var d = plane.Normal.DotProduct(pointOnPlane - p0) / plane.Normal.DotProduct(lineDir);
                if (d >= 0)
                {
                    // In two-point mode lineDir is the full vector p1 − p0, so d is a fraction of
                    // the segment. The d ≤ 1 test therefore limits the hit to the segment
                    // p0–p1.
                    if (betweenPoints)
                    {
                        if (d <= 1)
                        {
                            p1 = p0 + lineDir * d;
                        }
                    }
                    else
                    {
                        p1 = p0 + lineDir * d;
                    }
                }
            }

            return p1;
        }

        /// <summary>
        /// Durchbruchssets mit Filter abrufen
        /// </summary>
        public static IList<ElementId> SelectOpenings(Document doc, string pName, string pValue)
        {
            // Looks up a shared parameter by name among the parameters filterable in common for
            // the category with the id below. It then returns the ids of element types whose value
            // for that parameter equals pValue. The HashSet and the category list are never read
            // afterwards.
            var categories = ParameterFilterUtilities.GetAllFilterableCategories();
            var openingSetIds = new HashSet<ElementId>();
            var assemblyInstancesId = new ElementId(-2001140);
            var parametersIds = ParameterFilterUtilities.GetFilterableParametersInCommon(doc, new List<ElementId>() { assemblyInstancesId });

            ElementFilter filter = null;
            IList<ElementId> result = null;

            try
            {
                foreach (ElementId paramId in parametersIds)
                {
                    // Built-in parameters carry negative ids and have no parameter element to
                    // name, so only non-negative ids are resolved through doc.GetElement.
                    if (paramId.IntegerValue >= 0)
                    {
                        if (doc.GetElement(paramId).Name.Equals(pName))
                        {
                            // The final false makes the comparison case-insensitive. If several
                            // parameters share the name, the last one in the enumeration sets the
                            // filter.
                            filter = new ElementParameterFilter
                                (new FilterStringRule(
                                    new ParameterValueProvider(paramId), new FilterStringEquals(),
                                  pValue, false));
                        }
                    }
                }
                using (FilteredElementCollector openingSets = new FilteredElementCollector(doc))
                {
                    // Only element types are collected, so instances placed in the model are not
                    // returned even when their type matches.
                    result = openingSets.WhereElementIsElementType()
                         .WherePasses(filter).ToElementIds().ToList();
                }
            }
            catch (Exception e)
            {
                // On any exception the details go to Trace and the method returns null, not an
                // empty list.
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
            }

            return result;
        }

        /// <summary>
        /// Recomputes the size and position of each listed opening from the MEP elements recorded
        /// on it. Because it sets parameters and moves the location point, Revit requires an open
        /// transaction. Invalid ids, elements without the schema entity, elements whose runtime
        /// type is not exactly FamilyInstance, and elements that have opted out of autoupdate are
        /// skipped. If the geometry for one opening throws, it is logged and the loop moves to the
        /// next opening.
        /// </summary>
        public static void RecalcOpening(Document doc, Data data, IList<ElementId> openingsList)
        {
            foreach (Autodesk.Revit.DB.ElementId childId in openingsList)
            {
                if (childId != ElementId.InvalidElementId)
                {
                    Element childElmnt = doc.GetElement(childId);


                    // Elements that lack the "CAx Autoupdate" parameter are processed. Elements
                    // that have it are skipped when it has no value or is 0.
                    if (childElmnt.ParametersMap.Contains("CAx Autoupdate"))
                    {
                        Autodesk.Revit.DB.Parameter Autoupdtae_Parameter = childElmnt.ParametersMap["CAx Autoupdate"];

                        if (!Autoupdtae_Parameter.HasValue || Autoupdtae_Parameter.AsInteger() == 0) continue;
                    }

                    var chidlSchema = ElementSchemaHelper.GetElementSchema();
                    var childentity = childElmnt.GetEntity(chidlSchema);

                    if (childentity.Schema != null)
                    {
                        // These are the MEP elements the opening was cut for, as written by
                        // AddToElementIdList. They are intersected with the probe cylinder below.
                        var Paraids = childentity.Get<IList<ElementId>>("ElementIdList");


                        // An exact type comparison, so subclasses of FamilyInstance would not
                        // pass.
                        if (childElmnt.GetType() == typeof(FamilyInstance))
                        {
                            FamilyInstance Opening = childElmnt as FamilyInstance;

                            var facingOrientation = Opening.FacingOrientation;
                            var orignBase = ((Opening as Element).Location as LocationPoint).Point;
                            var levelInfo = doc.GetElement((Opening as Element).LevelId) as Level;
                            // When HandOrientation (H) and FacingOrientation (F) are perpendicular
                            // unit vectors, this gives A = H×F, and normalVector = A×F = −H. The
                            // plane built below from (−H, A) then has normal (−H)×A = F.
                            var handOrientation = Opening.HandOrientation.CrossProduct(Opening.FacingOrientation);
                            var normalVector = handOrientation.CrossProduct(Opening.FacingOrientation);
                            // The default depth of 0.5 applies when neither "Tiefe" nor
                            // "Deckenhöhe" exists. "Deckenhöhe" is read after "Tiefe", so it wins
                            // when both are present.
                            double OpeningDepth = 0.5;

                            if ((Opening as Element).LookupParameter("Tiefe") != null)
                                OpeningDepth = (Opening as Element).LookupParameter("Tiefe").AsDouble();


                            if ((Opening as Element).LookupParameter("OKB_zu_Achse") != null)
                            {
                                var Double_Parameter = (Opening as Element).LookupParameter("OKB_zu_Achse").AsDouble();
                                // The stored centre Z becomes absolute: the location point plus
                                // the axis height plus the level elevation, which counts as 0
                                // when the element has no level.
                                orignBase = new XYZ(orignBase.X, orignBase.Y, orignBase.Z + Double_Parameter + (levelInfo != null ? levelInfo.Elevation : 0));
                            }


                            // The bounds start at opposite extremes, so the first tessellated
                            // point sets all four. If no element yields a face pair they are never
                            // narrowed.
                            var minX = double.MaxValue;
                            var minZ = double.MaxValue;
                            var maxX = double.MinValue;
                            var maxZ = double.MinValue;
                            var versatz = 0.0;

                            var minValuesListByPair = new List<FaceListElement>();



                            if ((Opening as Element).LookupParameter("Deckenhöhe") != null)
                                OpeningDepth = (Opening as Element).LookupParameter("Deckenhöhe").AsDouble();


                            // The "Versatz" case swaps in a different frame, with plane normal
                            // H×F. The current offset is read now and written back as the last
                            // step, after the other parameters and the location have been changed.
                            if ((Opening as Element).LookupParameter("Versatz") != null)
                            {
                                facingOrientation = Opening.FacingOrientation.CrossProduct(Opening.HandOrientation);
                                handOrientation = Opening.FacingOrientation;
                                normalVector = Opening.HandOrientation;
                                versatz = (Opening as Element).LookupParameter("Versatz").AsDouble();
                            }


                            // In the default frame the plane sits half a depth in front of the
                            // base point along F. The extrusion below runs a full depth back along
                            // −F, so the probe spans base ± depth/2.
                            var plane = Plane.CreateByOriginAndBasis(orignBase + facingOrientation * (OpeningDepth / 2.0),
                                                                          normalVector, handOrientation);


                            Plane equalizerPlane = null;

                            var curveLoopList50 = new List<CurveLoop>();
                            var curveLoop50 = new CurveLoop();
                            // Two half arcs of radius 20 feet (Revit's internal unit) close into a
                            // full circle, giving a probe cross-section far wider than a typical
                            // service.
                            curveLoop50.Append(Arc.Create(plane, 20.0, 0.0, Math.PI));
                            curveLoop50.Append(Arc.Create(plane, 20.0, Math.PI, Math.PI * 2.0));
                            curveLoopList50.Add(curveLoop50);
                            var curveLoop50Plane = curveLoopList50[0].GetPlane();

                            // Extruding against the plane normal makes one cap lie on the plane
                            // with the same normal. That cap is the plumb reference, and the
                            // opposite cap is the insulation reference.
                            var extrusion = GeometryCreationUtilities.CreateExtrusionGeometry(curveLoopList50,
                                                                     plane.Normal.Negate(), OpeningDepth);

                            PlanarFace referenceFacePlum = null;
                            PlanarFace referenceFaceInsu = null;

                            // The curved side of the cylinder is not a PlanarFace and is skipped.
                            // Only the front cap matches the plane normal, so the back cap is the
                            // face that lands in referenceFaceInsu and defines equalizerPlane.
                            foreach (var item in extrusion.Faces)
                            {
                                var face = item as PlanarFace;
                                if (face != null)
                                {
                                    if (face.FaceNormal.IsAlmostEqualTo(plane.Normal))
                                        referenceFacePlum = face;
                                    else
                                    {
                                        referenceFaceInsu = face;
                                        equalizerPlane = referenceFaceInsu.GetEdgesAsCurveLoops()[0].GetPlane();
                                    }
                                }
                            }

                            try
                            {
                                foreach (Autodesk.Revit.DB.ElementId item in Paraids)
                                {

                                    if (item != ElementId.InvalidElementId)
                                    {
                                        var parentElmnt = doc.GetElement(item);
                                        // Intersects the probe cylinder with one recorded element,
                                        // producing the part of it that lies inside the opening's
                                        // depth.
                                        var solids = BrarinixSolidUtils.GetSolidIntersections(doc.Application, parentElmnt, extrusion);
                                        PlanarFace bestMatchFacePlum = null;
                                        PlanarFace bestMatchFaceInsu = null;

                                        // calculate dimensions at cutting edge
                                        foreach (var solid in solids)
                                        {
                                            // The distance minimum resets for each solid, while
                                            // the best-match faces do not. A qualifying face from
                                            // a later solid therefore replaces the pick from an
                                            // earlier one.
                                            var maxDisFacePlum = double.MaxValue;
                                            var maxDisFaceInsu = double.MaxValue;

                                            foreach (var face in solid.Faces)
                                            {
                                                if (face.GetType() != typeof(PlanarFace))
                                                    continue;

                                                var planarface = face as PlanarFace;

                                                var origin = planarface.Origin;

                                                var normal = planarface.FaceNormal;
                                                planarface.Project(origin);

                                                // Of the faces parallel to the front cap, the one
                                                // nearest the cap plane is kept, measured from the
                                                // face origin.
                                                if (normal.IsAlmostEqualTo(plane.Normal))
                                                {
                                                    var distPF = Math.Abs(plane.SignedDistanceTo(origin));
                                                    if (maxDisFacePlum > distPF)
                                                    {
                                                        maxDisFacePlum = distPF;
                                                        bestMatchFacePlum = planarface;
                                                    }
                                                }
                                                else
                                                {
                                                    var distE = plane.SignedDistanceTo(equalizerPlane.Origin);

                                                    // Faces parallel to the back cap are compared by
                                                    // their distance to that cap's plane, and the
                                                    // nearest one is kept.
                                                    if (normal.IsAlmostEqualTo(equalizerPlane.Normal))
                                                    {
                                                        var distIF = Math.Abs(equalizerPlane.SignedDistanceTo(origin));
                                                        if (maxDisFaceInsu > distIF)
                                                        {
                                                            maxDisFaceInsu = distIF;
                                                            bestMatchFaceInsu = planarface;
                                                        }
                                                    }
                                                }
                                            }
                                        }

                                        // A service counts only where both its plumb and its
                                        // insulation face were found.
                                        if (bestMatchFacePlum != null && bestMatchFaceInsu != null)
                                            minValuesListByPair.Add(new FaceListElement(0.0, new List<Tuple<PlanarFace, PlanarFace>> { new Tuple<PlanarFace, PlanarFace>(bestMatchFacePlum, bestMatchFaceInsu) }));
                                    }
                                }

                                // The bounds take in the outline of both faces of each service, in
                                // the UV coordinates of the plumb reference face.
                                foreach (var pairs in minValuesListByPair)
                                {
                                    foreach (var facePair in pairs.faces)
                                        foreach (var pairFace in new[] { facePair.Item1, facePair.Item2 })
                                            foreach (EdgeArray edgeArray in pairFace.EdgeLoops)
                                                foreach (Edge edge in edgeArray)
                                                    foreach (var point in edge.Tessellate())
                                                    {
                                                        var uv = referenceFacePlum.Project(point).UVPoint;
                                                        minX = Math.Min(minX, uv.U);
                                                        minZ = Math.Min(minZ, uv.V);
                                                        maxX = Math.Max(maxX, uv.U);
                                                        maxZ = Math.Max(maxZ, uv.V);
                                                    }
                                }

                                // The number of decimals follows the document's length display
                                // unit, but the rounding below is always applied to millimetre
                                // values (1 foot = 304.8 mm). Metres get 4 decimals, millimetres 1
                                // and any other unit 2.
                                var decimals = 0;
                                switch (doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits)
                                {
                                    case DisplayUnitType.DUT_METERS:
                                        decimals = 4;
                                        break;
                                    case DisplayUnitType.DUT_MILLIMETERS:
                                        decimals = 1;
                                        break;
                                    default:
                                        decimals = 2;
                                        break;
                                };

                                // Example: 0.123456 ft × 304.8 = 37.629 mm, which rounds to 37.6
                                // mm with 1 decimal and converts back to 0.12336 ft. The values
                                // from Data are rounded the same way.
                                var openingOffsetX = Math.Round(Data.OpeningOffsetX_WD * 304.8, decimals) / 304.8;
                                var openingOffsetY = Math.Round(Data.OpeningOffsetY_WD * 304.8, decimals) / 304.8;

                                var width = Math.Round(Math.Abs(maxX - minX) * 304.8, decimals) / 304.8;
                                var height = Math.Round(Math.Abs(maxZ - minZ) * 304.8, decimals) / 304.8;

                                // The offset comes from Data and is based on the measured size
                                // plus the clearance on both sides. It is then added on each side
                                // together with the clearance.
                                var widthOffset = Data.GetOpeningWidthOffset(width + 2.0 * openingOffsetX);
                                var heightOffset = Data.GetOpeningHeightOffset(height + 2.0 * openingOffsetY);

                                minX = minX - openingOffsetX - widthOffset;
                                minZ = minZ - openingOffsetY - heightOffset;
                                maxX = maxX + openingOffsetX + widthOffset;
                                maxZ = maxZ + openingOffsetY + heightOffset;

                                width = Math.Abs(maxX - minX);
                                height = Math.Abs(maxZ - minZ);

                                // The centre of the enlarged rectangle in the front cap's UV space
                                // is mapped back to 3D on the front cap.
                                var uvPoint = new UV(minX, minZ) + (0.5 * (new UV(maxX, maxZ) - new UV(minX, minZ)));
                                var source = referenceFacePlum.Evaluate(uvPoint);
                                // Projecting the front point onto the back cap gives the matching
                                // point on the far side of the opening's depth.
                                var targetPointResult = referenceFaceInsu.Project(source);

                                var zPointWDlevel = levelInfo != null ? levelInfo.Elevation : 0;

                                source = new XYZ(source.X, source.Y, source.Z - zPointWDlevel);
                                // The target lies halfway between the point on the front face and
                                // its projection on the back face, so the opening is centred in
                                // the depth. The level elevation has been subtracted from both Z
                                // values at this point.
                                var targetPoint = targetPointResult.XYZPoint;
                                var target = source + ((new XYZ(targetPoint.X, targetPoint.Y, targetPoint.Z - zPointWDlevel) - source) * 0.5);

                                // Writes the new front-face centre Z, already relative to the
                                // level, into the axis-height parameter that was added to the base
                                // point at the start.
                                if ((Opening as Element).LookupParameter("OKB_zu_Achse") != null)
                                {
                                    var Double_Cur_Value = (source - plane.Origin).GetLength();
                                    var Double_Para_ = (Opening as Element).LookupParameter("OKB_zu_Achse").AsDouble();

                                    (Opening as Element).LookupParameter("OKB_zu_Achse").Set(source.Z);
                                }

                                var facingOrientationT = Opening.FacingOrientation.CrossProduct(Opening.HandOrientation);


                                LocationPoint point = ((Opening as Element).Location as LocationPoint);

                                // At a rotation of 0, π or 2π (compared after rounding to 12
                                // decimals) the measured UV extents are swapped, so width and
                                // height trade places.
                                if (Math.Round(point.Rotation, 12).Equals(0.0) || Math.Round(point.Rotation, 12).Equals(Math.Round(Math.PI * 2.0, 12)) ||
                                    Math.Round(point.Rotation, 12).Equals(Math.Round(Math.PI, 12)))
                                {
                                    var tmp = width;
                                    width = height;
                                    height = tmp;
                                }

                                // "Breite_Obj" receives the height value and "Tiefe_Obj" the width
                                // value. "Trassenbreite" and "Trassenhöhe" receive width and
                                // height directly.
                                if ((Opening as Element).LookupParameter("Breite_Obj") != null)
                                {
                                    (Opening as Element).LookupParameter("Breite_Obj").Set(height);
                                }
                                if ((Opening as Element).LookupParameter("Tiefe_Obj") != null)
                                {
                                    (Opening as Element).LookupParameter("Tiefe_Obj").Set(width);
                                }
                                if ((Opening as Element).LookupParameter("Trassenbreite") != null)
                                {
                                    (Opening as Element).LookupParameter("Trassenbreite").Set(width);
                                }
                                if ((Opening as Element).LookupParameter("Trassenhöhe") != null)
                                {
                                    (Opening as Element).LookupParameter("Trassenhöhe").Set(height);
                                }

                                ((Opening as Element).Location as LocationPoint).Point = target;

                                // Restores the offset read before the update, so moving the
                                // location point does not leave a changed "Versatz" behind.
                                if ((Opening as Element).LookupParameter("Versatz") != null)
                                {
                                    (Opening as Element).LookupParameter("Versatz").Set(versatz);
                                }
                            }
                            catch (Exception ex)
                            {
                                // Per-opening failures are logged and the loop continues.
                                // Parameters set before the throw on this opening stay set.
                                logger.Error(@"Error: ", ex);
                                continue;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Merges channelElmntIds into the opening's stored ElementIdList and registers the opening
        /// in App.IdReference under each new element. Invalid ids and ids already in the list are
        /// not added again. The returned list is the merged one. App.IdReference must already hold
        /// projectIdentifier_Guid, because it is indexed here without a check.
        /// </summary>
        public static IList<ElementId> AddToElementIdList(Document doc, Element openingElmnt, IList<ElementId> channelElmntIds, Guid projectIdentifier_Guid)
        {
            IList<ElementId> tempElementsList = null;

            var childSchema = ElementSchemaHelper.GetElementSchema();
            var entityOpening = openingElmnt.GetEntity(childSchema);

            // An opening without the entity yet gets a fresh one, so the list can be created on
            // first use.
            if (entityOpening.Schema == null)
                entityOpening = new Entity(childSchema);

            var field = entityOpening.Schema.GetField("ElementIdList");

            tempElementsList = entityOpening.Get<IList<ElementId>>("ElementIdList");


            // The stored entity is deleted and rebuilt from scratch. The merged list is then
            // written into the new entity and attached with SetEntity.
            if (field != null)
            {
                openingElmnt.DeleteEntity(childSchema);
                entityOpening = new Entity(childSchema);
            }

            var elList = tempElementsList;

            foreach (ElementId item in tempElementsList)
            {
                if ((item != ElementId.InvalidElementId) && (!elList.Contains(item)))
                    elList.Add(item);
            }

            // Example: stored [5, 7] and channel ids [7, 9] give [5, 7, 9], because 7 is already
            // present.
            foreach (ElementId item in channelElmntIds)
            {
                if ((item != ElementId.InvalidElementId) && (!elList.Contains(item)))
                    elList.Add(item);
            }

            entityOpening.Set<IList<ElementId>>("ElementIdList", elList);
            openingElmnt.SetEntity(entityOpening);

            // The file name of the document without its extension becomes the project name on new
            // reference entries.
            var projectName = Path.GetFileNameWithoutExtension(doc.PathName);

            foreach (ElementId item in channelElmntIds)
            {
                Element parentElmnt = doc.GetElement(item);

                bool isPlaceholder = false;
                // Only pipes and ducts report a placeholder flag. Every other element counts as
                // not a placeholder.
                if (parentElmnt is Autodesk.Revit.DB.Plumbing.Pipe)
                    isPlaceholder = (parentElmnt as Autodesk.Revit.DB.Plumbing.Pipe).IsPlaceholder;
                else if (parentElmnt is Autodesk.Revit.DB.Mechanical.Duct)
                    isPlaceholder = (parentElmnt as Autodesk.Revit.DB.Mechanical.Duct).IsPlaceholder;

                // idReference initialisieren
                if (!App.IdReference[projectIdentifier_Guid].ContainsKey(item.IntegerValue))
                {
                    // The first time an element id is seen for this project, it gets an empty
                    // reference entry.
                    App.IdReference[projectIdentifier_Guid].Add(item.IntegerValue,
                            new OpeningIdReference(projectIdentifier_Guid, projectName));
                }

                // Durchbruchs-Id ggf. abmelden
                if (App.IdReference[projectIdentifier_Guid][item.IntegerValue]
                            .OpeningIds.Contains(openingElmnt.Id.IntegerValue))
                {
                    // An existing entry for this opening is dropped and then added again, so
                    // repeated calls for the same element and opening do not add a second copy.
                    App.IdReference[projectIdentifier_Guid][item.IntegerValue]
                        .OpeningIds.Remove(openingElmnt.Id.IntegerValue);
                }

                // Durchbruchs-Id an Rohrs-Id anmelden
                App.IdReference[projectIdentifier_Guid][item.IntegerValue]
                    .OpeningIds.Add(openingElmnt.Id.IntegerValue);

                // When the element carries duct or pipe insulation, the opening is also registered
                // under the insulation's own id, and that entry is flagged as insulation.
                InsulationLiningBase insulationBase = Util.GetInsulationLiningBaseFromElement(parentElmnt);


                if (insulationBase != null)
                {
                    if (insulationBase.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctInsulations ||
                        insulationBase.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeInsulations)
                    {
                        // Initialisierung
                        if (!App.IdReference[projectIdentifier_Guid].ContainsKey(insulationBase.Id.IntegerValue))
                        {
                            App.IdReference[projectIdentifier_Guid].Add(insulationBase.Id.IntegerValue,
                                    new OpeningIdReference(projectIdentifier_Guid, projectName));
                        }

                        // Durchbruchs-Id an Isolation-Id anmelden
                        App.IdReference[projectIdentifier_Guid][insulationBase.Id.IntegerValue]
                            .OpeningIds.Add(openingElmnt.Id.IntegerValue);
                        App.IdReference[projectIdentifier_Guid][insulationBase.Id.IntegerValue]
                            .IsInsulation = true;
                    }
                }

                // For MEP curves with a straight location line, the entry records the placeholder
                // flag, clears the insulation flag, and stores the line's origin and direction.
                // Curves whose location is not a line leave the entry's geometry unchanged.
                MEPCurve mEPCurve = parentElmnt as MEPCurve;

                if (mEPCurve != null)
                {
                    Autodesk.Revit.DB.Line line = (mEPCurve.Location as LocationCurve)?.Curve as Autodesk.Revit.DB.Line;
                    if (line != null)
                    {
                        App.IdReference[projectIdentifier_Guid][item.IntegerValue].IsPlaceholder = isPlaceholder;
                        App.IdReference[projectIdentifier_Guid][item.IntegerValue].IsInsulation = false;
                        App.IdReference[projectIdentifier_Guid][item.IntegerValue].StartPoint = line.Origin;
                        App.IdReference[projectIdentifier_Guid][item.IntegerValue].Direction = line.Direction;
                        Trace.WriteLine(string.Format("openingIdReference[{0}][{1}]:", projectIdentifier_Guid,
                                                      item.IntegerValue));
                        Trace.WriteLine(App.IdReference[projectIdentifier_Guid][item.IntegerValue]);
                    }

                }
                else
                {
                    // Elements that are not MEP curves, such as family instances, are marked as
                    // not placeholders.
                    App.IdReference[projectIdentifier_Guid][item.IntegerValue].IsPlaceholder = false;
                    Trace.WriteLine(string.Format("openingIdReference[{0}][{1}]:", projectIdentifier_Guid, item.IntegerValue));
                    Trace.WriteLine(App.IdReference[projectIdentifier_Guid][item.IntegerValue]);
                }
            }

            return elList;
        }

        #pragma warning disable CA1307 // Specify StringComparison
        /// <summary>
        /// Rebuilds App.IdReference entries for one opening from the ids already stored on it,
        /// without changing the stored list. It returns false when the opening has no entity or the
        /// field is missing, and true otherwise. The project key must already exist in
        /// App.IdReference.
        /// </summary>
        public static bool AddToIdReferenceList(Document doc, Element openingElmnt, Guid projectIdentifier_Guid)
        {
            var childSchema = ElementSchemaHelper.GetElementSchema();
            var entityOpening = openingElmnt.GetEntity(childSchema);

            // Openings that were never linked to any element are reported with false so that
            // callers can tell them apart.
            if (entityOpening.Schema == null) return false;

            if (entityOpening.Schema.GetField("ElementIdList") == null) return false;

            var tempElementsList = entityOpening.Get<IList<ElementId>>("ElementIdList");

            var projectName = Path.GetFileNameWithoutExtension(doc.PathName);

            foreach (ElementId item in tempElementsList)
            {
                if (item != ElementId.InvalidElementId)
                {
                    Element parentElmnt = doc.GetElement(item);

                    bool isPlaceholder = false;
                    if (parentElmnt is Autodesk.Revit.DB.Plumbing.Pipe)
                        isPlaceholder = (parentElmnt as Autodesk.Revit.DB.Plumbing.Pipe).IsPlaceholder;
                    if (parentElmnt is Autodesk.Revit.DB.Mechanical.Duct)
                        isPlaceholder = (parentElmnt as Autodesk.Revit.DB.Mechanical.Duct).IsPlaceholder;

                    InsulationLiningBase insulationBase = Util.GetInsulationLiningBaseFromElement(parentElmnt);

                    // idReference initialisieren
                    if (!App.IdReference[projectIdentifier_Guid].ContainsKey(item.IntegerValue))
                    {
                        App.IdReference[projectIdentifier_Guid].Add(item.IntegerValue,
                                new OpeningIdReference(projectIdentifier_Guid, projectName));
                    }

                    // Durchbruchs-Id ggf. abmelden
                    if (App.IdReference[projectIdentifier_Guid][item.IntegerValue]
                                 .OpeningIds.Contains(openingElmnt.Id.IntegerValue))
                    {
                        App.IdReference[projectIdentifier_Guid][item.IntegerValue]
                            .OpeningIds.Remove(openingElmnt.Id.IntegerValue);
                    }

                    // Durchbruchs-Id an Rohrs-Id anmelden
                    App.IdReference[projectIdentifier_Guid][item.IntegerValue]
                        .OpeningIds.Add(openingElmnt.Id.IntegerValue);

                    // Every linked element's entry gets its placeholder flag and a cleared
                    // insulation flag. The insulation entry handled next keeps its own flag set to
                    // true.
                    App.IdReference[projectIdentifier_Guid][item.IntegerValue].IsPlaceholder = isPlaceholder;
                    App.IdReference[projectIdentifier_Guid][item.IntegerValue].IsInsulation = false;


                    // Übergabe Parameter für Insulation dablinge
                    if (insulationBase != null)
                    {
                        if (insulationBase.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctInsulations ||
                            insulationBase.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeInsulations)
                        {
                            // Initialisierung
                            if (!App.IdReference[projectIdentifier_Guid].ContainsKey(insulationBase.Id.IntegerValue))
                            {
                                App.IdReference[projectIdentifier_Guid].Add(insulationBase.Id.IntegerValue,
                                        new OpeningIdReference(projectIdentifier_Guid, projectName));
                            }

                            // Durchbruchs-Id an Isolation-Id anmelden
                            App.IdReference[projectIdentifier_Guid][insulationBase.Id.IntegerValue]
                                .OpeningIds.Add(openingElmnt.Id.IntegerValue);
                            App.IdReference[projectIdentifier_Guid][insulationBase.Id.IntegerValue]
                                .IsInsulation = true;
                        }
                    }

                    MEPCurve mEPCurve = parentElmnt as MEPCurve;

                    // The start point and direction are stored only for placeholder MEP curves
                    // with a straight location line.
                    if (mEPCurve != null && isPlaceholder)
                    {
                        var line = (mEPCurve.Location as LocationCurve)?.Curve as Autodesk.Revit.DB.Line;
                        if (line != null)
                        {

                            App.IdReference[projectIdentifier_Guid][item.IntegerValue].IsPlaceholder = isPlaceholder;
                            App.IdReference[projectIdentifier_Guid][item.IntegerValue].StartPoint = line.Origin;
                            App.IdReference[projectIdentifier_Guid][item.IntegerValue].Direction = line.Direction;
                        }
                    }

                }
            }

            return true;
        }
#pragma warning restore CA1307 // Specify StringComparison

        /// <summary>
        /// Collects a set of short codes for the kinds of services passing through an opening.
        /// Elements of any other type add nothing. The HashSet removes duplicates, so three pipes
        /// in the same system yield one code. It returns null when the opening has no entity.
        /// </summary>
        public static HashSet<string> GetOpeningUseSet(Document doc, Element openingElmnt)
        {


            var childSchema = ElementSchemaHelper.GetElementSchema();
            var entityOpening = openingElmnt.GetEntity(childSchema);

            if (entityOpening.Schema == null) return null;

            var tempElementsList = entityOpening.Get<IList<ElementId>>("ElementIdList");

            var puroAbbSet = new HashSet<string>();

            foreach (ElementId item in tempElementsList)
            {
                Element parentElmnt = doc.GetElement(item);

                // Pipes and flex pipes contribute the first two characters of their system
                // abbreviation. For example "ABC" gives "AB", and "A" is kept as it is. A null or
                // empty abbreviation adds nothing.
                if ((parentElmnt is Autodesk.Revit.DB.Plumbing.Pipe) || (parentElmnt is Autodesk.Revit.DB.Plumbing.FlexPipe))
                {
                    var puroAbb = string.Empty;
                    var bez = parentElmnt.get_Parameter(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM).AsString();

                    if (!string.IsNullOrEmpty(bez))
                    {
                        if (bez.Length > 1)
                            puroAbb = bez.Substring(0, 2);
                        else
                            puroAbb = bez;

                        puroAbbSet.Add(puroAbb);
                    }
                }
                else if ((parentElmnt is Autodesk.Revit.DB.Mechanical.Duct) || (parentElmnt is Autodesk.Revit.DB.Mechanical.FlexDuct) ||
                    (parentElmnt is FamilyInstance && parentElmnt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctAccessory))
                {
                    // Ducts, flex ducts and family instances in the duct accessory category share
                    // one resource code, whatever their system.
                    puroAbbSet.Add(Resources.VelvaTro.AirAbbrev);
                }
                else if ((parentElmnt is Autodesk.Revit.DB.Electrical.CableTray) || (parentElmnt is Autodesk.Revit.DB.Electrical.Conduit))
                {
                    // Cable trays and conduits contribute the electrical resource code.
                    puroAbbSet.Add(Resources.VelvaTro.ElAbbrev);
                }

            }

            return puroAbbSet;
        }

        /// <summary>
        /// idReference initialisieren   ( veraltet in revit 2020 )
        /// z.B. dient zum Warnung von doppelten Verbindungen
        /// </summary>
        public static void CreateIdReferenceList(Document doc, Guid projectIdentifier_Guid)
        {
            // Builds this project's App.IdReference entry from scratch. The entry is created if
            // missing and emptied if present. Accessories and equipment that carry insulation are
            // recorded first. Every instance of an opening family is then registered through
            // AddToIdReferenceList. Any exception is traced and swallowed, which can leave the
            // entry partly filled.
            try
            {
                using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                {
                    var projectName = Path.GetFileNameWithoutExtension(doc.PathName);

                    // Only placed family instances are gathered, not types.
                    var filterCategories = collector.OfClass(typeof(FamilyInstance))
                                                    .WhereElementIsNotElementType();

                    var filterList = new List<ElementFilter>();
                    filterList.Add(new ElementCategoryFilter(BuiltInCategory.OST_DuctAccessory));
                    filterList.Add(new ElementCategoryFilter(BuiltInCategory.OST_PipeAccessory));
                    filterList.Add(new ElementCategoryFilter(BuiltInCategory.OST_MechanicalEquipment));

                    using (var logicalOrFilter = new LogicalOrFilter(filterList))
                    {
                        ElementFilter parameterFilter = logicalOrFilter;

                        // WherePasses narrows the collector itself, so filterCategories keeps only
                        // the three categories even though the return value is discarded.
                        filterCategories.WherePasses(parameterFilter);


                        // Instances of the opening families named in Data are told apart from
                        // other instances by their family name.
                        var familyNames = new List<string>(Data.OpeningsFamilyNames_WD_straightWall);
                        familyNames.AddRange(Data.OpeningsFamilyNames_WD_curvedWall);
                        familyNames.AddRange(Data.OpeningsFamilyNames_DD);

                        if (!App.IdReference.ContainsKey(projectIdentifier_Guid))
                            App.IdReference.Add(projectIdentifier_Guid, new Dictionary<int, OpeningIdReference>());
                        else
                            App.IdReference[projectIdentifier_Guid].Clear();

                        // Insulations zuerst
                        foreach (FamilyInstance fi in filterCategories.Cast<FamilyInstance>().Where(fi => !familyNames.Contains(fi.Symbol.Family.Name)))
                        {
                            // In the first pass, each non-opening instance with duct or pipe
                            // insulation gets an entry under the insulation id, flagged as
                            // insulation.
                            InsulationLiningBase insulationBase = Util.GetInsulationLiningBaseFromElement(fi);

                            if (insulationBase != null)
                            {
                                // Initialisierung
                                if (!App.IdReference[projectIdentifier_Guid].ContainsKey(insulationBase.Id.IntegerValue))
                                {
                                    App.IdReference[projectIdentifier_Guid].Add(insulationBase.Id.IntegerValue,
                                            new OpeningIdReference(projectIdentifier_Guid, projectName));
                                }

                                App.IdReference[projectIdentifier_Guid][insulationBase.Id.IntegerValue]
                                    .IsInsulation = true;
                            }
                        }

                        // In the second pass, the opening instances register themselves under
                        // every element id they store.
                        foreach (Element fi in filterCategories.Cast<FamilyInstance>().Where(fi => familyNames.Contains(fi.Symbol.Family.Name)))
                        {
                            AddToIdReferenceList(doc, fi, projectIdentifier_Guid);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Removes elmntIds from the element's stored ElementIdList and unregisters the element's
        /// id from those entries in App.IdReference. It returns the remaining list. Example: stored
        /// [5, 7, 9] and elmntIds [7] leave [5, 9]. Each id in elmntIds must already have an entry
        /// for the project, because the lookup has no check.
        /// </summary>
        public static IList<ElementId> DelFromElementIdList(Element elmnt, List<ElementId> elmntIds, Guid projectIdentifier_Guid)
        {

            IList<ElementId> tempElementsList = new List<ElementId>();

            var childSchema = ElementSchemaHelper.GetElementSchema();
            var entityOpening = elmnt.GetEntity(childSchema);

            // Without an entity, a fresh one is used, so the result is written as a new entity.
            if (entityOpening.Schema == null)
                entityOpening = new Entity(childSchema);

            var field = entityOpening.Schema.GetField("ElementIdList");

            var tempIdList = entityOpening.Get<IList<ElementId>>("ElementIdList");


            // The old entity is removed and replaced by a new one holding only the kept ids.
            if (field != null)
            {
                elmnt.DeleteEntity(childSchema);
                entityOpening = new Entity(childSchema);
            }

            // Invalid ids are dropped along with the ones being removed.
            foreach (ElementId item in tempIdList)
            {
                if ((item != ElementId.InvalidElementId) && (!elmntIds.Contains(item)))
                    tempElementsList.Add(item);
            }


            entityOpening.Set<IList<ElementId>>("ElementIdList", tempElementsList);
            elmnt.SetEntity(entityOpening);

            // Runs after the entity has been rewritten, so an exception from a missing reference
            // entry leaves storage already updated.
            foreach (var item in elmntIds)
            {
                // Durchbruchs-Id ggf. abmelden
                if (App.IdReference[projectIdentifier_Guid][item.IntegerValue]
                                .OpeningIds.Contains(elmnt.Id.IntegerValue))
                {
                    App.IdReference[projectIdentifier_Guid][item.IntegerValue]
                        .OpeningIds.Remove(elmnt.Id.IntegerValue);
                }
            }


            return tempElementsList;
        }

        /// <summary>
        /// Uses only the first element stored on the opening. It returns the default-constructed
        /// UnitVector3D when the opening has no entity or an empty list.
        /// </summary>
        public static UnitVector3D GetOpeningDirection(Document doc, Element opening)
        {
            var childSchema = ElementSchemaHelper.GetElementSchema();
            var entityOpening = opening.GetEntity(childSchema);
            var openingDirection = new UnitVector3D();

            if (entityOpening.Schema != null)
            {
                var parentElmntIdList = entityOpening.Get<IList<ElementId>>("ElementIdList");
                if (parentElmntIdList != null && parentElmntIdList.Any())
                {
                    var channel = doc.GetElement(parentElmntIdList.First());
                    openingDirection = GetOpeningDirection(opening, channel);
                }
            }

            return openingDirection;
        }

        /// <summary>
        /// Casts an unbound line along the service through the opening's solid. The normal of a
        /// face that line hits becomes the direction. When several faces are hit, the last one
        /// enumerated wins. Without a solid or a usable line, the default vector is returned.
        /// </summary>
        public static UnitVector3D GetOpeningDirection(Element opening, Element channel)
        {
            var openingDirection = new UnitVector3D();

            Options options = new Options();
            options.ComputeReferences = true;

            var openingSolid = GetSolid(opening);

            if (openingSolid != null)
            {
                Autodesk.Revit.DB.Line normLine = null;

                ConnectorSet conSet = null;

                // For a family instance, the line runs through the first End connector along its Z
                // axis. If no End connector exists, First throws.
                if (channel is Autodesk.Revit.DB.FamilyInstance)
                {
                    conSet = (channel as FamilyInstance).MEPModel.ConnectorManager.Connectors;
                    if (!conSet.IsEmpty)
                    {
                        if (conSet.Size > 0)
                        {
                            var connector = conSet.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList().First();
                            normLine = Autodesk.Revit.DB.Line.CreateUnbound(connector.CoordinateSystem.Origin, connector.CoordinateSystem.BasisZ);
                        }
                    }
                }
                else if (channel is Autodesk.Revit.DB.MEPCurve)
                {
                    // For an MEP curve, the location line is rebuilt and made unbound, so faces
                    // beyond the curve's ends can still be hit.
                    var curve = channel as Autodesk.Revit.DB.MEPCurve;
                    var line = (curve.Location as LocationCurve).Curve as Autodesk.Revit.DB.Line;

                    normLine = Autodesk.Revit.DB.Line.CreateBound(line.GetEndPoint(0), line.GetEndPoint(1));
                    normLine.MakeUnbound();
                }

                foreach (Face face in openingSolid.Faces)
                {
                    try
                    {
                        if (normLine != null)
                        {
                            IntersectionResultArray resultArray;
                            // Any intersection counts. The hit points themselves are not used,
                            // only the fact that the line meets this face.
                            SetComparisonResult setComparisonResult = face.Intersect(normLine, out resultArray);

                            if (resultArray != null && !resultArray.IsEmpty)
                            {
                                var interSects = resultArray.Cast<IntersectionResult>()
                                            .Select(p => p).ToList();

                                var planarFace = face as PlanarFace;
                                // Non-planar faces make planarFace null. The resulting
                                // NullReferenceException is caught below, and those faces are
                                // skipped.
                                openingDirection = UnitVector3D.Create(planarFace.FaceNormal.X, planarFace.FaceNormal.Y, planarFace.FaceNormal.Z);
                            }
                        }
                    }
                    catch (NullReferenceException)
                    {
                        // nothing to do, I know that's very ugly, but you have cause some exeptions here
                    }
                }
            }

            return openingDirection;
        }

        /// <summary>
        /// Returns the first solid with at least one face, searching the element's top-level
        /// geometry and then the symbol geometry of each geometry instance. If none qualifies, the
        /// result is whatever the last cast produced: null or a solid without faces.
        /// </summary>
        public static Solid GetSolid(Element e)
        {
            Solid outSolid = null;
            Options options1 = new Options();
            options1.DetailLevel = ViewDetailLevel.Fine;
            options1.ComputeReferences = true;
            options1.IncludeNonVisibleObjects = false;
            GeometryElement geomElem1 = e.get_Geometry(options1);
            if (null != geomElem1)
            {
                // Family instance geometry is first passed through GetTransformed with the
                // identity transform, so the solids that follow are read in model coordinates.
                if (e is Autodesk.Revit.DB.FamilyInstance)
                {
                    geomElem1 = geomElem1.GetTransformed(Transform.Identity);
                }

                foreach (GeometryObject geomObj in geomElem1)
                {
                    // hang onto this Solid in case there are no
                    // GeometryInstances in this element

                    outSolid = geomObj as Solid;
                    // The first solid with at least one face is returned, whether found directly
                    // or inside a geometry instance.
                    if (null != outSolid
                      && 0 < outSolid.Faces.Size)
                    {
                        break;
                    }

                    // take the first, if any, GeometryInstance,
                    // presumably representing the nested
                    // geometry of a family symbol:

                    if (geomObj is GeometryInstance)
                    {
                        // The inner break leaves only the symbol loop, so the same test is
                        // repeated after it to leave the outer loop as well.
                        foreach (GeometryObject instObj
                          in (geomObj as GeometryInstance)
                            .GetSymbolGeometry())
                        {
                            outSolid = instObj as Solid;
                            if (null != outSolid
                              && 0 < outSolid.Faces.Size)
                            {
                                break;
                            }
                        }
                        if (null != outSolid
                          && 0 < outSolid.Faces.Size)
                        {
                            break;
                        }
                    }
                }
            }
            return outSolid;
        }

        /// <summary>
        /// Returns the start level configured in Data when it resolves to a Level. In that case
        /// refDist stays double.MaxValue. Otherwise the level whose elevation is nearest to
        /// startPoint.Z is chosen.
        /// </summary>
        public static void GetLevel(Document doc, XYZ startPoint, out Level openingLevel, out double refDist)
        {
            openingLevel = doc.GetElement(Data.StartLevelWD.LevelId) as Level;
            refDist = double.MaxValue;

            if (openingLevel == null)
            {
                var minLevel = openingLevel;
                using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                {
                    foreach (Level testLevel in collector.OfClass(typeof(Level)).ToElements().Cast<Level>())
                    {
                        // refDist is signed (elevation − Z) but compared by absolute value.
                        // Example: levels at 0 and 3.5 with Z = 3.0 give |−3.0| and then 0.5, so
                        // the 3.5 level wins with refDist = 0.5. If no level exists, openingLevel
                        // stays null.
                        if (Math.Abs(testLevel.Elevation - startPoint.Z) < Math.Abs(refDist))
                        {
                            minLevel = testLevel;
                            refDist = testLevel.Elevation - startPoint.Z;
                        }
                    }
                    openingLevel = minLevel;
                }
            }
        }

        #endregion
    }
}
