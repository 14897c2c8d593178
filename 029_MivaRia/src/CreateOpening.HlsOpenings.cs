/*
 * Places opening elements into walls, curved walls, floors and ceilings. The straight-wall,
 * curved-wall and floor/ceiling placement methods work the same way inside a transaction: they
 * activate a family symbol, create an instance on the given level, rotate it about a vertical axis
 * through the insert point, and write size and height parameters only where the family defines
 * them. They then attach an extensible-storage entity holding the X/Y offsets, add the element to
 * the caller's id list and call SetCAxParameter before committing. The last overload chooses
 * between a Revit opening built from four corner points and CreateHlsOpening, depending on
 * Data.OpeningSelectionType and Data.LinkedWalls. Static state is shared through Data,
 * m_wallFloorChannelDict and projectIdentifier_Guid.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;

using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB.ExtensibleStorage;

using Application = Autodesk.Revit.ApplicationServices.Application;
using Document = Autodesk.Revit.DB.Document;
using Transaction = Autodesk.Revit.DB.Transaction;
using System.Collections;
using System.Xml.Linq;
using Autodesk.Revit.ApplicationServices;

namespace MivaRia
{
    public partial class CreateOpening : IExternalCommand
    {
        /// <summary>
        /// creates an opening family element at the IO place for WD_Wand
        /// </summary>
        private static Element CreateWallHlsOpening(UIDocument uidoc, IList<ElementId> elIdlist, 
            XYZ insertPoint, Line line, Level openingLevel, 
            double wStep, double hStep, double thickness, int usage, string fireRating)
        {
            Document doc = uidoc.Document;

            // Display length unit of the document. The offsets are converted into it and then
            // stored with Entity.Set using the same unit, which converts back to internal feet, so
            // the stored value equals the Data value; for example 0.5 ft shown in millimetres
            // becomes 152.4 and is stored again as 0.5 ft.
            DisplayUnitType dut = doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;

            Transform t = Transform.Identity;
            // Stays null if anything fails before the instance is created, and the caller then
            // receives null.
            FamilyInstance opening = null;
            // Any exception is written to Trace and not rethrown; the method still returns
            // whatever the opening variable holds at that point.
            try
            {
                using (Transaction t1 = new Transaction(doc))
                {
                    t1.Start("create opening");

                    //create opening below
                    XYZ op = new XYZ(insertPoint.X, insertPoint.Y, 0);
                    // The instance is placed at height 0 under the insert point; its real height
                    // comes from OKB_zu_Achse below, measured from the level.
                    FamilySymbol f = Data.OpeningsFamilySymbol_WD_straightWall;
                    // Revit requires a symbol to be active before an instance of it can be
                    // created; a symbol with no instances placed yet may be inactive.
                    if (!f.IsActive)
                    {
                        f.Activate();
                    }
                    opening = doc.Create.NewFamilyInstance(op, f, openingLevel, Autodesk.Revit.DB.Structure.StructuralType.NonStructural);

                    // The vertical axis passes through the insert point, which has the same X and
                    // Y as the placement point, so the rotation turns the instance in place
                    // without moving it.
                    Line openingAxis = Line.CreateBound(insertPoint, insertPoint + XYZ.BasisZ);

                    // Plan angle of the wall line, measured from the X axis. For example, a
                    // direction of (0,1,0) gives π/2 and (−1,0,0) gives π, turning the family's
                    // local X axis to run along the wall.
                    double angle = Math.Atan2(line.Direction.Y, line.Direction.X);
                    opening.Location.Rotate(openingAxis, angle);

                    XYZ openingLocationPoint = (opening.Location as LocationPoint).Point;
                    // Height of the insert point above the level. For example, an insert Z of 12.5
                    // ft on a level at 10 ft gives 2.5 ft for OKB_zu_Achse.
                    double openingOffset = insertPoint.Z - openingLevel.Elevation;
                    // Each parameter is written only when the family defines it, because
                    // LookupParameter returns null otherwise; families without a given parameter
                    // are still placed.
                    if (opening.LookupParameter("OKB_zu_Achse") != null)
                        opening.LookupParameter("OKB_zu_Achse").Set(openingOffset);
                    if (opening.LookupParameter("Tiefe") != null)
                        opening.LookupParameter("Tiefe").Set(thickness);
                    if (opening.LookupParameter("Trassenbreite") != null)
                        opening.LookupParameter("Trassenbreite").Set(wStep);
                    if (opening.LookupParameter("Trassenhöhe") != null)
                        opening.LookupParameter("Trassenhöhe").Set(hStep);
                    if (opening.LookupParameter("X_Überstand") != null)
                        opening.LookupParameter("X_Überstand").Set(0);
                    if (opening.LookupParameter("Z_Überstand") != null)
                        opening.LookupParameter("Z_Überstand").Set(0);
                    // The top-level parameter takes the level id held in Data.StopLevelWD, the
                    // same for every wall opening.
                    if (opening.LookupParameter("Oberste Ebene") != null)
                        opening.LookupParameter("Oberste Ebene").Set(Data.StopLevelWD.LevelId);

                    // mep extensions
                    if (opening.LookupParameter("CAx_Basis_Bauteil_Tragend") != null)
                        opening.LookupParameter("CAx_Basis_Bauteil_Tragend").Set(usage);

                    // The lookup is assigned inside the condition, so the parameter is looked up
                    // once and written only if it exists.
                    Parameter fr;
                    if ((fr = opening.LookupParameter("CAx BSK Architektur")) != null)
                        fr.Set(fireRating);

                    // SetEntity replaces any entity of the same schema already on the element, so
                    // the offsets stay a single record per opening.
                    Entity ent = new Entity(OpeningOffsetSchemaHelper.GetElementSchema());
                    double offsetX = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetX_WD, dut);
                    double offsetY = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetY_WD, dut);
                    ent.Set<double>("OpeningOffsetX", offsetX, dut);
                    ent.Set<double>("OpeningOffsetY", offsetY, dut);
                    opening.SetEntity(ent);

                    // Registers the new opening in the caller's list while the transaction is
                    // still open.
                    OpeningUtil.AddToElementIdList(doc, opening, elIdlist, projectIdentifier_Guid);

                    // Runs before Commit, so its changes join the same undo step as the creation.
                    SetCAxParameter(doc, opening);
                    t1.Commit();
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
            }

            return opening;
        }

        /// <summary>
        /// creates an opening family element at the IO place for WD_Wand
        /// </summary>
        private static Element CreateCurvedWallHlsOpening(UIDocument uidoc, List<Reference> wallCeillingGroup, IList<ElementId> channelDataList,
            XYZ insertPoint, Level openingLevel,
            double wStep, double hStep, double radius, double thickness)
        {
            Document doc = uidoc.Document;

            DisplayUnitType dut = doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;

            XYZ pickPoint = insertPoint;
            double wStepOperator = wStep;
            double hStepOperator = hStep;

            Transform t = Transform.Identity;
            // Only the first reference of the group is used to find the host wall.
            Reference curWall = wallCeillingGroup.First();
            FamilyInstance opening = null;
            Element wall;
            CAx_Util.GetWallOrCeilingElement(uidoc, curWall, out t, out wall);
            // This read is outside the try block, so an exception here goes to the caller and no
            // transaction is started.
            int usage = wall.get_Parameter(BuiltInParameter.WALL_ATTR_STRUCTURAL_USAGE_PARAM).AsInteger();
            // fire rating is provisional. right now, Parameter "FireRating" is defined like this: "FC 602", "FC 494", etc.
            // A correct implementation would refer to the value describing the core wall or ceiling 
            // (lookups do not work, since this self-defined parameter is evaluated during value recalculation routines)
            ElementId typeId = wall.GetTypeId();
            Element elType = wall.Document.GetElement(typeId);
            // "X" stays the fire rating when the type has no such parameter or its value is empty;
            // it is read from the same type parameter as for straight walls and floors.
            string fireRating = "X";
            Parameter frp;
            if ((frp = elType.get_Parameter(BuiltInParameter.ALL_MODEL_MANUFACTURER)) != null && !string.IsNullOrEmpty(frp.AsString()))
                fireRating = frp.AsString();

            try
            {
                using (Transaction t1 = new Transaction(doc))
                {
                    t1.Start("create opening");

                    XYZ op = new XYZ(insertPoint.X, insertPoint.Y, 0);


                    // The family is matched by its exact name; if no family has that name, no
                    // instance is created and null is returned.
                    var families = from f in new FilteredElementCollector(doc).OfClass(typeof(Family)).Cast<Family>()
                                   where f.Name == "_HLSE_CAx WD_RuWand_Bezug_UKD_OKB"
                                   select f;

                    FamilySymbol f1 = null;
                    if (families.Count() != 0)
                    {
                        // The collector yields the symbols of that family; the loop keeps only the
                        // first one.
                        FamilySymbolFilter filter = new FamilySymbolFilter(families.First().Id);
                        FilteredElementCollector stdGypsum = new FilteredElementCollector(doc);
                        stdGypsum.WherePasses(filter);

                        // create wall opening by placeing a family instance on the host wall

                        
                        foreach (Element elem in stdGypsum)
                        {
                            f1 = (FamilySymbol)elem;
                            break;
                        }

                        if (!f1.IsActive)
                        {
                            f1.Activate();
                        }

                        // Unlike the straight-wall case, the instance is placed at the full insert
                        // point, including its Z.
                        opening = doc.Create.NewFamilyInstance(insertPoint, f1, openingLevel, Autodesk.Revit.DB.Structure.StructuralType.NonStructural);

                        XYZ openingLocationPoint = (opening.Location as LocationPoint).Point;

                        // Centre of the wall's location arc, used to derive the opening's
                        // orientation around the curve.
                        XYZ arcCenter = ((wall.Location as LocationCurve).Curve as Arc).Center;

                        Transform chordTransform = CAx_Util.GetCoordinateTransform(arcCenter, XYZ.BasisX * radius - arcCenter);
                        // The opening's location point is mapped through the chord transform and
                        // divided by its determinant, giving the reference point used for the
                        // angle below.
                        XYZ transVec = (1 / chordTransform.Determinant) * chordTransform.OfPoint(openingLocationPoint);

                        XYZ refToOpening = op-transVec;

                        Line openingAxis = Line.CreateBound(op, op + XYZ.BasisZ);
                        
                        // Plan angle of the vector from the reference point to the opening, turned
                        // back by a quarter turn. For example, a vector along +Y gives π/2 − π/2 =
                        // 0, so there is no rotation.
                        double openingAngle = Math.Atan2(refToOpening.Y, refToOpening.X);
                        openingAngle -= Math.PI / 2.0;


                        opening.Location.Rotate(openingAxis, openingAngle);


                        // Radius of the wall axis, so the family can follow the curve.
                        Parameter para = opening.LookupParameter("Radius_Wand_Achse");
                        if (para != null)
                            para.Set(radius);

                        double curwstep, curhstep;
                        // The height passed in is widened by twice the Y offset. For example,
                        // hStep 1.0 ft with an offset of 0.1 ft gives 1.2 ft. Width and height are
                        // then taken from GetOpeningDimensions rather than used directly, unlike
                        // the straight wall.
                        GetOpeningDimensions(doc, wStepOperator, hStepOperator + 2 * Data.OpeningOffsetY_WD, out curwstep, out curhstep);

                        // Same height rule as the straight wall: insert Z minus level elevation.
                        para = opening.LookupParameter("OKB_zu_Achse");
                        if (para != null)
                            para.Set(insertPoint.Z - openingLevel.Elevation);
                        para = opening.LookupParameter("Trassenbreite");
                        if (para != null)
                            para.Set(curwstep);
                        para = opening.LookupParameter("Trassenhöhe");
                        if (para != null)
                            para.Set(curhstep);
                        para = opening.LookupParameter("Tiefe");
                        if (para != null)
                            para.Set(thickness);
                        para = opening.LookupParameter("X_Überstand");
                        if (para != null)
                            para.Set(0);
                        para = opening.LookupParameter("Z_Überstand");
                        if (para != null)
                            para.Set(0);

                        if (opening.LookupParameter("Oberste Ebene") != null)
                            opening.LookupParameter("Oberste Ebene").Set(Data.StopLevelWD.LevelId);
                        if (opening.LookupParameter("CAx_Basis_Bauteil_Tragend") != null)
                            opening.LookupParameter("CAx_Basis_Bauteil_Tragend").Set(usage);
                        Parameter frp1;
                        if ((frp1 = opening.LookupParameter("CAx BSK Architektur")) != null)
                            frp1.Set(fireRating);

                        Entity ent = new Entity(OpeningOffsetSchemaHelper.GetElementSchema());
                        double offsetX = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetX_WD, dut);
                        double offsetY = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetY_WD, dut);
                        ent.Set<double>("OpeningOffsetX", offsetX, dut);
                        ent.Set<double>("OpeningOffsetY", offsetY, dut);
                        opening.SetEntity(ent);

                        OpeningUtil.AddToElementIdList(doc, opening, channelDataList, projectIdentifier_Guid);

                        SetCAxParameter(doc, opening);

                        t1.Commit();

                    }
                }
            }
            catch (Exception e)
            {
                // Logs a timestamp, then the stack trace indented under it.
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, e.Message));
                Trace.Indent();
                Trace.WriteLine(String.Format("{0}", e.StackTrace));
                Trace.Unindent();
                Trace.Flush();
            }

            return opening;
        }

        /// <summary>
        /// creates an opening family element at the IO place for floor and ceiling
        /// </summary>
        private static Element CreateCeilingAndFloorHlsOpening(UIDocument uidoc, Tuple<XYZ, List<Reference>> wallFloorRefList, IList<ElementId> elIdlist,
            XYZ insertPoint, Level openingLevel, double dist2Level, double wStep, double hStep, double thickness, int usage, string fireRating, XYZ rotPoint = null, XYZ rotDir = null, double rot = 0)
        {
            Document doc = uidoc.Document;
            XYZ pickPoint = insertPoint;
            double wStepOperator = wStep;
            double hStepOperator = hStep;

            Transform t = Transform.Identity;
            Element wall;
            CAx_Util.GetWallOrCeilingElement(uidoc, wallFloorRefList.Item2.First(), out t, out wall);

            DisplayUnitType dut = doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;

            FamilyInstance opening = null;
            // Floor and ceiling openings use the DD symbol and, below, the DD offsets instead of
            // the WD ones.
            FamilySymbol f = Data.OpeningsFamilySymbol_DD;

            // This method has no try block: an exception leaves the transaction uncommitted, so
            // Revit rolls it back when it is disposed, and the exception reaches the caller.
            using (Transaction t1 = new Transaction(doc))
            {
                t1.Start("create opening");

                if (!f.IsActive)
                {
                    f.Activate();
                }
                // Placed at the full insert point, so its height is fixed at creation rather than
                // through a height parameter.
                opening = doc.Create.NewFamilyInstance(insertPoint, f, openingLevel, Autodesk.Revit.DB.Structure.StructuralType.NonStructural);

                // The dictionary must contain the first reference as a key, and the first and last
                // intersection faces of its first channel are cast to PlanarFace.
                Plane plane = (m_wallFloorChannelDict[wallFloorRefList.Item2.First()].m_channels.First().m_intersectionList.First().IntersectionFace as PlanarFace).GetPlane();
                XYZ top = (m_wallFloorChannelDict[wallFloorRefList.Item2.First()].m_channels.First().m_intersectionList.Last().IntersectionFace as PlanarFace).Origin;
                plane.ProjectOnto(top);
                // The host thickness becomes the opening's Deckenhöhe.
                double l = thickness;

                double openingOffset = insertPoint.Z - openingLevel.Elevation;
                // The built-in offset is set only when ContainedInCollection finds this parameter
                // among the instance's parameters.
                Parameter p = opening.get_Parameter(BuiltInParameter.CEILING_OPENING_OFFSET);
                ParameterSet parameters = opening.Parameters;
                if (CAx_Util.ContainedInCollection(p, parameters))
                    p.Set(openingOffset);
                // In plan, wStep goes to Breite_Obj and hStep to Tiefe_Obj; both overhangs are set
                // to 0.
                if (opening.LookupParameter("Breite_Obj") != null)
                    opening.LookupParameter("Breite_Obj").Set(wStepOperator);
                if (opening.LookupParameter("Tiefe_Obj") != null)
                    opening.LookupParameter("Tiefe_Obj").Set(hStepOperator);
                if (opening.LookupParameter("X_Überstand") != null)
                    opening.LookupParameter("X_Überstand").Set(0);
                if (opening.LookupParameter("Y_Überstand") != null)
                    opening.LookupParameter("Y_Überstand").Set(0);
                if (opening.LookupParameter("Deckenhöhe") != null)
                    opening.LookupParameter("Deckenhöhe").Set(l);

                // mep extensions
                if (opening.LookupParameter("CAx_Basis_Bauteil_Tragend") != null)
                    opening.LookupParameter("CAx_Basis_Bauteil_Tragend").Set(usage);
                Parameter fr;
                if ((fr = opening.LookupParameter("CAx BSK Architektur")) != null)
                    fr.Set(fireRating);

                Entity ent = new Entity(OpeningOffsetSchemaHelper.GetElementSchema());
                double offsetX = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetX_DD, dut);
                double offsetY = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetY_DD, dut);
                ent.Set<double>("OpeningOffsetX", offsetX, dut);
                ent.Set<double>("OpeningOffsetY", offsetY, dut);
                opening.SetEntity(ent);

                OpeningUtil.AddToElementIdList(doc, opening, elIdlist, projectIdentifier_Guid);

                SetCAxParameter(doc, opening);
                t1.Commit();
            }
            return opening;
        }

        /// <summary>
        /// creates an opening for RevitMEP (without depenceny to a pipe)
        /// </summary>
        private static Element CreateOpeningFamily(UIApplication uiapp, IList<ElementId> elIdlist, Transform t, Level openingLevel, Line baseLine,
            XYZ midPoint, double width, double height, double wallThickness)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            var points = new List<XYZ>();

            // create the opening instances
            FamilyInstance opening = null;
            FamilySymbol f = null;

            try
            {
                // Stays 0, so it does not change the height correction below.
                double pressedZ = 0;
                f = Data.OpeningsFamilySymbol_WD_straightWall;


                // everything inside this "using" will be appended to a single transaction
                using (Transaction t1 = new Transaction(doc, "Create opening"))
                {
                    t1.Start();

                    if (!f.IsActive)
                    {
                        f.Activate();
                    }

                    // the opening must be created without the axis location, since the family is a loadabale family
                    opening = doc.Create.NewFamilyInstance(new XYZ(midPoint.X, midPoint.Y, 0), f, openingLevel, Autodesk.Revit.DB.Structure.StructuralType.NonStructural);

                    // Returning here leaves the transaction uncommitted, so Revit rolls it back on
                    // disposal.
                    if (opening == null)
                        return null;

                    // rotate the opening around the Revit-Z-axis of the file
                    Line openingAxis = Line.CreateBound(midPoint, new XYZ(midPoint.X, midPoint.Y, midPoint.Z + 1));

                    // AngleTo returns an unsigned angle between 0 and π, and the sign of Y
                    // restores the turning direction. For example, a direction of (0,−1,0) gives
                    // π/2 × −1 = −π/2.
                    double angle = XYZ.BasisX.AngleTo(baseLine.Direction);
                    opening.Location.Rotate(openingAxis, angle * System.Math.Sign(baseLine.Direction.Y));

                    Parameter lo = opening.get_Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM);
                    if (lo != null)
                    {
                        Element level = doc.GetElement(lo.AsElementId());
                        // The top level is written only when the parameter is not read-only.
                        if (!lo.IsReadOnly)
                        {
                            lo.Set(Data.StopLevelWD.LevelId);
                        }
                    }

                    // Level elevation minus the Z of the base line's start point.
                    double openingOffset = openingLevel.Elevation - baseLine.GetEndPoint(0).Z;
                    // Distance from the midpoint to the base line minus the level offset. For
                    // example, a distance of 3 ft with the level at 10 ft and the base at 9 ft
                    // gives 3 − 0 − 1 = 2 ft.
                    double IO_z_proj_corr = baseLine.Distance(midPoint) - pressedZ - openingOffset;
                    if (opening.LookupParameter("OKB_zu_Achse") != null)
                        {
                            opening.LookupParameter("OKB_zu_Achse").Set(IO_z_proj_corr);
                        }

                    // set parameters of the instance
                    if (opening.LookupParameter("Tiefe") != null)
                        opening.LookupParameter("Tiefe").Set(wallThickness);
                    if (opening.LookupParameter("Trassenbreite") != null)
                        opening.LookupParameter("Trassenbreite").Set(width);
                    if (opening.LookupParameter("Trassenhöhe") != null)
                        opening.LookupParameter("Trassenhöhe").Set(height);
                    if (opening.LookupParameter("X_Überstand") != null)
                        opening.LookupParameter("X_Überstand").Set(0);
                    if (opening.LookupParameter("Z_Überstand") != null)
                        opening.LookupParameter("Z_Überstand").Set(0);

                    // Creation is committed on its own, so the entity, the id list and
                    // SetCAxParameter follow in a second transaction and a second undo step.
                    t1.Commit();
                }

                // set the projection
                Entity ent = new Entity(OpeningOffsetSchemaHelper.GetElementSchema());

                // Any failure in either transaction is caught below and makes the method return
                // null.
                using (Transaction t1 = new Transaction(doc, "Set entity offsets"))
                {
                    t1.Start();

                    DisplayUnitType dut = doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;
                    // Same unit round trip as in the wall methods, using the WD offsets.
                    double offsetX = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetX_WD, dut);
                    double offsetY = UnitUtils.ConvertFromInternalUnits(Data.OpeningOffsetY_WD, dut);
                    ent.Set<double>("OpeningOffsetX", offsetX, dut);
                    ent.Set<double>("OpeningOffsetY", offsetY, dut);
                    opening.SetEntity(ent);

                    OpeningUtil.AddToElementIdList(doc, opening, elIdlist, projectIdentifier_Guid);

                    SetCAxParameter(doc, opening);
                    t1.Commit();
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
                // Unlike the other creators, this overload returns null on any exception instead
                // of a partly set-up instance.
                return null;
            }
            return opening;
        }

        /// <summary>
        /// creates an opening for RevitMEP (without depenceny to a pipe)
        /// </summary>
        private static Element CreateOpeningFamily(UIApplication uiapp, IList<ElementId> elIdlist, Transform mepTrans, Tuple<XYZ, List<Reference>> wallFloorRefList, Level level, XYZ insertPoint, double wStep, double hStep, double thickness)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Transform t = Transform.Identity;
            Element opening = null;
            string currentProject = Path.GetFileNameWithoutExtension(uidoc.Document.PathName);
            var points = new List<XYZ>();

            // A Revit opening is built only for the RevitOpening type on unlinked hosts; linked
            // walls always take the second branch.
            if (Data.OpeningSelectionType == Data.OpeningType.RevitOpening && !Data.LinkedWalls)
            {
                Element wall;
                CAx_Util.GetWallOrCeilingElement(uidoc, wallFloorRefList.Item2.First(), out t, out wall);
                // The opening's rectangle around the insert point, corners 0 and 2 opposite: in a
                // wall vertical along the wall, in a floor or roof horizontal.
                XYZ u = wall is Wall ? ((wall.Location as LocationCurve).Curve as Line).Direction : XYZ.BasisX;
                XYZ v = wall is Wall ? XYZ.BasisZ : XYZ.BasisY;
                // For example, with wStep 2 and hStep 1 in a wall running along X at insert point
                // (0,0,5), the corners are (−1,0,4.5), (1,0,4.5), (1,0,5.5) and (−1,0,5.5).
                foreach (int[] c in new[] { new[] { -1, -1 }, new[] { 1, -1 }, new[] { 1, 1 }, new[] { -1, 1 } })
                    points.Add(insertPoint + u * (c[0] * wStep / 2) + v * (c[1] * hStep / 2));
                opening = CreateRevitOpening(uidoc, wall, elIdlist, points);
            }
            else if (Data.OpeningSelectionType == Data.OpeningType.HlsOpening || Data.LinkedWalls)
            {
                // If neither branch applies, opening stays null and null is returned.
                opening = CreateHlsOpening(uidoc, wallFloorRefList, elIdlist, level, insertPoint, wStep, hStep, thickness);
            }
            return opening;
        }
    }
}
