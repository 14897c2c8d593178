/*
 * Builds simple solids with the Revit geometry API and uses them to find where a pipe or duct
 * element passes through a wall. GetSolidIntersections takes the element's end connectors and
 * looks for a pair facing opposite directions. It models the run between them as a disc extrusion
 * for round profiles or a box extrusion for rectangular ones, enlarged by any duct or pipe
 * insulation thickness. That solid is intersected with the wall solid, and a result is returned
 * only if it has volume. The wall overload first pulls a solid out of the wall's geometry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using System.Diagnostics;
using VelvaTro_Utils;

namespace SOLNENIA
{
    public static class BrarinixSolidUtils
    {
        public static Solid CreateBox(ViewPlan viewPlan, Line centerLine, double thickness, double height)
        {
            // Extrudes a rectangle of width thickness, centered on centerLine, by height along the
            // view direction. The two offsets give the long sides, and curve2 and curve4 join
            // their ends into a closed loop. Example: a 10-unit center line with thickness 2 gives
            // a 10 by 2 outline.
            List<CurveLoop> loops = new List<CurveLoop>();
            CurveLoop loop0 = new CurveLoop();
            XYZ viewDir = viewPlan.ViewDirection;
            Line curve1 = centerLine.CreateOffset(thickness / 2.0, viewDir) as Line;
            Line line = centerLine.CreateOffset(-thickness / 2.0, viewDir).CreateReversed() as Line;
            Line curve2 = Line.CreateBound(curve1.GetEndPoint(1), line.GetEndPoint(0));
            // If the first two edges don't turn counterclockwise about viewDir, both long sides
            // are reversed and the joining edge is rebuilt. This keeps the loop running the same
            // way around viewDir before extrusion.
            if (!curve1.Direction.CrossProduct(curve2.Direction).IsAlmostEqualTo(viewDir))
            {
                curve1 = curve1.CreateReversed() as Line;
                line = line.CreateReversed() as Line;
                curve2 = Line.CreateBound(curve1.GetEndPoint(1), line.GetEndPoint(0));
            }
            Line curve4 = Line.CreateBound(line.GetEndPoint(1), curve1.GetEndPoint(0));
            loop0.Append(curve1);
            loop0.Append(curve2);
            loop0.Append(line);
            loop0.Append(curve4);
            loops.Add(loop0);

            return GeometryCreationUtilities.CreateExtrusionGeometry(loops, viewDir, height);
        }

        public static Solid CreateBox(XYZ origin, XYZ basisX, XYZ basisY, double w, double h, double thickness)
        {
            // Builds a w by h rectangle centered on origin in the plane of basisX and basisY, then
            // extrudes it by thickness along the negated normal of the loop's plane. Example: w =
            // 4 and h = 2 put the corners at origin ±2·basisX ±1·basisY, visited in the order
            // point3, point0, point1, point2.
            List<CurveLoop> loops = new List<CurveLoop>();

            CurveLoop loop0 = new CurveLoop();

            Plane p = Plane.CreateByOriginAndBasis(origin, basisX, basisY);

            XYZ point3 = origin + (-w / 2.0) * basisX + (-h / 2.0) * basisY;
            XYZ point2 = origin + (-w / 2.0) * basisX + (h / 2.0) * basisY;
            XYZ point1 = origin + (w / 2.0) * basisX + (h / 2.0) * basisY;
            XYZ point0 = origin + (w / 2.0) * basisX + (-h / 2.0) * basisY;
            Line curve1 = Line.CreateBound(point3, point0);
            Line line = Line.CreateBound(point0, point1);
            Line line2 = Line.CreateBound(point1, point2);
            Line curve2 = Line.CreateBound(point2, point3);
            loop0.Append(curve1);
            loop0.Append(line);
            loop0.Append(line2);
            loop0.Append(curve2);
            loops.Add(loop0);
            var cloop = loops.First();

            var normal = cloop.GetPlane().Normal;

            return GeometryCreationUtilities.CreateExtrusionGeometry(loops, normal.Negate(), thickness);
        }

        public static Solid CreateDisc(XYZ origin, XYZ extrusionDir, double r, double thickness)
        {
            try
            {
                // Two half-circle arcs of radius r, in the plane normal to extrusionDir, close a
                // full circle that is extruded by thickness along extrusionDir. Any exception is
                // traced and the method returns null, which GetSolidIntersections checks before
                // the Boolean step.
                List<CurveLoop> loops = new List<CurveLoop>();
                CurveLoop loop = new CurveLoop();

                Plane plane = Plane.CreateByNormalAndOrigin(extrusionDir, origin);
                loop.Append(Arc.Create(plane, r, 0, Math.PI));
                loop.Append(Arc.Create(plane, r, Math.PI, 2 * Math.PI));
                loops.Add(loop);

                return GeometryCreationUtilities.CreateExtrusionGeometry(loops, extrusionDir, thickness);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
            return null;
        }

        public static List<Solid> GetSolidIntersections(Autodesk.Revit.ApplicationServices.Application app, Element elmt, Wall wall)
        {
            Options solidOpt = new Options();
            solidOpt.ComputeReferences = true;
            Solid solid = null;
            // Only top-level objects whose runtime type is exactly Solid count. Each later one
            // replaces the earlier one, so the last such solid is used, and null is passed on if
            // there is none.
            foreach (GeometryObject currentGeObj in wall.get_Geometry(solidOpt))
            {
                if (currentGeObj.GetType() == typeof(Solid))
                {
                    Solid tempSolid = currentGeObj as Solid;
                    solid = tempSolid;
                }
            }

            return GetSolidIntersections(app, elmt, solid);
        }

        public static List<Solid> GetSolidIntersections(Autodesk.Revit.ApplicationServices.Application app, Element elmt, Solid wallSolid)
        {
            Solid newSolid = null;
            List<Solid> result = new List<Solid>();
            var geo_opt = app.Create.NewGeometryOptions();

            /**get the connectors**/
            List<Connector> connectors = new List<Connector>();

            // Any element that is neither an MEPCurve nor a FamilyInstance leaves connectors empty,
            // and the Count check below then leaves the result empty.
            if (elmt is MEPCurve)
            {
                connectors = (elmt as MEPCurve).ConnectorManager.Connectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList();
            }
            else if (elmt is FamilyInstance)
            {
                FamilyInstance fi = elmt as FamilyInstance;
                MechanicalFitting mf = fi.MEPModel as MechanicalFitting;
                if (mf != null)
                {
                    connectors = mf.ConnectorManager.Connectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList();
                }
                else if (fi.MEPModel != null && fi.MEPModel.ConnectorManager != null) { connectors = fi.MEPModel.ConnectorManager.Connectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList(); }
            }

            // c1s and c2s are the same list, so every ordered pair is tried, including a connector
            // with itself. The first pair whose Z axes point in opposite directions replaces the
            // list. If none is found the full list stays, and the Count check below goes on only
            // when it holds exactly two connectors.
            var c1s = connectors;
            var c2s = connectors;

            bool pairFound = false;
            foreach (Connector c1 in c1s)
            {
                foreach (Connector c2 in c2s)
                {
                    if (c1.CoordinateSystem.BasisZ.IsAlmostEqualTo(c2.CoordinateSystem.BasisZ.Negate()))
                    {
                        connectors = new List<Connector>() { c1, c2 };
                        pairFound = true;
                        break;
                    }
                }
                if (pairFound) { break; }
            }

            double solidExtrusion = 0.0;

            // Only duct or pipe insulation adds to the size. Any other returned lining, or none at
            // all, leaves the extra thickness at 0.
            InsulationLiningBase insulationLiningBase = Util.GetInsulationLiningBaseFromElement(elmt);

            if (insulationLiningBase != null)
            {
                if (insulationLiningBase.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctInsulations || insulationLiningBase.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeInsulations)
                {
                    solidExtrusion = insulationLiningBase.Thickness;
                }
            }

            if (connectors.Count == 2)
            {
                Connector c1 = connectors.First();
                Connector c2 = connectors.Last();

                // The solid starts at c1 and spans the distance to c2's origin, running toward c2.
                // Only c1's shape and size are used.
                var normalDir = (c2.Origin - c1.Origin).Normalize();
                var length = c1.Origin.DistanceTo(c2.Origin);

                if (c1.Shape == ConnectorProfileType.Round)
                {
                    // Example: a connector radius of 0.1 with insulation 0.05 gives a disc radius
                    // of 0.15. For a rectangle, width and height each grow by twice the
                    // insulation.
                    double r = c1.Radius + solidExtrusion;
                    newSolid = CreateDisc(c1.Origin, normalDir, r, length);
                }
                else if (c1.Shape == ConnectorProfileType.Rectangular)
                {
                    // The box's second axis is c1's BasisX crossed with the run direction, so the
                    // rectangle lies across the run.
                    newSolid = CreateBox(c1.Origin, c1.CoordinateSystem.BasisX, c1.CoordinateSystem.BasisX.CrossProduct(normalDir), c1.Width + 2 * solidExtrusion, c1.Height + 2 * solidExtrusion, length);
                }

                // A profile that is neither round nor rectangular, or a disc that failed, leaves
                // newSolid null and returns the empty list.
                if (newSolid == null) { return result; }
                Solid solid = BooleanOperationsUtils.ExecuteBooleanOperation(wallSolid, newSolid, BooleanOperationsType.Intersect);

                // A zero-volume intersection leaves the list empty. Otherwise the list holds
                // exactly one solid.
                if (solid.Volume != 0.0)
                {
                    result.Add(solid);
                }
            }

            return result;
        }
    }
}
