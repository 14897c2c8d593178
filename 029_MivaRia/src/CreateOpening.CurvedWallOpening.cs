/*
 * Creates an opening through a curved wall where channel elements pass through it, and rounds
 * opening sizes to the document's display precision. CreateCurvedWallOpening picks a level, unions
 * the solids of all selected wall parts, and intersects each channel element with that union. From
 * the pieces it takes the vertical extent, and from their cut faces the angular span around the
 * arc center. It widens that span, derives an origin on the wall's middle radius, a chord depth
 * and a radial thickness, and hands them to CreateCurvedWallHlsOpening. GetOpeningDimensions
 * rounds a width and height, fills a zero side from the other and snaps both through Data's step
 * functions.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using EvroTix;
using DalroMex;
using VelvaTro_Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using SOLNENIA;


namespace MivaRia
{
    public partial class CreateOpening : IExternalCommand
    {
        #region Methods

        /// <summary>
        /// Every reference in wallCeillingGroup is read as a Wall with an Arc location curve, and
        /// every ChannelData must hold at least two intersections, because indices 0 and 1 are read
        /// unchecked.
        /// </summary>
        private static void CreateCurvedWallOpening(UIDocument uidoc, List<Reference> wallCeillingGroup, List<ChannelData> chList, Plane solidCutPlane, Arc curve, bool evenIdx = true)
        {
            Transform ti = Transform.Identity;
            Document doc = uidoc.Document;
            XYZ minAngleWallPtLeft = XYZ.Zero;
            XYZ maxAngleWallPtLeft = XYZ.Zero;
            XYZ minAngleWallPtRight = XYZ.Zero;
            XYZ maxAngleWallPtRight = XYZ.Zero;
            double openingDepth = 0;
            XYZ OOrgTrans = XYZ.Zero;
            // Each maximum starts at double.MinValue and each minimum at double.MaxValue, so the
            // first sample always replaces them.
            double angleMax = double.MinValue;
            double angleMin = double.MaxValue;
            double angleMinRight = double.MaxValue;
            double angleMaxRight = double.MinValue;
            double arOutMax = double.MinValue;
            double arInMin = double.MaxValue;
            double zMax = double.MinValue;
            double zMin = double.MaxValue;
            // The active view's level is only a fallback; the search below replaces it.
            Level level = doc.GetElement(doc.ActiveView.LevelId) as Level;
            // ti is overwritten again for each wall in the union loop, so the transform left when
            // the arc center is mapped is the last wall's.
            CAx_Util.GetWallOrCeilingElement(uidoc, wallCeillingGroup.First(), out ti, out Element elem);
            #region Wall Center

            using (FilteredElementCollector levelFEC = new FilteredElementCollector(doc))
            {
                Level levelWall = elem.Document.GetElement(elem.LevelId) as Level;

                // Levels are walked from highest to lowest, so the first hit is the highest level
                // at or below the wall's level. That is usually the wall's own level, which
                // IsEqual matches despite rounding noise.
                foreach (Level levelOrd in levelFEC.OfClass(typeof(Level)).Cast<Level>().OrderByDescending(l => l.Elevation))
                {
                    if (Util.IsEqual(levelOrd.Elevation, levelWall.Elevation) || levelOrd.Elevation < levelWall.Elevation)
                    {
                        level = levelOrd;
                        break;
                    }
                }
            }

            #endregion

            Solid intersectionSolid = null;

            //Union all parts of wall
            foreach (Reference wallRef in wallCeillingGroup)
            {
                CAx_Util.GetWallOrCeilingElement(uidoc, wallRef, out ti, out elem);
                Wall wall = elem as Wall;
                LocationCurve locCurve = wall.Location as LocationCurve;
                Arc curveW = locCurve.Curve as Arc;
                Options op = new Options();
                op.ComputeReferences = true;

                // Outer face radius is the centerline radius plus half the width. For radius 10
                // and width 1 that gives 10.5 here and 9.5 on the inner side, and across all parts
                // the largest outer and smallest inner values are kept.
                double distanceWallCenter = curveW.Radius + wall.Width / 2;
                if (arOutMax < distanceWallCenter)
                {
                    arOutMax = distanceWallCenter;
                }

                distanceWallCenter = curveW.Radius - wall.Width / 2;
                if (arInMin > distanceWallCenter)
                {
                    arInMin = distanceWallCenter;
                }

                #region Height

                // Only objects whose exact type is Solid are used; each is moved by ti and unioned
                // into one solid for the whole wall.
                foreach (GeometryObject geometryObject in wall.get_Geometry(op))
                {
                    if (geometryObject.GetType() == typeof(Solid))
                    {
                        Solid solid = geometryObject as Solid;
                        solid = SolidUtils.CreateTransformed(solid, ti);
                        if (intersectionSolid == null)
                        {
                            intersectionSolid = solid;
                        }
                        else
                        {
                            intersectionSolid = BooleanOperationsUtils.ExecuteBooleanOperation(solid, intersectionSolid, BooleanOperationsType.Union);
                        }
                    }
                }

                #endregion
            }
            List<ElementId> elementIDs = new List<ElementId>();
            XYZ center = ti.OfPoint(curve.Center);
            //Iterate channels
            foreach (ChannelData chData in chList)
            {
                Reference curveRef = chData.m_r;
                Element curveElem = doc.GetElement(curveRef);

                //Intersection result
                elementIDs.Add(curveElem.Id);
                int intersectionIndex = 0;
                XYZ ptA = chData.m_intersectionList[intersectionIndex].IntersectionPoint;
                intersectionIndex = 1;
                XYZ ptB = chData.m_intersectionList[intersectionIndex].IntersectionPoint;
                // Midpoint of the first two intersections; for (0,0,2) and (0,0,4) it is (0,0,3),
                // and it sets the height of the cut below.
                XYZ cutterPoint = (ptA + ptB) / 2;

                List<Solid> solids = BrarinixSolidUtils.GetSolidIntersections(doc.Application, curveElem, intersectionSolid);

                foreach (Solid solid in solids)
                {
                    foreach (Face face in solid.Faces)
                    {
                        // Only the first edge loop of each face is sampled. zMin and zMax span all
                        // channels together, not each one separately.
                        foreach (Edge edge in face.EdgeLoops[0])
                        {
                            var tes = edge.Tessellate();
                            foreach (XYZ point in tes)
                            {
                                if (zMax < point.Z)
                                {
                                    zMax = point.Z;
                                }

                                if (zMin > point.Z)
                                {
                                    zMin = point.Z;
                                }
                            }
                        }
                    }

                    // CutWithHalfSpace keeps the part on the plane's positive side, which for a
                    // downward normal is the part below cutterPoint. The top faces of that part
                    // then include the cross-section at cutterPoint's height.
                    Plane cutPlane = Plane.CreateByNormalAndOrigin(XYZ.BasisZ.Negate(), cutterPoint);
                    Solid vTrimLevel = BooleanOperationsUtils.CutWithHalfSpace(solid, cutPlane);
                    // Points are projected onto this horizontal plane so that angles are measured
                    // in plan.
                    Plane levelPlane = Plane.CreateByNormalAndOrigin(XYZ.BasisZ, new XYZ(0, 0, level.Elevation));

                    foreach (Face faceive in vTrimLevel.Faces)
                    {
                        if (faceive is PlanarFace)
                        {
                            PlanarFace face = faceive as PlanarFace;
                            UV point = Plane.CreateByNormalAndOrigin(face.FaceNormal, face.Origin).ProjectInto(cutterPoint);
                            IntersectionResult res;
                            faceive.IsInside(point, out res);

                            // Only planar faces whose normal is +Z contribute points to the angle
                            // search.
                            if (point != null && face.FaceNormal.IsAlmostEqualTo(XYZ.BasisZ))
                            {
                                foreach (Edge edge in faceive.EdgeLoops[0])
                                {
                                    var tes = edge.Tessellate();
                                    foreach (XYZ point2 in tes)
                                    {
                                        XYZ projectionPoint = levelPlane.ProjectOnto(point2);
                                        // Atan2 gives the angle about the arc center, from -π to
                                        // π. Points at 30° and 60° give angleMin π/6 and angleMax
                                        // π/3.
                                        double arc = Math.Atan2(projectionPoint.Y - center.Y, projectionPoint.X - center.X);

                                        if (angleMax < arc)
                                        {
                                            angleMax = arc;
                                            maxAngleWallPtRight = projectionPoint;
                                        }

                                        if (angleMin > arc)
                                        {
                                            angleMin = arc;
                                            minAngleWallPtRight = projectionPoint;
                                        }

                                        // Points beyond ±π/2 are tracked on their own: the
                                        // smallest angle above π/2 and the largest below -π/2. For
                                        // a span crossing the ±π seam, such as 170° and -170°,
                                        // plain min and max would take the long way round.
                                        if (arc > Math.PI / 2 && angleMinRight > arc)
                                        {
                                            angleMinRight = arc;
                                            minAngleWallPtLeft = projectionPoint;
                                        }

                                        if (arc < -Math.PI / 2 && angleMaxRight < arc)
                                        {
                                            angleMaxRight = arc;
                                            maxAngleWallPtLeft = projectionPoint;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            bool swapIndex = false;

            // When both sides of the seam were found, the ends become the point nearest -π/2 from
            // below and the one nearest π/2 from above. swapIndex records this for the sign
            // choices below.
            if (angleMinRight < double.MaxValue && angleMinRight > Math.PI / 2 && angleMaxRight > double.MinValue && angleMaxRight < -Math.PI / 2)
            {
                minAngleWallPtRight = maxAngleWallPtLeft;
                maxAngleWallPtRight = minAngleWallPtLeft;
                swapIndex = true;
            }

            double openingWidth = Data.OpeningOffsetX_WD;
            // Middle radius of the wall; inner 9.5 and outer 10.5 give 10.
            double wallCenter = (arInMin + arOutMax) / 2;
            XYZ wOpeningWidthLeft = (minAngleWallPtRight - center).Normalize();
            XYZ wOpeningWidthRight = (maxAngleWallPtRight - center).Normalize();
            // Central angle whose chord equals openingWidth at this end's distance from the
            // center, 2·asin(w/2/r). For w = 1 and r = 10 this is about 0.1 rad. The asin argument
            // needs openingWidth no greater than twice that distance.
            double angleWallRight = 2 * Math.Asin(openingWidth / 2 / (minAngleWallPtRight - center).GetLength());
            // The angle ends up negated in every case except Y ≤ 0 and X ≤ 0 of this end's
            // direction with swapIndex set.
            if (Math.Sign(wOpeningWidthLeft.Y) == 1)
            {
                if (Math.Sign(wOpeningWidthLeft.X) == -1)
                {
                    angleWallRight = angleWallRight * -1;
                }
                else
                {
                    angleWallRight = angleWallRight * -1;
                }
            }
            else
            {
                if (Math.Sign(wOpeningWidthLeft.X) == 1)
                {
                    angleWallRight = angleWallRight * -1;
                }
                else if(!swapIndex)
                {
                    angleWallRight = angleWallRight * -1;
                } 
            }
            
            Transform rotRight = Transform.CreateRotationAtPoint(XYZ.BasisZ, angleWallRight, center);
            // The rotated end is scaled onto the middle radius as a vector relative to the center,
            // not as an absolute point.
            XYZ wPointOpeningWLeftRight = wallCenter * (rotRight.OfPoint(minAngleWallPtRight) - center).Normalize();

            double angleWallLeft = 2 * Math.Asin(openingWidth / 2 / (maxAngleWallPtRight - center).GetLength());
            // For this end the angle stays positive only when Y > 0, X < 0 and swapIndex is set.
            // The rotation then uses the opposite sign.
            if (Math.Sign(wOpeningWidthRight.Y) == 1)
            {
                if (Math.Sign(wOpeningWidthRight.X) == -1)
                {
                    if (!swapIndex)
                    {
                        angleWallLeft = angleWallLeft * -1;
                    }
                }
                else
                {
                    angleWallLeft = angleWallLeft * -1;
                }
            }
            else
            {
                if (Math.Sign(wOpeningWidthRight.X) == 1)
                {
                    angleWallLeft = angleWallLeft * -1;
                }
                else
                {
                    angleWallLeft = angleWallLeft * -1;
                }
            }
            Transform rotLeft = Transform.CreateRotationAtPoint(XYZ.BasisZ, -angleWallLeft, center);
            XYZ pLWLeft = wallCenter * (rotLeft.OfPoint(maxAngleWallPtRight) - center).Normalize();
            // Both widened ends are center-relative vectors, so the center cancels and this is
            // their chord length on the middle radius.
            openingDepth = wPointOpeningWLeftRight.DistanceTo(pLWLeft);
            XYZ pt0 = wallCenter * (minAngleWallPtRight - center).Normalize();
            XYZ pt1 = wallCenter * (maxAngleWallPtRight - center).Normalize();
            // Bisecting direction of the two ends on the middle radius; ends at 0° and 90° give a
            // point at 45°.
            XYZ pointCenter = wallCenter * (pt0 + pt1).Normalize();
            // Radial thickness across all wall parts, for example 10.5 - 9.5 = 1.
            double openingHeight = arOutMax - arInMin;
            OOrgTrans = center + pointCenter;
            double heightCenter = zMax - zMin;
            // The origin is at mid-height of the channel pieces. zMin 2 and zMax 4 give z = 3,
            // with heightCenter as the full extent of 2.
            OOrgTrans = new XYZ(OOrgTrans.X, OOrgTrans.Y, (zMax + zMin) / 2);

            // The level chosen above and every collected channel id go with the computed sizes.
            CreateCurvedWallHlsOpening(uidoc, wallCeillingGroup, elementIDs, OOrgTrans, level, openingDepth, heightCenter, wallCenter, openingHeight);
        }

        public static void GetOpeningDimensions(Document doc, double orgWidth, double orgHeight, out double width, out double height)
        {
            width = 0;
            height = 0;

            int digits = 0;
            // Reads the document's display unit for length through the older DisplayUnitType API.
            DisplayUnitType unitType = doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;

            // Meters use 4 decimal digits, millimeters 1, and any other unit 2.
            switch (unitType)
            {
                case DisplayUnitType.DUT_METERS:
                    digits = 4;
                    break;
                case DisplayUnitType.DUT_MILLIMETERS:
                    digits = 1;
                    break;
                default:
                    digits = 2;
                    break;
            }

            // Values are scaled by MM_IN_FEET, rounded and scaled back, whatever the display unit;
            // the unit only sets the digit count.
            double rW = Math.Round(orgWidth * MM_IN_FEET, digits) / MM_IN_FEET;
            double rH = Math.Round(orgHeight * MM_IN_FEET, digits) / MM_IN_FEET;

            // A side that rounds to zero within PRECISION takes the other side's value, giving a
            // square. If both round to zero, both stay zero.
            if (Util.IsZero(rH, PRECISION))
            {
                rH = rW;
            }
            else if (Util.IsZero(rW, PRECISION))
            {
                rW = rH;
            }

            // Width and height are snapped separately through Data's step functions.
            width = Data.GetOpeningWidthStep(rW);
            height = Data.getOpeningHeightStep(rH);
        }

        #endregion
    }
}
