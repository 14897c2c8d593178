/*
 * Creates a Revit wall from user picks once the license check passes. Run reads settings from Data
 * and derives a centerline plus a thickness (dist1 + dist2) in one of two pick modes, then finds
 * the start and stop levels. It then reuses one Transaction object for up to three Start/Commit
 * rounds in a fixed order: create the wall with the default type, find or build a single-layer
 * wall type named after the thickness, then set the type, base, height and mark. GetNewWallMark
 * supplies the next numbered mark. The remaining static helpers cover ribbon lookup, selection,
 * outline curves and the status bar.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using VelvaTro_Utils;
using log4net;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace DalroMex
{
    [Transaction(TransactionMode.Manual), Journaling(JournalingMode.NoCommandData), Regeneration(RegenerationOption.Manual)]
    public class CreateWall : IExternalCommand
    {
        /// <summary>
        /// log4net logger used for every caught error, including aborted picks.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(CreateWall));
        /// <summary>
        /// Tolerance below which the Y of an arc endpoint vector is snapped to zero, so that the
        /// sign test before the angle treats a point lying on the X axis as having positive Y.
        /// </summary>
        private const double PRECISION = 1.0e-06;
        public static string testString;

        /// <summary>
        /// With an invalid license the user sees the license instructions and the command returns
        /// Cancelled before it touches the document.
        /// </summary>
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            if (!Manager.Instance.IsValidLicense(true))
            {
                Util.InfoMsg(Resources.VelvaTro.License, Resources.VelvaTro.LicenseInstructions);
                return Result.Cancelled;
            }

            return Run(commandData, ref message);
        }

        /// <summary>
        /// The command after the licence check.
        /// </summary>
        internal Result Run(ExternalCommandData commandData, ref string message)
        {
            UIApplication uiapp = commandData.Application;
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;

            // One Transaction object is started and committed several times in turn. Each catch
            // rolls back only the round that is open at that moment, so rounds already committed,
            // such as the new wall itself, stay in the document when a later round fails.
            using (Transaction t = new Transaction(doc))
            {
                try
                {
                    // When Data cannot gather its settings, Run returns Failed before any picking
                    // happens.
                    bool dataObtained = Data.ObtainData(commandData);
                    if (!dataObtained)
                    {
                        return Result.Failed;
                    }

                    Data.SyncWithDatabase(doc, App.ConfigDBFilePath);
                    // Stores the document's display unit for length in Data.Unit.
                    Data.Unit = doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;

                    Curve wallCurve = null;
                    double dist1 = 0, dist2 = 0;

                    PickElements pe = new PickElements();
                    if (Data.WallSelectionType == 0)
                    {
                        // Two Parallel Elements
                        Curve curve1, curve2;

                        // Any pick failure, including the user pressing Esc, is logged and ends
                        // the command as Cancelled.
                        try
                        {
                            curve1 = pe.PickOneElement(uidoc, Resources.VelvaTro.SelectFirstParallelElement);
                            curve2 = pe.PickOneElement(uidoc, Resources.VelvaTro.SelectSecondParallelElement);
                        }
                        catch (Exception e)
                        {
                            log.Error("Error: ", e);
                            return Result.Cancelled;
                        }

                        if (curve1.GetType() == curve2.GetType())
                        {
                            if (curve1.GetType() == typeof(Line))
                            {
                                // Builds an unbounded line through the midpoint of the two start
                                // points, running in curve1's direction, which places it halfway
                                // between two parallel lines. dist1 and dist2 are its distances to
                                // curve2's two ends, so their sum is the spacing between the
                                // lines. For example, lines at y = 0 and y = 0.5 ft give 0.25 +
                                // 0.25 = 0.5 ft.
                                Line middle = Line.CreateUnbound(curve1.GetEndPoint(0).Add(curve2.GetEndPoint(0)).Divide(2.0), curve1.GetEndPoint(1) - curve1.GetEndPoint(0));
                                dist1 = middle.Distance(curve2.GetEndPoint(0));
                                dist2 = middle.Distance(curve2.GetEndPoint(1));

                                // Projecting all four endpoints onto the middle line and keeping
                                // the smallest and largest parameters makes the centerline span
                                // the union of both lines. Parameters 0, 10, 2 and 12 sort to 0,
                                // 2, 10, 12, giving a wall from 0 to 12.
                                double[] parameter = new double[] {
                                middle.Project(curve1.GetEndPoint(0)).Parameter,
                                middle.Project(curve1.GetEndPoint(1)).Parameter,
                                middle.Project(curve2.GetEndPoint(0)).Parameter,
                                middle.Project(curve2.GetEndPoint(1)).Parameter,
                            };

                                Array.Sort(parameter);
                                XYZ start = middle.Evaluate(parameter[0], false);
                                XYZ end = middle.Evaluate(parameter[parameter.Length - 1], false);

                                wallCurve = Line.CreateBound(start, end);
                            }
                            else if (curve1.GetType() == typeof(Arc))
                            {
                                // Only arc1's center is used, so both arcs are treated as sharing
                                // one center. Each half-thickness is half the radial gap: with r1
                                // = 10 and arc2's start 11 from the center, dist1 = dist2 = 0.5,
                                // and the centerline radius at 278 is (11 + 10) / 2 = 10.5.
                                Arc arc1 = curve1 as Arc;
                                Arc arc2 = curve2 as Arc;
                                XYZ c = arc1.Center;
                                double dist = arc1.Center.DistanceTo(arc2.Center);
                                dist1 = dist2 = Math.Abs((c.DistanceTo(arc2.GetEndPoint(0)) - arc1.Radius) / 2);

                                // Each endpoint is taken relative to the center, and its angle is
                                // measured from the +X direction.
                                XYZ baseX = new XYZ(1.0, 0, 0);
                                XYZ arc1start = arc1.GetEndPoint(0) - c;
                                XYZ arc1end = arc1.GetEndPoint(1) - c;
                                XYZ arc2start = arc2.GetEndPoint(0) - c;
                                XYZ arc2end = arc2.GetEndPoint(1) - c;

                                // Without this snapping, a point at angle π with Y = -1e-12 would
                                // get the key -π instead of π.
                                if (Math.Abs(arc1start.Y) < PRECISION)
                                {
                                    arc1start = new XYZ(arc1start.X, 0, arc1start.Z);
                                }

                                if (Math.Abs(arc1end.Y) < PRECISION)
                                {
                                    arc1end = new XYZ(arc1end.X, 0, arc1end.Z);
                                }

                                if (Math.Abs(arc2start.Y) < PRECISION)
                                {
                                    arc2start = new XYZ(arc2start.X, 0, arc2start.Z);
                                }

                                if (Math.Abs(arc2end.Y) < PRECISION)
                                {
                                    arc2end = new XYZ(arc2end.X, 0, arc2end.Z);
                                }

                                // Keys are signed angles in the range (-π, π], rounded to eight
                                // decimals and kept in ascending order. The ContainsKey guards are
                                // needed because SortedList.Add throws on a duplicate key;
                                // endpoints shared by both arcs therefore appear only once.
                                SortedList<double, XYZ> angleYPointMap = new SortedList<double, XYZ>();
                                // AngleTo returns a value from 0 to π, so the angle is negated
                                // when Y is below zero; the point (0, -1, 0) gets the key -π/2.
                                double key = Math.Round(arc1start.Y < 0 ? -baseX.AngleTo(arc1start) : baseX.AngleTo(arc1start), 8);
                                if (!angleYPointMap.ContainsKey(key))
                                {
                                    angleYPointMap.Add(key, arc1start);
                                }

                                key = Math.Round(arc1end.Y < 0 ? -baseX.AngleTo(arc1end) : baseX.AngleTo(arc1end), 8);
                                if (!angleYPointMap.ContainsKey(key))
                                {
                                    angleYPointMap.Add(key, arc1end);
                                }

                                key = Math.Round(arc2start.Y < 0 ? -baseX.AngleTo(arc2start) : baseX.AngleTo(arc2start), 8);
                                if (!angleYPointMap.ContainsKey(key))
                                {
                                    angleYPointMap.Add(key, arc2start);
                                }

                                key = Math.Round(arc2end.Y < 0 ? -baseX.AngleTo(arc2end) : baseX.AngleTo(arc2end), 8);
                                if (!angleYPointMap.ContainsKey(key))
                                {
                                    angleYPointMap.Add(key, arc2end);
                                }

                                // By default the sweep runs from the smallest angle to the
                                // largest. If the smallest-angle point is neither arc's start, the
                                // arcs cross the ±π cut, so the sweep starts at the largest angle
                                // and ends at the smallest plus 2π. For arcs from 160° to -160°,
                                // that gives 160° to 200°.
                                double start = angleYPointMap.Keys.ToList().Min();
                                double end = angleYPointMap.Keys.ToList().Max();
                                if (!angleYPointMap[start].IsAlmostEqualTo(arc1start) && !angleYPointMap[start].IsAlmostEqualTo(arc2start))
                                {
                                    start = angleYPointMap.Keys.ToList().Max();
                                    end = angleYPointMap.Keys.ToList().Min();
                                    end += Math.PI * 2;
                                }

                                // The centerline arc lies in a horizontal plane through the
                                // center, at the mean of the two radii, with the start and end
                                // angles chosen above.
                                wallCurve = Arc.Create(Plane.CreateByNormalAndOrigin(new XYZ(0, 0, 1), c), (c.DistanceTo(arc2.GetEndPoint(0)) + arc1.Radius) / 2, start, end);
                            }
                        }
                    }
                    else if (Data.WallSelectionType == 1)
                    {
                        // Two Points and One Distance
                        XYZ startP, endP, distP;
                        try
                        {
                            startP = pe.PickOnePoint(uidoc, Resources.VelvaTro.SelectStartPoint);
                            endP = pe.PickOnePoint(uidoc, Resources.VelvaTro.SelectEndPoint);
                            distP = pe.PickOnePoint(uidoc, Resources.VelvaTro.SelectDistPoint);
                        }
                        catch (Exception e)
                        {
                            log.Error("Error: ", e);
                            return Result.Cancelled;
                        }
                        // The middle line runs parallel to the start-to-end direction, halfway
                        // between startP and distP. As a result, dist1 + dist2 equals distP's
                        // perpendicular distance from the start-to-end line. With S = (0,0), E =
                        // (10,0) and D = (3,1), the middle line is y = 0.5 and the thickness is 1,
                        // and the projections give a centerline from (0, 0.5) to (10, 0.5).
                        Line middle = Line.CreateUnbound(startP.Add(distP).Divide(2.0), startP - endP);
                        dist1 = dist2 = middle.Distance(distP);

                        double[] parameter = new double[] {
                        middle.Project(startP).Parameter,
                        middle.Project(endP).Parameter
                    };

                        Array.Sort(parameter);
                        XYZ start = middle.Evaluate(parameter[0], false);
                        XYZ end = middle.Evaluate(parameter[parameter.Length - 1], false);

                        wallCurve = Line.CreateBound(start, end);
                    }

                    FilteredElementCollector collector = new FilteredElementCollector(doc);
                    // Levels are sorted by descending elevation, so both levels default to the
                    // highest one when no name in Data.LevelList matches. With no levels at all,
                    // First throws and the outer catch returns Failed.
                    IOrderedEnumerable<Level> levels = collector.OfClass(typeof(Level)).Cast<Level>().OrderByDescending(l => l.Elevation);

                    Level startLevel = levels.First();
                    Level stopLevel = levels.First();

                    // Levels are matched by exact name, and a later entry with the same name
                    // overrides an earlier one.
                    foreach (LevelListItem lli in Data.LevelList)
                    {
                        if (lli.Name.Equals(Data.StartLevelName))
                        {
                            startLevel = doc.GetElement(lli.LevelId) as Level;
                        }

                        if (lli.Name.Equals(Data.StopLevelName))
                        {
                            stopLevel = doc.GetElement(lli.LevelId) as Level;
                        }
                    }

                    t.Start("Create Wall");

                    // The last argument marks the wall as non-structural. The wall gets the
                    // document's default type here and is committed before its final type exists.
                    Wall wall = Wall.Create(doc, wallCurve, startLevel.Id, false);

                    t.Commit();

                    if (wall is Wall)
                    {
                        // Internal lengths are in feet, and 304.8 converts them to millimetres. A
                        // thickness of 0.5 ft gives 152.4, which rounds to "152 mm". Math.Round
                        // uses banker's rounding by default, so 152.5 also becomes 152.
                        string newWallTypeName = string.Format("{0}Generisch - {1} mm", Data.InsideWall ? Data.InsideWallPrefix : Data.OutsideWallPrefix, Math.Round((dist1 + dist2) * 304.8, 0));
                        FilteredElementCollector collector1 = new FilteredElementCollector(doc);
                        int wtCount = collector1.OfClass(typeof(WallType)).Count(e => e.Name.Equals(newWallTypeName));

                        WallType wallType = null;

                        // An existing type with the same name is reused. Otherwise the first
                        // WallType found is duplicated under the new name, which cannot clash
                        // because of the count check, and given a single substrate layer of the
                        // picked thickness in Data.Material.
                        if (wtCount > 0)
                        {
                            FilteredElementCollector collector2 = new FilteredElementCollector(doc);
                            wallType = collector2.OfClass(typeof(WallType)).First(e => e.Name.Equals(newWallTypeName)) as WallType;
                        }
                        else
                        {
                            try
                            {
                                t.Start("set compoundStructure");

                                FilteredElementCollector collector2 = new FilteredElementCollector(doc);
                                wallType = (collector2.OfClass(typeof(WallType)).First() as WallType).Duplicate(newWallTypeName) as WallType;
                                CompoundStructure cpd = CompoundStructure.CreateSimpleCompoundStructure(new List<CompoundStructureLayer>() {
                                new CompoundStructureLayer(dist1 + dist2, MaterialFunctionAssignment.Substrate, Data.Material.Id)
                                });
                                cpd.IsValid(doc, out IDictionary<int, CompoundStructureError> failingLayers, out IDictionary<int, int> failingLayerPairs);
                                wallType.SetCompoundStructure(cpd);

                                t.Commit();
                            }
                            catch (Exception e)
                            {
                                log.Error("Error: ", e);
                                // Only this round is rolled back, so the wall created earlier
                                // stays with its default type, and Failed is returned without
                                // setting message.
                                if (t.HasStarted())
                                {
                                    t.RollBack();
                                }

                                return Result.Failed;
                            }
                        }

                        // The base constraint is set to startLevel only when the wall exposes that
                        // parameter.
                        Parameter baseLevelUI = wall.get_Parameter(BuiltInParameter.WALL_BASE_CONSTRAINT);

                        t.Start("set wall parameter");

                        wall.WallType = wallType;
                        if (baseLevelUI != null) { wall.get_Parameter(BuiltInParameter.WALL_BASE_CONSTRAINT).Set(startLevel.Id); }

                        // A nonzero height on a single level becomes an unconnected height, and a
                        // negative height is ignored. Across two levels it becomes a top offset
                        // above the stop level. A zero height across two levels attaches the wall
                        // top to the stop level.
                        if (!Util.IsZero(Math.Abs(Data.WallHeight)))
                        {
                            if (startLevel.Id == stopLevel.Id)
                            {
                                if (Data.WallHeight > 0)
                                {
                                    wall.get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM).Set(Data.WallHeight);
                                }
                            }
                            else
                            {
                                wall.get_Parameter(BuiltInParameter.WALL_HEIGHT_TYPE).Set(stopLevel.Id);
                                wall.get_Parameter(BuiltInParameter.WALL_TOP_OFFSET).Set(Data.WallHeight);
                            }
                        }
                        else if (startLevel.Id != stopLevel.Id)
                        {
                            wall.get_Parameter(BuiltInParameter.WALL_HEIGHT_TYPE).Set(stopLevel.Id);
                        }

                        // The mark must be computed inside the open transaction, before the final
                        // commit, so that it is saved together with the type and height.
                        string res = GetNewWallMark(uiapp);
                        wall.get_Parameter(BuiltInParameter.ALL_MODEL_MARK).Set(res);

                        t.Commit();
                    }
                }
                catch (Exception e)
                {
                    log.Error("Error: ", e);
                    if (t.HasStarted())
                    {
                        t.RollBack();
                    }

                    message = e.Message;
                    return Result.Failed;
                }

                return Result.Succeeded;
            }
        }

        /// <summary>
        /// Reads the current item text of the "WallTypeSelector" radio group on the first ribbon
        /// panel and returns the first WallType whose name begins with that text, or null if none
        /// does. The InvalidCastException is thrown both when the item is missing and when it is
        /// not a RadioButtonGroup, because the as-cast gives null in both cases.
        /// </summary>
        protected static WallType GetNewWallType(UIApplication app)
        {
            RadioButtonGroup rbg = GetRibbonItemByName(app.GetRibbonPanels()[0], "WallTypeSelector") as RadioButtonGroup;
            if (rbg == null)
            {
                throw new InvalidCastException("Cannot get Wall Type selector!");
            }

            string selectedWallType = rbg.Current.ItemText;
            WallType result = null;

            using (FilteredElementCollector collector = new FilteredElementCollector(app.ActiveUIDocument.Document))
            {
                foreach (Element a in collector.OfClass(typeof(WallType)).ToElements())
                {
                    WallType wType = a as WallType;
                    if (wType.Name.StartsWith(selectedWallType))
                    {
                        result = wType;
                        break;
                    }
                }

                return result;
            }
        }

        /// <summary>
        /// Returns every level in the order the collector yields them, unlike Run, which sorts
        /// levels by elevation.
        /// </summary>
        protected static List<Level> GetNewWallLevel(UIApplication uiapp)
        {
            using (FilteredElementCollector collector = new FilteredElementCollector(uiapp.ActiveUIDocument.Document))
            {
                IEnumerable<Level> levelSort = collector.OfClass(typeof(Level)).ToElements().Cast<Level>();
                List<Level> levelSortList = new List<Level>();
                foreach (Level l in levelSort)
                {
                    levelSortList.Add(l);
                }
                return levelSortList;
            }
        }

        /// <summary>
        /// Scans the Mark of every wall and reads the text after the last underscore as a number
        /// when the mark has the CAX_autoWall_ prefix. Suffixes that are not numbers are skipped by
        /// the empty catch. The result is one above the highest number found, so gaps are never
        /// refilled: marks 3, 7 and x give CAX_autoWall_8, and no marks give CAX_autoWall_1.
        /// </summary>
        protected static string GetNewWallMark(UIApplication app)
        {
            int maxCount = 0;

            using (FilteredElementCollector collector = new FilteredElementCollector(app.ActiveUIDocument.Document))
            {
                foreach (Element a in collector.OfClass(typeof(Wall)).ToElements())
                {
                    Parameter param = (a as Wall).get_Parameter(BuiltInParameter.ALL_MODEL_MARK);
                    string mark = param.AsString();
                    if (mark != null && mark.StartsWith("CAX_autoWall_") && mark.Contains("_"))
                    {
                        string[] sa = mark.Split(new char[] { '_' });
                        if (sa.Length >= 2)
                        {
                            try
                            {
                                int count = Convert.ToInt32(sa[sa.Length - 1]);

                                if (count > maxCount)
                                {
                                    maxCount = count;
                                }
                            }
                            catch (Exception) { }
                        }
                    }
                }

                return "CAX_autoWall_" + (maxCount + 1);
            }
        }

        /// <summary>
        /// Builds a closed loop: the base line, up at the end point to the absolute Z of height,
        /// across the top, and back down at the start. The height must differ from the Z of both
        /// points, or Line.CreateBound throws on a zero-length segment. For example, (0,0,0),
        /// (10,0,0) and a height of 3 give a 10 by 3 rectangle.
        /// </summary>
        protected static CurveArray GetRectangleWallShape(Autodesk.Revit.Creation.Application ac, XYZ startPoint, XYZ endPoint, double height)
        {
            CurveArray curvWall = ac.NewCurveArray();
            curvWall.Append(Line.CreateBound(startPoint, endPoint));
            curvWall.Append(Line.CreateBound(endPoint, new XYZ(endPoint.X, endPoint.Y, height)));
            curvWall.Append(Line.CreateBound(new XYZ(endPoint.X, endPoint.Y, height), new XYZ(startPoint.X, startPoint.Y, height)));
            curvWall.Append(Line.CreateBound(new XYZ(startPoint.X, startPoint.Y, height), startPoint));
            return curvWall;
        }

        protected static CurveArray GetSquareWallShape(Autodesk.Revit.Creation.Application creApp)
        {
            CurveArray curvWall = creApp.NewCurveArray();
            return curvWall;
        }

        protected static CurveArray GetCircleWallShape(Autodesk.Revit.Creation.Application creApp)
        {
            CurveArray curvWall = creApp.NewCurveArray();
            return curvWall;
        }

        protected static CurveArray GetTriangleWallShape(Autodesk.Revit.Creation.Application creApp)
        {
            CurveArray curvWall = creApp.NewCurveArray();
            return curvWall;
        }

        /// <summary>
        /// Compares against the item's Name exactly and case-sensitively; returns the first match,
        /// or null when no item matches.
        /// </summary>
        public static RibbonItem GetRibbonItemByName(RibbonPanel panelRibbon, string itemName)
        {
            foreach (RibbonItem ribItem in panelRibbon.GetItems())
            {
                if (itemName == ribItem.Name)
                {
                    return ribItem;
                }
            }

            return null;
        }

        /// <summary>
        /// Has the user pick a point on an element and returns the geometry object under that
        /// point. On Esc the method returns Cancelled and geoObj stays null.
        /// </summary>
        private static Result GetSingleSelectedElement(UIDocument uidoc, out GeometryObject geoObj)
        {
            Document doc = uidoc.Document;
            geoObj = null;
            Selection sel = uidoc.Selection;

            try
            {
                Reference r = sel.PickObject(ObjectType.PointOnElement, "Please pick an element");
                Element e = doc.GetElement(r);
                geoObj = e.GetGeometryObjectFromReference(r);
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }

        [DllImport("user32.dll", EntryPoint = "SetWindowText", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern int SetWindowText(IntPtr hWnd, string lpString);

        [DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);

        /// <summary>
        /// FindWindowEx searches only the direct children of mainWindow for the first window of the
        /// standard status bar class. When none is found, the method does nothing.
        /// </summary>
        public static void SetStatusText(IntPtr mainWindow, string text)
        {
            IntPtr hRevitProg = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);
            if (hRevitProg != IntPtr.Zero)
            {
                SetWindowText(hRevitProg, text);
            }
        }
    }
}
