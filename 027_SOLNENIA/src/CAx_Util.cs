/*
 * Static Revit helpers for MEP and geometry work: picking a union fitting for each MEP curve type,
 * listing elements that intersect a given one, splitting a pipe around a fitting's connectors,
 * building sketch planes that contain a line or curve, vector math for normals and line or plane
 * intersections, collecting categories, formatting unit options, and resolving picks through link
 * instances. Most methods stand alone and share no state beyond the Eps constant. The sketch-plane
 * builders call GetCurveNormal and NormalOfPolygon, the Line overload of
 * CalculateLineLineIntersection forwards to the point overload, and GetLevel calls
 * GetWallOrCeilingElement. Methods that create or change elements need an open transaction on the
 * document.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using VelvaTro_Utils;

namespace SOLNENIA
{
    public static class CAx_Util
    {
        /// <summary>
        /// Tolerance for the IsAlmostEqualTo direction checks in InsertGap; the other geometry
        /// helpers use the Util tolerances instead.
        /// </summary>
        private const double Eps = 0.0001;
        /// <summary>
        /// Casts the array from Enum.GetValues to T[]; T must be an enum type, otherwise
        /// Enum.GetValues throws ArgumentException.
        /// </summary>
        static public IReadOnlyList<T> GetValues<T>()
        {
            return (T[])Enum.GetValues(typeof(T));
        }

        /// <summary>
        ///get all MEPCurveType that can place with pipes
        /// </summary>
        /// <param name="doc">本文件</param>
        /// <returns>key:MEPCurveType value:MEPPart</returns>
        public static Dictionary<ElementId, FamilySymbol> getRoutingElements(Autodesk.Revit.DB.Document doc)
        {
            // Each MEP curve type id maps to at most one family symbol; types that yield no symbol
            // are left out of the result.
            Dictionary<ElementId, FamilySymbol> r = new Dictionary<ElementId, FamilySymbol>();  //定义布管参考
            FilteredElementCollector collector = new FilteredElementCollector(doc);  //创建收集器
            collector.OfClass(typeof(MEPCurveType));  //过滤出机械管道类型
            foreach (MEPCurveType mct in collector.ToElements().Cast<MEPCurveType>())  //遍历过滤出的机械管道类型
            {
                RoutingPreferenceManager rpm = mct.RoutingPreferenceManager;  //获得布线首选项管理器
                // Curve types with a routing preference manager use its Union rules; those without
                // one fall back to the "Verbindung" parameter in the else branch.
                if (rpm != null)  //如果首选项管理器不为空
                {
                    int n = rpm.GetNumberOfRules(RoutingPreferenceRuleGroupType.Unions);  //获得首选项管理器的接头规则数
                    // With zero Union rules the loop body never runs and the type gets no entry
                    // from this branch.
                    for (int i = 0; i != n; i++)  //遍历规则
                    {
                        RoutingPreferenceRule rule = rpm.GetRule(RoutingPreferenceRuleGroupType.Unions, i);  //获得i对应的布线首选项
                        Element e = doc.GetElement(rule.MEPPartId);  //根据机电部分信息获得元素
                        // The exact-type comparison rejects elements whose runtime type only
                        // derives from FamilySymbol, as well as part ids that resolve to no
                        // element.
                        if (e != null && typeof(FamilySymbol) == e.GetType())  //判断该元素与族类型是否相符合
                        {
                            FamilySymbol fs = e as FamilySymbol;
                            Family fs_f = fs.Family;
                            // The first matching Union rule wins; symbols from later rules of the
                            // same curve type are skipped.
                            if (!r.ContainsKey(mct.Id))  //如果不在参考中
                            {
                                r.Add(mct.Id, fs);  //将查找到的与机电部分序列对应的参考值添加到参考中
                            }
                        }
                    }
                }
                else  //最佳连接计算
                {
                    Parameter p = mct.LookupParameter("Verbindung");
                    if (p != null)
                    {
                        // Only the text before the first colon is used, trimmed, as the family
                        // name; a value such as "Union : Standard" yields the name "Union".
                        string[] words = p.AsValueString().Split(':');  //将找到的族的类型名称通过冒号分离，为了后期使用
                        IEnumerable<Family> fs = new FilteredElementCollector(doc).OfClass(typeof(Family)).Cast<Family>().Where(f => f.Name == words[0].Trim());  //找到族类型与trim后选择出来的数据相同的族
                        if (fs.Count() != 0)  //如果找到的族类型的数量不为0
                        {
                            // Only the first family with that name is used, and the loop below
                            // takes its first symbol and stops; the plain Add cannot hit a
                            // duplicate key because each curve type reaches this branch once.
                            var filter = new FamilySymbolFilter(fs.First().Id);  //同样的filter按照族类型名称寻找过滤器
                            FilteredElementCollector elements2 = new FilteredElementCollector(doc);
                            elements2.WherePasses(filter);  //过滤出整个doc中与filter类似的族元素
                            foreach (FamilySymbol i in elements2)  //获得整个doc中与filter类似的族元素
                            {
                                r.Add(mct.Id, i);  //set from opposite element to pipe
                                break;
                            }
                        }
                    }
                }
            }
            return r;
        }
       
        /// <summary>
        /// 执行元素检测
        /// </summary>
        /// <param name="document">本文件</param>
        /// <param name="element">创建好的元素</param>
        /// <param name="type">已经存在的元素类型（类别）</param>
        /// <returns></returns>
        public static List<ElementId> ExecuteElementCheck(Document document , Element element , Type type = null)
        {
            // Create the element filter for test the current element.
            FilteredElementCollector collector = new FilteredElementCollector(document);  //创建收集器
            // The false flag keeps the filter uninverted, so it passes elements whose geometry
            // intersects the given element.
            ElementIntersectsElementFilter eieFilter = new ElementIntersectsElementFilter(element , false);  //实例化交叉过滤器

            if (type != null)  //如果元素的类型不为空
            {
                // When a type is given, the AND filter keeps only intersecting elements that are
                // also of that class.
                ElementClassFilter elementClassFilter = new ElementClassFilter(type);  //创建构件类过滤器，根据构件类型来收集
                LogicalAndFilter elementClassAndIntersectFilter = new LogicalAndFilter(eieFilter , elementClassFilter);  //使用构建的构件类过滤器与构件类型、当前构件元素过滤器、并且随后构件类型布尔值判断过滤器
                collector.WherePasses(elementClassAndIntersectFilter);  //通过上述所建立的过滤器
            }
            else
            {
                collector.WherePasses(eieFilter);
            }

            // Execute the filter
            List<ElementId> excludedIds = new List<ElementId>();  //定义构件元素数组
            excludedIds.Add(element.Id);  //添加默认元素id
            // The checked element is excluded so it never appears in its own result.
            collector.Excluding(excludedIds);  //排除该元素
            List<ElementId> resultIds = new List<ElementId>();  //定义结果元素数组
            // Enumerating the collector runs the filters; the returned list is empty when nothing
            // intersects.
            foreach (Element e in collector)
            {
                resultIds.Add(e.Id);  //添加元素
            }
            return resultIds;
        }
        /// <summary>
        /// Splits nearestPipe around a fitting. Each pipe end is paired with the fitting connector
        /// in ncConnectors that has the same BasisZ. The pipe is reshaped along a line from the
        /// first fitting connector to its first end and then moved. A copy is reshaped along a line
        /// from the second fitting connector to the second end. Finally the fitting and the pipes
        /// formerly joined to the old ends are reconnected.
        /// </summary>
        public static void InsertGap(Document doc, MEPCurve nearestPipe, List<Connector> ncConnectors)
        {
            try
            {
                List<Connector> pipeConnectors = null;
                // Only End connectors count; if the pipe does not have exactly two, nothing is
                // changed.
                pipeConnectors = nearestPipe.ConnectorManager.Connectors.Cast<Connector>()
                    .Where(c => c.ConnectorType == ConnectorType.End).ToList();  //找到管道所有的端口，不包括族的端口
                //找到管道的A,B口边接的多余管
                if (pipeConnectors.Count == 2)
                {
                    List<Tuple<Connector, Connector, Connector>> firstPipes = new List<Tuple<Connector, Connector, Connector>>();
                    for (int j = 0; j < pipeConnectors.Count; j++)  //获得连接的管道端口数量
                    {
                        Connector pipeConn = pipeConnectors[j];  //获得管道端口
                        // Neighbours are End connectors of other elements joined to this pipe end.
                        List<Connector> nextConnManagerList = pipeConn.AllRefs.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End && c.Owner.Id != pipeConn.Owner.Id).ToList();  //找到管道端口所有可以连接的端口,不包括管道自身
                        Connector ncPipeConnector = null;
                        // The fitting connector whose BasisZ matches this pipe end's BasisZ within
                        // Eps is paired with it. If none matches it stays null, and the later read
                        // of its Origin throws, which the catch logs and rethrows.
                        foreach (Connector ncc in ncConnectors)  //遍历族连接端口，将族连接端口的方向与管道连接端口的方向相比较
                        {
                            if (ncc.CoordinateSystem.BasisZ.IsAlmostEqualTo(pipeConn.CoordinateSystem.BasisZ, Eps))
                            {
                                ncPipeConnector = ncc;
                                break;
                            }
                        }
                        // A single neighbour is disconnected now and kept as Item3 for
                        // reconnecting later. With none or several, Item3 is null and those links
                        // are left untouched.
                        if (nextConnManagerList.Count == 1)  //如果可以连接端口集合的数量为1
                        {
                            pipeConnectors[j].DisconnectFrom(nextConnManagerList[0]);  //将该管道j端口定义为pipeConnector的j端口，并将j端口从nextConnManagerList中断开
                            firstPipes.Add(new Tuple<Connector, Connector, Connector>(ncPipeConnector, pipeConn, nextConnManagerList[0]));  //管道可以直接连接到族上
                        }
                        else
                        {
                            firstPipes.Add(new Tuple<Connector, Connector, Connector>(ncPipeConnector, pipeConn, null));
                        }
                    }

                    //create new pipes
                    //copy nearest pipe
                    var nearestOrgLC = nearestPipe.Location as LocationCurve;
                    // Each new line joins a fitting connector to the paired pipe end and is
                    // reversed when needed so it runs in the pipe's original direction.
                    var line0 = Line.CreateBound(firstPipes[0].Item1.Origin, firstPipes[0].Item2.Origin);  //从第一根管道开始

                    if (!line0.Direction.IsAlmostEqualTo((nearestOrgLC.Curve as Line).Direction, Eps))
                    {
                        line0 = line0.CreateReversed() as Line;
                    }
                    var line1 = Line.CreateBound(firstPipes[1].Item1.Origin, firstPipes[1].Item2.Origin);

                    if (!line1.Direction.IsAlmostEqualTo((nearestOrgLC.Curve as Line).Direction, Eps))
                    {
                        line1 = line1.CreateReversed() as Line;
                    }
                    // The first pipe end's position is read before the curve changes, because
                    // moveVector below is measured from it.
                    var oLocation = firstPipes[0].Item2.Origin;

                    // Assigning the curve reshapes the existing pipe in place. The move that
                    // follows shifts it by the vector from the second pipe end to the first
                    // fitting connector, as read at that moment.
                    nearestOrgLC.Curve = line0;
                    ElementTransformUtils.MoveElement(doc, firstPipes[0].Item2.Owner.Id, firstPipes[0].Item1.Origin - firstPipes[1].Item2.Origin);
                   
                    // After the move, the pipe's second end is joined to the first fitting
                    // connector, and the neighbour detached from its first end, if any, is
                    // reattached.
                    firstPipes[1].Item2.ConnectTo(firstPipes[0].Item1);
                    if (firstPipes[0].Item3 != null)
                        firstPipes[0].Item3.ConnectTo(firstPipes[0].Item2);
                    var moveVector = firstPipes[1].Item2.Origin - oLocation;
                    //create new copy pipe
                    var newIds = ElementTransformUtils.CopyElement(doc, nearestPipe.Id, moveVector);
                    var newPipe = doc.GetElement(newIds.First()) as MEPCurve;
                    nearestOrgLC = newPipe.Location as LocationCurve;
                    nearestOrgLC.Curve = line1;

                    var newPipeConnectors = newPipe.ConnectorManager.Connectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList();
                    foreach (var pipeCon in newPipeConnectors)
                    {
                        // An end of the copy that faces opposite the second fitting connector is
                        // joined to that connector; each other end goes to the old second end's
                        // neighbour, when there was one.
                        if (pipeCon.CoordinateSystem.BasisZ.IsAlmostEqualTo(firstPipes[1].Item1.CoordinateSystem.BasisZ.Negate(), Eps))
                        {
                            firstPipes[1].Item1.ConnectTo(pipeCon);
                        }
                        else if(firstPipes[1].Item3 != null)
                        {
                            firstPipes[1].Item3.ConnectTo(pipeCon);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged with a timestamp, the message and an indented stack trace,
                // then rethrown so the caller still sees them.
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));  //计算
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                throw;
            }

        }
        /// <summary>
        /// Builds a sketch plane through the line's start point with a normal perpendicular to the
        /// line, so the plane contains the line.
        /// </summary>
        public static SketchPlane NewSketchPlanePassLine(Document doc, Line line)
        {
            XYZ origin = line.GetEndPoint(0);
            XYZ p0 = line.GetEndPoint(1);
            XYZ dir = line.Direction;

            Plane pl = null;
            // Both upward (+Z) and downward (-Z) vertical lines are caught here.
            if (dir.IsAlmostEqualTo(XYZ.BasisZ) || dir.IsAlmostEqualTo(XYZ.BasisZ.Negate()))
            {
                // A vertical direction crossed with Z would be zero, so X is used instead;
                // direction (0,0,1) gives normal (0,1,0).
                pl = Plane.CreateByNormalAndOrigin(dir.CrossProduct(XYZ.BasisX), origin);
            }
            else
            {
                // Any other direction gives a horizontal normal; direction (1,0,0) gives (0,-1,0),
                // a vertical plane through the line.
                pl = Plane.CreateByNormalAndOrigin(dir.CrossProduct(XYZ.BasisZ), origin);
            }

            return SketchPlane.Create(doc, pl);
        }

        public static SketchPlane NewSketchPlaneContainCurve(Document doc, Curve curve)
        {
            XYZ origin = XYZ.Zero;
            XYZ norm = XYZ.Zero;

            // A bound curve takes its start point and the normal from GetCurveNormal. An unbound
            // arc takes its center and the polygon normal of its tessellated points. Any other
            // unbound curve leaves both origin and normal at zero.
            if (curve.IsBound)
            {
                origin = curve.GetEndPoint(0);
                norm = GetCurveNormal(curve);
            }
            else
            {
                if (curve is Arc arc)
                {
                    IList<XYZ> points = curve.Tessellate();
                    origin = arc.Center;
                    norm = NormalOfPolygon(points);
                }
            }
            Plane pl = Plane.CreateByNormalAndOrigin(norm, origin);

            return SketchPlane.Create(doc, pl);
        }
        /// <summary>
        /// 获取线的法向量
        /// </summary>
        /// <param name="curve"></param>
        /// <returns></returns>
        public static XYZ GetCurveNormal(Curve curve)
        {
            // The chord from the first to the last tessellated point is crossed with the first
            // intermediate point that lies off the chord, giving a unit normal to the curve's
            // plane.
            IList<XYZ> curvePts = curve.Tessellate();
            int num = curvePts.Count;
            XYZ ptAtStart = curvePts[0];
            XYZ vAtEnd = curvePts[num - 1] - ptAtStart;

            if (!(2 == num))
            {
                XYZ norm = null;
                int i = 0;
                // Starting from index 1, the loop stops at the first non-collinear point; if every
                // point lies on the chord, the last zero-length cross product is returned without
                // normalizing.
                while (++i < num - 1)
                {
                    XYZ v = curvePts[i] - ptAtStart;
                    norm = vAtEnd.CrossProduct(v);
                    if (!norm.IsZeroLength())
                    {
                        return norm.Normalize();
                    }
                }
                return norm;
            }
            else
            {
                XYZ vNorm;
                // Two points mean a straight segment. A chord with a horizontal part (X plus Y
                // magnitude above Util.TolPointOnPlane) is crossed with Z, and a vertical chord
                // with Y; chord (0,0,5) gives (-5,0,0), normalized to (-1,0,0).
                if ((Math.Abs(vAtEnd.X) + Math.Abs(vAtEnd.Y)) > Util.TolPointOnPlane)
                {
                    vNorm = XYZ.BasisZ;
                }
                else
                {
                    vNorm = XYZ.BasisY;
                }

                return vAtEnd.CrossProduct(vNorm).Normalize();
            }
        }

        /// <summary>
        /// Newell-style normal summed over every edge, with the last point wrapping to the first.
        /// The result is not normalized, and its length is twice the polygon's area. With these
        /// signs, the counterclockwise unit square (0,0,0),(1,0,0),(1,1,0),(0,1,0) seen from +Z
        /// gives (0,0,-2).
        /// </summary>
        public static XYZ NormalOfPolygon(IList<XYZ> pts)
        {
            double x = 0.0;
            double y = 0.0;
            double z = 0.0;

            int i = 0;
            int j = 1;

            while (i < pts.Count)
            {
                // j runs one ahead of i and resets to 0 on the last edge so the polygon closes.
                if(j == pts.Count)
                {
                    j = 0;
                }
                XYZ pointI = pts[i];
                XYZ pointJ = pts[j];

                x += (pointI.Z + pointJ.Z) * (pointJ.Y - pointI.Y);
                y += (pointI.X + pointJ.X) * (pointJ.Z - pointI.Z);
                z += (pointI.Y + pointJ.Y) * (pointJ.X - pointI.X);

                i++;
                j++;
            }

            return new XYZ(x, y, z);
        }

        /// <summary>
        /// Feeds each line's two endpoints to the point overload; that call overwrites the zero
        /// assignments above.
        /// </summary>
        public static bool CalculateLineLineIntersection(Line l1, Line l2, out XYZ resultSegmentPoint1, out XYZ resultSegmentPoint2)
        {
            resultSegmentPoint1 = XYZ.Zero;
            resultSegmentPoint2 = XYZ.Zero;

            return CalculateLineLineIntersection(l1.GetEndPoint(0), l1.GetEndPoint(1), l2.GetEndPoint(0), l2.GetEndPoint(1),
                out resultSegmentPoint1, out resultSegmentPoint2);
        }

        /// <summary>
        /// Treats p0 to p1 as a segment, so an intersection is returned only when it lies between
        /// them.
        /// </summary>
        public static XYZ IntersectPlaneLine2Points(XYZ pointOnPlane, Plane plane, XYZ p0, XYZ p1)
        {
            XYZ lineDir = p1 - p0;
            return IntersectPlaneLinePointDirection(pointOnPlane, plane, p0, lineDir, true);
        }

        /// <summary>
        /// Solves t = n·(pointOnPlane − p0) / n·lineDir, using pointOnPlane rather than the plane's
        /// origin. Null comes back when the line is parallel to the plane, when t is negative, or,
        /// with betweenPoints, when t exceeds 1. For the plane z = 0 with p0 (0,0,2) and direction
        /// (0,0,-4), t is 0.5 and the result is the origin.
        /// </summary>
        public static XYZ IntersectPlaneLinePointDirection(XYZ pointOnPlane, Plane plane, XYZ p0, XYZ lineDir, bool betweenPoints)
        {
            XYZ iinterP = null;
            if (!Util.IsZero(plane.Normal.DotProduct(lineDir)))
            {
                double fValue = plane.Normal.DotProduct(pointOnPlane - p0) / plane.Normal.DotProduct(lineDir);
                if (fValue >= 0)
                {
                    if (betweenPoints)
                    {
                        if (fValue <= 1)
                        {
                            iinterP = p0 + lineDir * fValue;
                        }
                    }
                    else
                    {
                        iinterP = p0 + lineDir * fValue;
                    }
                }
            }

            return iinterP;
        }

        public static bool CalculateLineLineIntersection(XYZ line1Point1, XYZ line1Point2, XYZ line2Point1, XYZ line2Point2, out XYZ resultSegmentPoint1, out XYZ resultSegmentPoint2)
        {
            resultSegmentPoint1 = XYZ.Zero;
            resultSegmentPoint2 = XYZ.Zero;

            XYZ p1 = line1Point1;
            XYZ p2 = line1Point2;
            XYZ p3 = line2Point1;
            XYZ p4 = line2Point2;

            XYZ p13 = p1 - p3;
            XYZ p43 = p4 - p3;

            if (p43.GetLength() < Util.Eps)
            {
                return false;
            }

            XYZ p21 = p2 - p1;
            if (p21.GetLength() < Util.Eps)
            {
                return false;
            }

            double d1343 = p13.X * (double)p43.X + (double)p13.Y * p43.Y + (double)p13.Z * p43.Z;
            double d4321 = p43.X * (double)p21.X + (double)p43.Y * p21.Y + (double)p43.Z * p21.Z;
            double d1321 = p13.X * (double)p21.X + (double)p13.Y * p21.Y + (double)p13.Z * p21.Z;
            double d4343 = p43.X * (double)p43.X + (double)p43.Y * p43.Y + (double)p43.Z * p43.Z;
            double d2121 = p21.X * (double)p21.X + (double)p21.Y * p21.Y + (double)p21.Z * p21.Z;

            // The denominator is |p21|²·|p43|² − (p43·p21)², which nears zero only for parallel
            // directions.
            double denom = d2121 * d4343 - d4321 * d4321;
            if (Math.Abs(denom) < Util.Eps)
            {
                return false;
            }
            double numer = d1343 * d4321 - d1321 * d4343;

            double mua = numer / denom;
            double mub = (d1343 + d4321 * mua) / d4343;

            // Coordinates are kept in double precision.
            resultSegmentPoint1 = new XYZ(
                (p1.X + mua * p21.X),
                (p1.Y + mua * p21.Y),
                (p1.Z + mua * p21.Z));
            resultSegmentPoint2 = new XYZ(
                (p3.X + mub * p43.X),
                (p3.Y + mub * p43.Y),
                (p3.Z + mub * p43.Z));

            return true;
        }
        /// <summary>
        /// 获取文件中所有类别
        /// </summary>
        /// <param name="doc">本文件</param>
        /// <returns></returns>
        public static Dictionary<string , Category> GetAllCategories(Document doc)
        {
            return GetAllCategories(new List<Document> { doc });  //获取doc的所有类型
        }

        /// <summary>
        /// Get all categories
        /// </summary>
        /// <param name="allDocuments">所有文件</param>
        /// <returns></returns>
        public static Dictionary<string , Category> GetAllCategories(List<Document> allDocuments)
        {
            Dictionary<string , Category> allCategories = new Dictionary<string , Category>();
            try
            {
                // Only non-type, view-independent elements are scanned. Categories are keyed by
                // name and the first one seen wins, so with several documents the earlier
                // document's category object is kept.
                foreach(Document doc in allDocuments)
                foreach(Element e in new FilteredElementCollector(doc).WhereElementIsNotElementType().WhereElementIsViewIndependent())
                {
                    if(e.Category != null && !allCategories.ContainsKey(e.Category.Name))
                    {
                        allCategories.Add(e.Category.Name, e.Category);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged as in InsertGap but not rethrown, so the caller gets whatever
                // categories were collected before the failure.
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));  //计算
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }

            return allCategories;
        }

        /// <summary>
        /// print out revit unit information
        /// </summary>
        /// <param name="ut"></param>
        /// <param name="obj"></param>
        /// <param name="indent"></param>
        /// <returns></returns>
        public static string PrintOutRevitUnitInfo(UnitType ut , FormatOptions obj , string indent)
        {
            // Builds one line per item, each prefixed by indent and ended by Environment.NewLine:
            // a header with the unit type's label and enum value, then tab-indented format
            // settings. Options this format cannot have print "n/a", and a UST_NONE symbol prints
            // an empty label before the enum value.
            return string.Format(indent + "{0} ({1}):" + Environment.NewLine , LabelUtils.GetLabelFor(ut) , ut) +
            string.Format(indent + "\tAccuracy: {0}" + Environment.NewLine , obj.Accuracy) +
            string.Format(indent + "\tUnit display: {0} ({1})" + Environment.NewLine , LabelUtils.GetLabelFor(obj.DisplayUnits) , obj.DisplayUnits) +
            string.Format(indent + "\tUnit symbol: {0}" + Environment.NewLine ,
                (obj.CanHaveUnitSymbol() ?
                string.Format("{0} ({1})" , (obj.UnitSymbol == UnitSymbolType.UST_NONE ? "" : LabelUtils.GetLabelFor(obj.UnitSymbol)) , obj.UnitSymbol) :
                "n/a")) +
            string.Format(indent + "\tUse default: {0}" + Environment.NewLine , obj.UseDefault) +
            string.Format(indent + "\tUse digit grouping: {0}" + Environment.NewLine , obj.UseDigitGrouping) +
            string.Format(indent + "\tUse plus prefix: {0}" + Environment.NewLine , (obj.CanUsePlusPrefix() ? obj.UsePlusPrefix.ToString() : "n/a")) +
            string.Format(indent + "\tSuppress spaces: {0}" + Environment.NewLine , (obj.CanSuppressSpaces() ? obj.SuppressSpaces.ToString() : "n/a")) +
            string.Format(indent + "\tSuppress leading zeros: {0}" + Environment.NewLine , (obj.CanSuppressLeadingZeros() ? obj.SuppressLeadingZeros.ToString() : "n/a")) +
            string.Format(indent + "\tSuppress trailing zeros: {0}" + Environment.NewLine , (obj.CanSuppressTrailingZeros() ? obj.SuppressTrailingZeros.ToString() : "n/a"));

        }
        /// <summary>
        /// The wall or ceiling that a pick refers to, in the host model or, through its link
        /// instance, in a linked model; transform maps the element's model into the host's.
        /// </summary>
        public static void GetWallOrCeilingElement(UIDocument uidoc, Reference reference, out Transform transform, out Element element)
        {
            // The defaults cover a host element: identity transform and the element the reference
            // points to. Only when that element is a link instance and the reference carries a
            // linked id are both replaced by the link's total transform and the element from the
            // link document. No category check is made.
            transform = Transform.Identity;
            element = uidoc.Document.GetElement(reference);
            if (element is RevitLinkInstance link && reference.LinkedElementId != ElementId.InvalidElementId)
            {
                transform = link.GetTotalTransform();
                element = link.GetLinkDocument().GetElement(reference.LinkedElementId);
            }
        }

        /// <summary>
        /// The level of the picked wall or ceiling; for a linked one the host's level of the same
        /// name.
        /// </summary>
        public static Level GetLevel(UIDocument uidoc, Reference reference)
        {
            GetWallOrCeilingElement(uidoc, reference, out Transform transform, out Element element);
            // The level is looked up in the element's own document; if that lookup gives no Level,
            // null is returned.
            Level level = element.Document.GetElement(element.LevelId) as Level;
            if (level == null || element.Document == uidoc.Document)
                return level;
            // For a linked element the host level is matched by name only; the first match is
            // taken, and null comes back when the host has no level of that name.
            return new FilteredElementCollector(uidoc.Document).OfClass(typeof(Level)).Cast<Level>().FirstOrDefault(l => l.Name == level.Name);
        }

        /// <summary>
        /// The horizontal coordinate frame at origin whose X axis points along basisX.
        /// </summary>
        public static Transform GetCoordinateTransform(XYZ origin, XYZ basisX)
        {
            // BasisX is flattened onto XY and normalized, Z stays vertical, and Y = Z × X keeps
            // the frame right-handed. For basisX (1,1,5) that gives X (0.707,0.707,0) and Y
            // (-0.707,0.707,0). A vertical basisX has no horizontal part to normalize.
            Transform t = Transform.Identity;
            t.Origin = origin;
            t.BasisX = new XYZ(basisX.X, basisX.Y, 0).Normalize();
            t.BasisZ = XYZ.BasisZ;
            t.BasisY = t.BasisZ.CrossProduct(t.BasisX);
            return t;
        }

        public static bool ContainedInCollection(Parameter p, ParameterSet set)
        {
            // Membership is decided by parameter Id, not by object identity, through a linear scan
            // of the set.
            return set.OfType<Parameter>().Any(x => x.Id == p.Id);
        }
    }
}
