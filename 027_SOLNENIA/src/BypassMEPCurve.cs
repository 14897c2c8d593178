/*
 * Adds a bypass to straight MEPCurve runs in a Revit document so that each run steps around the
 * MEP curves that cross it. For each picked run, it first maps the document's MEP curve types to
 * fitting family types. It then measures the crossing obstacles to get a lift height, an offset
 * direction and a straight length, and places four fittings set to 45 degrees in a trapezoid laid
 * out along world X in the XY plane. The group is then turned onto the run's direction and rolled
 * about the run's axis, and the fitting sizes are written. Three copies of the run join the
 * fittings, and CAx_Util.InsertGap receives the run with the two open ends. Configuration is
 * loaded first, and its AutoSelect and BypassDirectionAbove settings steer obstacle picking,
 * fitting choice and orientation. All edits for one run sit in one TransactionGroup whose inner
 * steps are committed one by one, so that fitting connectors can be read between them.
 */
namespace SOLNENIA
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Linq;
    using Autodesk.Revit.Attributes;
    using Autodesk.Revit.DB;
    using Autodesk.Revit.DB.Electrical;
    using Autodesk.Revit.DB.Structure;
    using Autodesk.Revit.Exceptions;
    using Autodesk.Revit.UI;
    using Autodesk.Revit.UI.Selection;
    using VelvaTro_Utils;
    using Math = System.Math;

    /// <summary>
    /// Manual mode means Revit opens no transaction for the command, so every model change here
    /// runs inside the command's own Transaction and TransactionGroup objects.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    public class BypassMEPCurve : IExternalCommand
    {
        /// <summary>
        /// Tolerance for the IsAlmostEqualTo comparisons of connector axes and points. It is also
        /// the cross-product length below which a run and an obstacle count as parallel.
        /// </summary>
        private const double Eps = 0.0001;
        /// <summary>
        /// Logger obtained with typeof(CopyElements) as its name source; debug and cancel messages
        /// from this command are written under that logger.
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(CopyElements));
        /// <summary>
        /// Extra lift added to the bypass height on top of the run profile, the largest obstacle
        /// half-size and the overlap, in Revit internal length units.
        /// </summary>
        private readonly double m_hOffsetDistance = 0.3281;
        /// <summary>
        /// Distance the bypass extends along the run before the nearest crossing and after the
        /// farthest one; it is therefore counted twice in the straight length between the fittings.
        /// </summary>
        private readonly double m_wOffsetDistance = 0.9843;

        /// <inheritdoc />
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            UIApplication uiApp = commandData.Application;
            UIDocument uiDoc = uiApp.ActiveUIDocument;
            Autodesk.Revit.ApplicationServices.Application app = uiApp.Application;
            Document doc = uiDoc.Document;

            // Every pick, lookup and edit sits inside this try. Cancelling a pick ends the command
            // with Cancelled, and any other exception ends it with Failed. Disposing a started but
            // uncommitted Transaction or TransactionGroup in the using blocks below rolls it back,
            // so a failure part way through a run leaves none of that run's fittings.
            try
            {
                // Loads settings from the folder of the App assembly. This must run before
                // Configuration.AutoSelect and Configuration.BypassDirectionAbove are read below.
                Configuration.InitConfiguration(typeof(App).Assembly.Location);

                Selection choices = uiDoc.Selection;
                // Obstacle ids. They are filled once by picking when AutoSelect is off, or for
                // each run by CAx_Util when AutoSelect is on.
                IList<ElementId> selIds = null;

                // With AutoSelect off, the user picks the obstacles once and the same list serves
                // every run picked next. With AutoSelect on, selIds stays null here and is filled
                // for each run further down.
                if (!Configuration.AutoSelect)
                {
                    // MEPCurveSelectionFilter decides which elements the user may pick as
                    // obstacles.
                    ISelectionFilter selFilter = new MEPCurveSelectionFilter();
                    // PickObjects throws OperationCanceledException when the user cancels, and the
                    // catch below turns that into Result.Cancelled.
                    var hostRefs = uiDoc.Selection.PickObjects(ObjectType.Element, selFilter, Resources.VelvaTro.SelectObstacles);
                    selIds = new List<ElementId>();
                    foreach (var href in hostRefs)
                    {
                        selIds.Add(href.ElementId);
                    }
                }

                // First() throws InvalidOperationException when ObtainData leaves
                // BypassFamilyNames empty, which ends the command with Failed; otherwise the first
                // key becomes the selected family name.
                Data.ObtainData(doc);
                Data.SelectedBypassFamilyName = Data.BypassFamilyNames.Keys.First();

                // This pick has no selection filter, so any element can be chosen; the loop below
                // drops whatever is not a straight MEPCurve.
                var mepRefs = uiDoc.Selection.PickObjects(ObjectType.Element, Resources.VelvaTro.SelectBypassingChannels);

                foreach (Reference mepRef in mepRefs)
                {
                    Element e = uiDoc.Document.GetElement(mepRef);
                    // Only MEPCurve elements whose location is a LocationCurve holding a Line go
                    // on. The null-conditional lets point-located elements fail the test instead
                    // of throwing.
                    if (!(e is MEPCurve) || !((e.Location as LocationCurve)?.Curve is Line))
                    {
                        continue;
                    }

                    // In AutoSelect mode, CAx_Util.ExecuteElementCheck finds the obstacles anew
                    // for every run; it receives the document, the run and the MEPCurve type.
                    if (Configuration.AutoSelect)
                    {
                        selIds = CAx_Util.ExecuteElementCheck(doc, e, typeof(MEPCurve));
                    }

                    using (FilteredElementCollector view3DCollector = new FilteredElementCollector(doc))
                    {
                        // First() throws when the document holds no non-template 3D view, which
                        // aborts the whole command with Failed before any run is changed.
                        var view3d = view3DCollector
                                .WhereElementIsNotElementType()
                                .OfClass(typeof(View3D))
                                .Cast<View3D>()
                                .Where(f => !f.IsTemplate)
                                .First();

                        LocationCurve elementLocation = e.Location as LocationCurve;

                        // The routing geometry assumes a straight run. Curved or point-located
                        // elements were skipped above, so mepLine is not null here.
                        Line mepLine = elementLocation.Curve as Line;
                        // Maps each MEPCurveType id to the fitting family types found for it.
                        // Arrays built from routing preferences have one slot. Arrays built from
                        // the parameter path have three: [0] from the tee rule, [1] from the elbow
                        // rule and [2] from the tee-reducer rule, with null where no type matched.
                        // The map is rebuilt for each picked run.
                        Dictionary<ElementId, FamilySymbol[]> routingPrefsFamilyWinkel45 =
                          new Dictionary<ElementId, FamilySymbol[]>();

                        using (FilteredElementCollector mepCurveCollector = new FilteredElementCollector(doc))
                        {
                            FilteredElementCollector mepCurveTypeCollector = mepCurveCollector.OfClass(typeof(MEPCurveType));

                            // Every MEP curve type in the document is scanned, not only the type
                            // of the picked run; only the run's own entry is read later.
                            foreach (MEPCurveType mepCurveType in mepCurveTypeCollector.ToElements().Cast<MEPCurveType>())
                            {
                                // Types with a routing preference manager take their fitting from
                                // the elbow rules. All others fall back to the *_USED_RULES
                                // parameters in the else branch.
                                RoutingPreferenceManager rpm = mepCurveType.RoutingPreferenceManager;
                                if (rpm != null)
                                {
                                    RoutingPreferenceRuleGroupType[] ruleGroupTypes =
                                      (RoutingPreferenceRuleGroupType[])Enum.GetValues(typeof(RoutingPreferenceRuleGroupType));

                                    int sectionCount = rpm.GetNumberOfRules(RoutingPreferenceRuleGroupType.Elbows);
                                    // The first elbow rule that resolves to a FamilySymbol
                                    // fills slot 0, and the later rules are not read.
                                    for (int sectionIdx = 0; sectionIdx < sectionCount; sectionIdx++)
                                    {
                                        RoutingPreferenceRule sectionRule = rpm.GetRule(RoutingPreferenceRuleGroupType.Elbows, sectionIdx);
                                        var rpCount = sectionRule.NumberOfCriteria;

                                        for (int rpIdx = 0; rpIdx < rpCount; rpIdx++)
                                        {
                                            var criterion = sectionRule.GetCriterion(rpIdx);
                                        }

                                        // The rule's part id is resolved in the document; a null
                                        // or non-FamilySymbol part sends the loop on to the next
                                        // elbow rule.
                                        var partId = sectionRule.MEPPartId;
                                        var partElement = doc.GetElement(partId);
                                        // The exact runtime-type comparison accepts only parts
                                        // whose type is FamilySymbol itself. A part of a derived
                                        // type is passed over, and the next rule is tried.
                                        if (partElement != null && typeof(FamilySymbol) == partElement.GetType())
                                        {
                                            FamilySymbol familySymbol = partElement as FamilySymbol;
                                            var family = familySymbol.Family;
                                            if (!routingPrefsFamilyWinkel45.ContainsKey(mepCurveType.Id))
                                            {
                                                // A one-slot array marks a routing-preference entry;
                                                // the placement code tests for more than one slot to
                                                // tell it apart from the parameter path.
                                                routingPrefsFamilyWinkel45.Add(mepCurveType.Id, new FamilySymbol[1]);
                                            }
                                            routingPrefsFamilyWinkel45[mepCurveType.Id][0] = familySymbol;
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    // Without a routing preference manager, the elbow rule is read
                                    // from RBS_RTN_ELBOW_USED_RULES. Its value string is split at
                                    // ':' into a family name and a type name, each trimmed.
                                    // Example: "F : T" gives family "F" and type "T". A value
                                    // without ':' has no words[1], and reading it throws once a
                                    // family named words[0] has a type to compare.
                                    var p = mepCurveType.get_Parameter(BuiltInParameter.RBS_RTN_ELBOW_USED_RULES);
                                    if (p != null)
                                    {
                                        var words = p.AsValueString().Split(':');
                                        using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                                        {
                                            var families = collector.OfClass(typeof(Family))
                                                .Cast<Family>()
                                                .Where(f => f.Name == words[0].Trim());
                                            // Count() runs the lazy query once to test for a
                                            // match, and First() runs it again for the id; when
                                            // several families share the name, the first one is
                                            // used.
                                            if (families.Count() != 0)
                                            {
                                                FamilySymbolFilter fFilter = new FamilySymbolFilter(families.First().Id);
                                                using (FilteredElementCollector symbolCollector = new FilteredElementCollector(doc))
                                                {
                                                    // FamilySymbolFilter keeps only the types of that
                                                    // family, and the loop stops at the first type whose
                                                    // name equals the type part.
                                                    symbolCollector.WherePasses(fFilter);

                                                    foreach (FamilySymbol fs in symbolCollector)
                                                    {
                                                        if (fs.Name == words[1].Trim())
                                                        {
                                                            if (!routingPrefsFamilyWinkel45.ContainsKey(mepCurveType.Id))
                                                            {
                                                                // Whichever of the three rules matches first creates
                                                                // the three-slot array, so each later rule only
                                                                // fills its own slot.
                                                                routingPrefsFamilyWinkel45.Add(mepCurveType.Id, new FamilySymbol[3]);
                                                            }
                                                            // The elbow rule fills slot 1.
                                                            routingPrefsFamilyWinkel45[mepCurveType.Id][1] = fs;
                                                            break;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }

                                    // Same lookup for the tee rule, stored in slot 0.
                                    p = mepCurveType.get_Parameter(BuiltInParameter.RBS_RTN_TEE_USED_RULES);
                                    if (p != null)
                                    {
                                        var words = p.AsValueString().Split(':');
                                        using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                                        {
                                            var families = collector.OfClass(typeof(Family))
                                                .Cast<Family>()
                                                .Where(f => f.Name == words[0].Trim());
                                            if (families.Count() != 0)
                                            {
                                                FamilySymbolFilter fFilter = new FamilySymbolFilter(families.First().Id);
                                                using (FilteredElementCollector symbolCollector = new FilteredElementCollector(doc))
                                                {
                                                    symbolCollector.WherePasses(fFilter);

                                                    foreach (FamilySymbol fs in symbolCollector)
                                                    {
                                                        if (fs.Name == words[1].Trim())
                                                        {
                                                            if (!routingPrefsFamilyWinkel45.ContainsKey(mepCurveType.Id))
                                                            {
                                                                routingPrefsFamilyWinkel45.Add(mepCurveType.Id, new FamilySymbol[3]);
                                                            }
                                                            routingPrefsFamilyWinkel45[mepCurveType.Id][0] = fs;
                                                            break;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }

                                    // Same lookup for the tee-reducer rule, stored in slot 2.
                                    p = mepCurveType.get_Parameter(BuiltInParameter.RBS_RTN_TEE_REDUCER_USED_RULES);
                                    if (p != null)
                                    {
                                        var words = p.AsValueString().Split(':');
                                        using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                                        {
                                            var families = collector.OfClass(typeof(Family))
                                                .Cast<Family>()
                                                .Where(f => f.Name == words[0].Trim());
                                            if (families.Count() != 0)
                                            {
                                                FamilySymbolFilter fFilter = new FamilySymbolFilter(families.First().Id);
                                                using (FilteredElementCollector symbolCollector = new FilteredElementCollector(doc))
                                                {
                                                    symbolCollector.WherePasses(fFilter);

                                                    foreach (FamilySymbol fs in symbolCollector)
                                                    {
                                                        if (fs.Name == words[1].Trim())
                                                        {
                                                            if (!routingPrefsFamilyWinkel45.ContainsKey(mepCurveType.Id))
                                                            {
                                                                routingPrefsFamilyWinkel45.Add(mepCurveType.Id, new FamilySymbol[3]);
                                                            }
                                                            routingPrefsFamilyWinkel45[mepCurveType.Id][2] = fs;
                                                            break;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            // endPoint1 and endPoint2 receive the crossing nearest to the run's
                            // start point, and endPointSite1 and endPointSite2 receive the
                            // farthest one. With a single obstacle, both pairs hold the same
                            // crossing.
                            XYZ endPoint1 = XYZ.Zero;
                            XYZ endPoint2 = XYZ.Zero;

                            XYZ endPointSite1 = XYZ.Zero;
                            XYZ endPointSite2 = XYZ.Zero;

                            // Holds one unit perpendicular for each non-parallel obstacle, in
                            // selIds order. First() gives the offset direction for the whole
                            // bypass, and Last() is used for the farthest probe.
                            List<XYZ> directionOfBypassChannel = new List<XYZ>();

                            // These seeds make the first crossing win both comparisons, since any
                            // distance is below double.MaxValue and above double.MinValue, the
                            // most negative double.
                            double minDist = double.MaxValue;
                            double maxDist = double.MinValue;
                            // Largest obstacle half-size over all obstacle MEPCurves, including
                            // those later skipped as parallel.
                            double widthOrDiameterForOffset = 0;
                            // Lift of the bypass. It starts from the run's own profile and later
                            // gains the obstacle half-size, the fixed offset and the overlap.
                            double heightInTheMiddle = 0;
                            var mep = e as MEPCurve;

                            // The run's profile is taken from its first End-type connector;
                            // First() throws if the curve has none.
                            var connector = mep.ConnectorManager
                                    .Connectors
                                    .Cast<Connector>()
                                    .Where(c => c.ConnectorType == ConnectorType.End)
                                    .ToList()
                                    .First();
                            // Rectangular and oval runs start from their full height, and round
                            // runs start from their radius; any other profile shape leaves 0.
                            if (connector.Shape == ConnectorProfileType.Rectangular)
                            {
                                heightInTheMiddle = connector.Height;
                            }
                            else if (connector.Shape == ConnectorProfileType.Round)
                            {
                                heightInTheMiddle = connector.Radius;
                            }
                            else if (connector.Shape == ConnectorProfileType.Oval)
                            {
                                heightInTheMiddle = connector.Height;
                            }

                            // Walks the obstacles to collect their largest half-size, the bypass
                            // directions and the nearest and farthest crossing along the run. The
                            // run itself is skipped if it appears in the list.
                            for (int i = 0; i < selIds.Count; ++i)
                            {
                                ElementId id = selIds[i];
                                if (id == mep.Id)
                                {
                                    continue;
                                }

                                XYZ endPoint1Site = XYZ.Zero;
                                XYZ endPoint2Site = XYZ.Zero;
                                // Obstacles that are not MEPCurve elements add nothing here: no
                                // size, no direction and no crossing.
                                MEPCurve mepCurveSite = uiApp.ActiveUIDocument.Document.GetElement(id) as MEPCurve;
                                Connector connectorSite = null;
                                if (mepCurveSite != null)
                                {
                                    // The obstacle's profile comes from its first End connector,
                                    // in the same way as for the run.
                                    connectorSite = mepCurveSite.ConnectorManager
                                        .Connectors
                                        .Cast<Connector>()
                                        .Where(c => c.ConnectorType == ConnectorType.End)
                                        .ToList()
                                        .First();

                                    double widthOrDiameterForOffsetSite = 0;

                                    if (connectorSite.Shape == ConnectorProfileType.Rectangular)
                                    {
                                        // Half the rectangle's diagonal is the radius of the
                                        // circle around its profile, so any roll of the obstacle
                                        // fits inside it. Example: a 0.6 × 0.8 profile gives
                                        // sqrt(0.36 + 0.64) / 2 = 0.5.
                                        widthOrDiameterForOffsetSite = Math.Sqrt(Math.Pow(connectorSite.Height, 2) + Math.Pow(connectorSite.Width, 2))
                                            / 2;
                                    }
                                    else if (connectorSite.Shape == ConnectorProfileType.Round)
                                    {
                                        widthOrDiameterForOffsetSite = connectorSite.Radius;
                                    }
                                    else if (connectorSite.Shape == ConnectorProfileType.Oval)
                                    {
                                        // Oval obstacles contribute half their height.
                                        widthOrDiameterForOffsetSite = connectorSite.Height / 2;
                                    }
                                    // Only the largest half-size across all obstacles is kept, so
                                    // a single bypass clears every one of them.
                                    if (widthOrDiameterForOffsetSite > widthOrDiameterForOffset)
                                    {
                                        widthOrDiameterForOffset = widthOrDiameterForOffsetSite;
                                    }

                                    // Obstacles without a straight location line are sized but
                                    // give no crossing.
                                    LocationCurve sLoc = mepCurveSite.Location as LocationCurve;
                                    if (sLoc != null)
                                    {
                                        var sLine = sLoc.Curve as Line;
                                        if (sLine != null)
                                        {
                                            // A cross product shorter than Eps means the obstacle
                                            // is parallel to the run. It then gives no direction
                                            // and no crossing points, though its size was already
                                            // counted above.
                                            if (mepLine.Direction.CrossProduct(sLine.Direction).GetLength() < Eps)
                                            {
                                                continue;
                                            }

                                            // CAx_Util fills the two output points for this pair
                                            // of lines. The first point is ranked by its distance
                                            // from the run's start point, and the pair is kept as
                                            // the nearest crossing, the farthest crossing, or
                                            // both.
                                            CAx_Util.CalculateLineLineIntersection(mepLine, sLine, out endPoint1Site, out endPoint2Site);

                                            // The perpendicular of the run and the obstacle is
                                            // used as the bypass direction. Parallel lines give a
                                            // zero cross product and were skipped above.
                                            XYZ p = mepLine.Direction.CrossProduct(sLine.Direction).Normalize();
                                            directionOfBypassChannel.Add(p);

                                            // The comparisons are strict, so on a tie in distance
                                            // the earlier obstacle stays both nearest and
                                            // farthest.
                                            if (mepLine.GetEndPoint(0).DistanceTo(endPoint1Site) < minDist)
                                            {
                                                endPoint1 = endPoint1Site;
                                                endPoint2 = endPoint2Site;
                                                minDist = mepLine.GetEndPoint(0).DistanceTo(endPoint1Site);
                                            }

                                            if (mepLine.GetEndPoint(0).DistanceTo(endPoint1Site) > maxDist)
                                            {
                                                endPointSite1 = endPoint1Site;
                                                endPointSite2 = endPoint2Site;
                                                maxDist = mepLine.GetEndPoint(0).DistanceTo(endPoint1Site);
                                            }
                                        }
                                    }
                                }
                            }

                            // Probes a segment of length 3 from the nearest crossing along the
                            // first bypass direction and projects the nearest pair's second point
                            // onto it. First() throws when no obstacle gave a direction. A
                            // positive parameter becomes the overlap. Otherwise the opposite probe
                            // is tried, and if that is not positive either, the overlap stays 0.
                            var res = Line.CreateBound(endPoint1, endPoint1 + directionOfBypassChannel.First() * 3).Project(endPoint2);

                            double overlappingOfTransitionWithBypassingChannel = 0;
                            if (res.Parameter > 0)
                            {
                                overlappingOfTransitionWithBypassingChannel = res.Parameter;
                            }
                            else
                            {
                                res = Line.CreateBound(endPoint1, endPoint1 + directionOfBypassChannel.First().Negate() * 3).Project(endPoint2);
                                if (res.Parameter > 0)
                                {
                                    overlappingOfTransitionWithBypassingChannel = res.Parameter;
                                }
                            }

                            // With several obstacles, the farthest pair is probed the same way
                            // with the last stored direction, and its parameter replaces the
                            // overlap only when it is larger.
                            if (directionOfBypassChannel.Count > 1)
                            {
                                res = Line.CreateBound(endPointSite1, endPointSite1 + directionOfBypassChannel.Last() * 3).Project(endPointSite2);
                                if (res.Parameter > overlappingOfTransitionWithBypassingChannel)
                                {
                                    overlappingOfTransitionWithBypassingChannel = res.Parameter;
                                }
                                else
                                {
                                    res = Line.CreateBound(endPointSite1, endPointSite1 + directionOfBypassChannel.Last().Negate() * 3).Project(endPointSite2);
                                    if (res.Parameter > overlappingOfTransitionWithBypassingChannel)
                                    {
                                        overlappingOfTransitionWithBypassingChannel = res.Parameter;
                                    }
                                }
                            }

                            // Total lift is run profile + largest obstacle half-size +
                            // m_hOffsetDistance + overlap. Example: a round run of radius 0.25
                            // crossing a rectangular 0.6 × 0.8 obstacle with no overlap gives 0.25
                            // + 0.5 + 0.3281 = 1.0781.
                            heightInTheMiddle += widthOrDiameterForOffset +
                                                       m_hOffsetDistance +
                                                       overlappingOfTransitionWithBypassingChannel;

                            log.DebugFormat("\nName: {0}, ID: {1}", e.GetType().ToString(), e.Id);

                            if (mep != null)
                            {
                                var typeId = mep.GetTypeId();
                                MEPCurveType mepCurveType = doc.GetElement(typeId) as MEPCurveType;
                                List<ElementId> familyInstancesForBypassingChannel = new List<ElementId>();
                                // rightBypass stays true only while every straight obstacle
                                // MEPCurve lies within 45 degrees of horizontal. It picks fitting
                                // types and rotations below. Example: a riser along Z has an angle
                                // of 0 to BasisZ and turns it false; a horizontal pipe has π/2 and
                                // leaves it true.
                                bool rightBypass = true;
                                foreach (ElementId id in selIds)
                                {
                                    if (id == mep.Id)
                                    {
                                        continue;
                                    }

                                    MEPCurve mepCurveSite = uiApp.ActiveUIDocument.Document.GetElement(id) as MEPCurve;
                                    if (mepCurveSite != null)
                                    {
                                        LocationCurve sLoc = mepCurveSite.Location as LocationCurve;
                                        if (sLoc != null)
                                        {
                                            var sLine = sLoc.Curve as Line;
                                            if (sLine != null)
                                            {
                                                double angle = sLine.Direction.AngleTo(XYZ.BasisZ);
                                                // An angle to Z below π/4 or above 3π/4 means the
                                                // obstacle is closer to vertical, and the first such
                                                // obstacle ends the scan.
                                                if (angle < Math.PI / 4 || angle > (3 * Math.PI / 4))
                                                {
                                                    rightBypass = false;
                                                    break;
                                                }
                                            }
                                        }
                                    }
                                }
                                // Runs whose type has no entry in the fitting map are left
                                // unchanged, with no message.
                                if (routingPrefsFamilyWinkel45.ContainsKey(mepCurveType.Id))
                                {
                                    // Offset direction of the bypass, taken from the first
                                    // non-parallel obstacle and used later for the roll about the
                                    // run.
                                    var direction = directionOfBypassChannel.First();
                                    direction = direction.Normalize();
                                    double channelHeight = 0, channelWidth = 0;
                                    // Collects every transaction for this run; Assimilate at the
                                    // end merges them into a single undo step named "Umfahrung".
                                    using (TransactionGroup byPassTransactionGroup = new TransactionGroup(doc))
                                    {
                                        byPassTransactionGroup.Start("Umfahrung");
                                        // The same Transaction object is restarted for each step
                                        // and committed before that step's connectors are read, so
                                        // their origins and axes reflect the regenerated instance.
                                        using (Transaction trans = new Transaction(doc))
                                        {
                                            trans.Start("create elbow");

                                            // The four fittings are laid out along world X in the
                                            // XY plane and only turned onto the run later. With h
                                            // = heightToMove and W = widthOfLine, their positions
                                            // relative to startPos are (-h, 0), (0, h), (W, h) and
                                            // (W + h, 0): up at 45 degrees, across, and back down.
                                            // The cable-tray branch without rightBypass but with
                                            // BypassDirectionAbove uses -h instead of h for Y.
                                            double heightToMove = heightInTheMiddle;
                                            // Straight length across the obstacles is the distance
                                            // from the nearest to the farthest crossing plus the
                                            // side offset at both ends. Example: crossings 2.0
                                            // apart give 2.0 + 2 × 0.9843 = 3.9686.
                                            double widthOfLine = (endPointSite1 - endPoint1).GetLength() + 2 * m_wOffsetDistance;
                                            // Anchor of the layout, stepped back from the nearest
                                            // crossing against the run direction; every rotation
                                            // of the group below pivots about an axis through it.
                                            var startPos = endPoint1 - mepLine.Direction * m_wOffsetDistance;

                                            // pos tracks the insertion point of the fitting being
                                            // placed and is advanced by each translation.
                                            var pos = startPos;
                                            var familySymbols = routingPrefsFamilyWinkel45[mepCurveType.Id];
                                            FamilyInstance elbow = null;

                                            // More than one slot means the three-slot parameter
                                            // array, and the first fitting's type then depends on
                                            // BypassDirectionAbove and rightBypass. A one-slot
                                            // routing-preference array always uses slot 0.
                                            if (familySymbols.Count() > 1)
                                            {
                                                if (Configuration.BypassDirectionAbove)
                                                {
                                                    if (rightBypass)
                                                    {
                                                        elbow = doc.Create.NewFamilyInstance(pos, familySymbols[1], StructuralType.NonStructural);
                                                    }
                                                    else
                                                    {
                                                        elbow = doc.Create.NewFamilyInstance(pos, familySymbols[2], StructuralType.NonStructural);
                                                        // The slot-2 fitting is turned by -5π/4 about the
                                                        // vertical through its insertion point.
                                                        elbow.Location.Rotate(Line.CreateBound(pos, pos + XYZ.BasisZ), -Math.PI * 5 / 4);
                                                    }
                                                }
                                                else if (rightBypass)
                                                {
                                                    elbow = doc.Create.NewFamilyInstance(pos, familySymbols[0], StructuralType.NonStructural);
                                                }
                                                else
                                                {
                                                    elbow = doc.Create.NewFamilyInstance(pos, familySymbols[2], StructuralType.NonStructural);
                                                }
                                            }
                                            else
                                            {
                                                elbow = doc.Create.NewFamilyInstance(pos, familySymbols[0], StructuralType.NonStructural);
                                            }

                                            var elbowLocation = elbow.Location as LocationPoint;

                                            // Shifts the first fitting by the lift along world -X,
                                            // so it sits h before startPos; pos follows it so that
                                            // later offsets build on it.
                                            XYZ translation = new XYZ(-heightToMove, 0, 0);
                                            // familyInstancesForBypassingChannel collects the four
                                            // fittings in placement order; its first entry is read
                                            // later as the first fitting.
                                            familyInstancesForBypassingChannel.Add(elbow.Id);
                                            elbow.Location.Move(translation);
                                            pos += translation;

                                            // The fitting angle parameter is looked up as "alpha",
                                            // then as "Winkel", and set to π/4 when found; a
                                            // fitting with neither keeps its own angle.
                                            var angleParam = elbow.LookupParameter("alpha");
                                            if (angleParam is null)
                                            {
                                                angleParam = elbow.LookupParameter("Winkel");
                                            }
                                            if (angleParam != null)
                                            {
                                                angleParam.Set(Math.PI / 4);
                                            }

                                            // Size is copied from the run's profile. The height
                                            // goes to "b", "Kanal Höhe" or "Kanalhöhe", and the
                                            // width goes to "a", "Kanal Breite" or "Kanalbreite";
                                            // the first name found wins.
                                            if (connector.Shape == ConnectorProfileType.Rectangular)
                                            {
                                                channelHeight = connector.Height;
                                                channelWidth = connector.Width;

                                                var paramH = elbow.LookupParameter("b");
                                                if (paramH is null)
                                                {
                                                    paramH = elbow.LookupParameter("Kanal Höhe");
                                                }
                                                if (paramH is null)
                                                {
                                                    paramH = elbow.LookupParameter("Kanalhöhe");
                                                }
                                                if (paramH != null)
                                                {
                                                    paramH.Set(channelHeight);
                                                }

                                                var paramW = elbow.LookupParameter("a");
                                                if (paramW is null)
                                                {
                                                    paramW = elbow.LookupParameter("Kanal Breite");
                                                }
                                                if (paramW is null)
                                                {
                                                    paramW = elbow.LookupParameter("Kanalbreite");
                                                }
                                                if (paramW != null)
                                                {
                                                    paramW.Set(channelWidth);
                                                }
                                            }
                                            else if (connector.Shape == ConnectorProfileType.Round)
                                            {
                                                // Round runs try the radius parameter names in order
                                                // and set the first writable one. Only if none is
                                                // set are the diameter names tried, with twice the
                                                // radius. Example: radius 0.25 writes 0.5 to
                                                // "Durchmesser".
                                                bool radiusSet = false;
                                                List<string> radiusNames = new List<string> { "r1", "Radius", "Nennradius", "Nennradius 1" };
                                                foreach (string radiusName in radiusNames)
                                                {
                                                    if (elbow.ParametersMap.Contains(radiusName))
                                                    {
                                                        var sizeParam = elbow.LookupParameter(radiusName);
                                                        if (sizeParam != null && !sizeParam.IsReadOnly)
                                                        {
                                                            sizeParam.Set(connector.Radius);
                                                            radiusSet = true;
                                                            break;
                                                        }
                                                    }
                                                }

                                                if (!radiusSet)
                                                {
                                                    List<string> diameterNames = new List<string> { "Durchmesser", "Nenndurchmesser" };
                                                    foreach (string diameterName in diameterNames)
                                                    {
                                                        if (elbow.ParametersMap.Contains(diameterName))
                                                        {
                                                            var sizeParam = elbow.LookupParameter(diameterName);
                                                            if (sizeParam != null && !sizeParam.IsReadOnly)
                                                            {
                                                                sizeParam.Set(connector.Radius * 2);
                                                                break;
                                                            }
                                                        }
                                                    }
                                                }
                                            }

                                            // Committing regenerates the fitting, so the
                                            // connectors read below reflect the move and the angle
                                            // and size changes.
                                            trans.Commit();

                                            // One tuple per fitting. Item1 is its entry connector,
                                            // which faces back toward the previous fitting, and
                                            // Item2 is its exit connector; Item3 is always null.
                                            var connectors = new List<Tuple<Connector, Connector, Line>>();
                                            Connector elbowConnector1 = null, elbowConnector2 = null, routingPrefsPartConnector = null;
                                            foreach (var partConnector in elbow.MEPModel.ConnectorManager
                                                .Connectors
                                                .Cast<Connector>()
                                                .Where(c => c.ConnectorType == ConnectorType.End)
                                                .ToList())
                                            {
                                                // In the X-aligned layout, the connector whose axis
                                                // points along world -X is taken as facing back
                                                // toward the run's start. It becomes
                                                // elbowConnector1, kept as the start of the bypass,
                                                // and the entry of the first tuple. The other End
                                                // connector is the exit.
                                                if (partConnector.CoordinateSystem.BasisZ.IsAlmostEqualTo(new XYZ(-1, 0, 0), Eps))
                                                {
                                                    elbowConnector1 = elbowConnector2 = partConnector;
                                                    continue;
                                                }
                                                routingPrefsPartConnector = partConnector;
                                            }
                                            connectors.Add(new Tuple<Connector, Connector, Line>(elbowConnector2, routingPrefsPartConnector, null));

                                            // Second fitting, at the top of the upward leg.
                                            trans.Start("copy elbow");

                                            // Cable trays with the three-slot array get new
                                            // instances of chosen types, with the angle and size
                                            // set on each. All other cases copy the previous
                                            // fitting together with its parameter values and turn
                                            // the copy about the vertical.
                                            if (mep is CableTray &&
                                                familySymbols.Count() > 1)
                                            {
                                                if (rightBypass)
                                                {
                                                    translation = new XYZ(heightToMove, heightToMove, 0);
                                                    pos += translation;

                                                    // For rightBypass the type is slot 1, or slot 0 when
                                                    // BypassDirectionAbove is set.
                                                    var fsWinkel45 = familySymbols[1];
                                                    if (Configuration.BypassDirectionAbove)
                                                    {
                                                        fsWinkel45 = familySymbols[0];
                                                    }

                                                    elbow = doc.Create.NewFamilyInstance(pos, fsWinkel45, StructuralType.NonStructural);
                                                    // A half turn about the vertical through its
                                                    // insertion point.
                                                    elbow.Location.Rotate(Line.CreateBound(pos, pos + XYZ.BasisZ), Math.PI);
                                                }
                                                else if (!Configuration.BypassDirectionAbove)
                                                {
                                                    translation = new XYZ(heightToMove, heightToMove, 0);
                                                    pos += translation;
                                                    elbow = doc.Create.NewFamilyInstance(pos, familySymbols[2], StructuralType.NonStructural);
                                                    elbow.Location.Rotate(Line.CreateBound(pos, pos + XYZ.BasisZ), Math.PI);
                                                }
                                                else
                                                {
                                                    // Without rightBypass but with BypassDirectionAbove,
                                                    // the layout goes toward -Y instead of +Y.
                                                    translation = new XYZ(heightToMove, -heightToMove, 0);
                                                    pos += translation;
                                                    elbow = doc.Create.NewFamilyInstance(pos, familySymbols[2], StructuralType.NonStructural);
                                                    elbow.Location.Rotate(Line.CreateBound(pos, pos + XYZ.BasisZ), -Math.PI / 4);
                                                }

                                                // Unlike the first fitting, new cable-tray instances
                                                // are only checked for "Winkel" and the "Kanal" size
                                                // names.
                                                angleParam = elbow.LookupParameter("Winkel");
                                                if (angleParam != null)
                                                {
                                                    angleParam.Set(Math.PI / 4);
                                                }

                                                var paramH = elbow.LookupParameter("Kanal Höhe");
                                                if (paramH is null)
                                                {
                                                    paramH = elbow.LookupParameter("Kanalhöhe");
                                                }
                                                if (paramH != null)
                                                {
                                                    paramH.Set(connector.Height);
                                                }
                                                var paramW = elbow.LookupParameter("Kanal Breite");
                                                if (paramW is null)
                                                {
                                                    paramW = elbow.LookupParameter("Kanalbreite");
                                                }
                                                if (paramW != null)
                                                {
                                                    paramW.Set(connector.Width);
                                                }
                                            }
                                            else
                                            {
                                                translation = new XYZ(heightToMove, heightToMove, 0);
                                                pos += translation;
                                                // The copy lands exactly at the new pos, because it
                                                // is moved by the same translation that advanced
                                                // pos.
                                                var newElementId = ElementTransformUtils.CopyElement(doc, elbow.Id, translation).First();
                                                elbow = doc.GetElement(newElementId) as FamilyInstance;
                                                // The copy is turned by half a turn about the
                                                // vertical at its new position.
                                                elbow.Location.Rotate(Line.CreateBound(pos, pos + XYZ.BasisZ), Math.PI);
                                            }

                                            familyInstancesForBypassingChannel.Add(elbow.Id);
                                            trans.Commit();

                                            // The entry of the new fitting is the connector whose
                                            // axis is opposite the previous fitting's exit, and
                                            // the other End connector becomes its exit.
                                            foreach (var partConnector in elbow.MEPModel.ConnectorManager
                                                    .Connectors
                                                    .Cast<Connector>()
                                                    .Where(c => c.ConnectorType == ConnectorType.End)
                                                    .ToList())
                                            {
                                                if (partConnector.CoordinateSystem.BasisZ.IsAlmostEqualTo(connectors[0].Item2.CoordinateSystem.BasisZ.Negate(), Eps))
                                                {
                                                    elbowConnector2 = partConnector;
                                                    continue;
                                                }
                                                routingPrefsPartConnector = partConnector;
                                            }
                                            connectors.Add(new Tuple<Connector, Connector, Line>(elbowConnector2, routingPrefsPartConnector, null));

                                            // The third fitting sits W further along X, at the far
                                            // end of the straight part.
                                            translation = new XYZ(widthOfLine, 0, 0);
                                            pos += translation;

                                            trans.Start("copy elbow");

                                            if (mep is CableTray &&
                                                familySymbols.Count() > 1)
                                            {
                                                if (rightBypass)
                                                {
                                                    if (Configuration.BypassDirectionAbove)
                                                    {
                                                        elbow = doc.Create.NewFamilyInstance(pos, familySymbols[0], StructuralType.NonStructural);
                                                    }
                                                    else
                                                    {
                                                        elbow = doc.Create.NewFamilyInstance(pos, familySymbols[1], StructuralType.NonStructural);
                                                    }
                                                    // For rightBypass, the third cable-tray fitting is
                                                    // turned by 3π/4 about the vertical.
                                                    elbow.Location.Rotate(Line.CreateBound(pos, pos + XYZ.BasisZ), 3 * Math.PI / 4);
                                                }
                                                else
                                                {
                                                    // Without rightBypass, the third cable-tray fitting
                                                    // uses slot 2 and is turned only when
                                                    // BypassDirectionAbove is off.
                                                    elbow = doc.Create.NewFamilyInstance(pos, familySymbols[2], StructuralType.NonStructural);
                                                    if (!Configuration.BypassDirectionAbove)
                                                    {
                                                        elbow.Location.Rotate(Line.CreateBound(pos, pos + XYZ.BasisZ), -Math.PI * 5 / 4);
                                                    }
                                                }

                                                angleParam = elbow.LookupParameter("Winkel");
                                                if (angleParam != null)
                                                {
                                                    angleParam.Set(Math.PI / 4);
                                                }

                                                // Re-reads the run's first End connector with the
                                                // same query as before, so the width and height
                                                // written below match the run's profile.
                                                connector = mep.ConnectorManager.Connectors.Cast<Connector>()
                                                        .Where(c => c.ConnectorType == ConnectorType.End).ToList().First();

                                                var paramH = elbow.LookupParameter("Kanal Höhe");
                                                if (paramH is null)
                                                {
                                                    paramH = elbow.LookupParameter("Kanalhöhe");
                                                }
                                                if (paramH != null)
                                                {
                                                    paramH.Set(connector.Height);
                                                }

                                                var paramW = elbow.LookupParameter("Kanal Breite");
                                                if (paramW is null)
                                                {
                                                    paramW = elbow.LookupParameter("Kanalbreite");
                                                }
                                                if (paramW != null)
                                                {
                                                    paramW.Set(connector.Width);
                                                }
                                            }
                                            else
                                            {
                                                // The copy of the second fitting is moved by W and
                                                // turned by -π/4 about the vertical.
                                                var newId = ElementTransformUtils.CopyElement(doc, elbow.Id, translation).First();
                                                elbow = doc.GetElement(newId) as FamilyInstance;
                                                elbow.Location.Rotate(Line.CreateBound(pos, pos + XYZ.BasisZ), -Math.PI / 4);
                                            }

                                            familyInstancesForBypassingChannel.Add(elbow.Id);
                                            trans.Commit();

                                            foreach (var partConnector in elbow.MEPModel.ConnectorManager
                                                .Connectors
                                                .Cast<Connector>()
                                                .Where(c => c.ConnectorType == ConnectorType.End)
                                                .ToList())
                                            {
                                                if (partConnector.CoordinateSystem.BasisZ.IsAlmostEqualTo(
                                                    connectors[1].Item2.CoordinateSystem.BasisZ.Negate(), Eps))
                                                {
                                                    elbowConnector2 = partConnector;
                                                    continue;
                                                }

                                                routingPrefsPartConnector = partConnector;
                                            }

                                            connectors.Add(new Tuple<Connector, Connector, Line>(elbowConnector2, routingPrefsPartConnector, null));

                                            // The fourth fitting brings the bypass back down to
                                            // the run's line.
                                            trans.Start("copy elbow");

                                            if (mep is CableTray &&
                                                familySymbols.Count() > 1)
                                            {
                                                if (rightBypass)
                                                {
                                                    translation = new XYZ(heightToMove, -heightToMove, 0);
                                                    pos += translation;

                                                    // For rightBypass the type is slot 0, or slot 1 when
                                                    // BypassDirectionAbove is set, which is the reverse
                                                    // of the choice for the second fitting.
                                                    var fsWinkel45 = familySymbols[0];
                                                    if (Configuration.BypassDirectionAbove)
                                                    {
                                                        fsWinkel45 = familySymbols[1];
                                                    }

                                                    elbow = doc.Create.NewFamilyInstance(pos, fsWinkel45, StructuralType.NonStructural);
                                                    elbow.Location.Rotate(Line.CreateBound(pos, pos + XYZ.BasisZ), -Math.PI / 4);
                                                }
                                                else if (!Configuration.BypassDirectionAbove)
                                                {
                                                    translation = new XYZ(heightToMove, -heightToMove, 0);
                                                    pos += translation;
                                                    elbow = doc.Create.NewFamilyInstance(pos, familySymbols[2], StructuralType.NonStructural);
                                                    elbow.Location.Rotate(Line.CreateBound(pos, pos + XYZ.BasisZ), -Math.PI / 4);
                                                }
                                                else
                                                {
                                                    translation = new XYZ(heightToMove, heightToMove, 0);
                                                    pos += translation;
                                                    elbow = doc.Create.NewFamilyInstance(pos, familySymbols[2], StructuralType.NonStructural);
                                                    elbow.Location.Rotate(Line.CreateBound(pos, pos + XYZ.BasisZ), -Math.PI);
                                                }

                                                if (elbow != null)
                                                {
                                                    angleParam = elbow.LookupParameter("Winkel");
                                                    if (angleParam != null)
                                                    {
                                                        angleParam.Set(Math.PI / 4);
                                                    }

                                                    connector = mep.ConnectorManager.Connectors.Cast<Connector>()
                                                        .Where(c => c.ConnectorType == ConnectorType.End).ToList().First();
                                                    var paramH = elbow.LookupParameter("Kanal Höhe");
                                                    if (paramH is null)
                                                    {
                                                        paramH = elbow.LookupParameter("Kanalhöhe");
                                                    }
                                                    if (paramH != null)
                                                    {
                                                        paramH.Set(connector.Height);
                                                    }

                                                    var paramW = elbow.LookupParameter("Kanal Breite");
                                                    if (paramW is null)
                                                    {
                                                        paramW = elbow.LookupParameter("Kanalbreite");
                                                    }
                                                    if (paramW != null)
                                                    {
                                                        paramW.Set(connector.Width);
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // Outside the cable-tray case, the third fitting is
                                                // copied, moved by (h, -h) and turned by -π about
                                                // the vertical.
                                                translation = new XYZ(heightToMove, -heightToMove, 0);
                                                pos += translation;
                                                var newId = ElementTransformUtils.CopyElement(doc, elbow.Id, translation).First();
                                                elbow = doc.GetElement(newId) as FamilyInstance;
                                                elbow.Location.Rotate(Line.CreateBound(pos, pos + XYZ.BasisZ), -Math.PI);
                                            }
                                            familyInstancesForBypassingChannel.Add(elbow.Id);
                                            trans.Commit();

                                            foreach (var partConnector in elbow.MEPModel.ConnectorManager
                                                .Connectors
                                                .Cast<Connector>()
                                                .Where(c => c.ConnectorType == ConnectorType.End)
                                                .ToList())
                                            {
                                                if (partConnector.CoordinateSystem.BasisZ.IsAlmostEqualTo(
                                                    connectors[2].Item2.CoordinateSystem.BasisZ.Negate(), Eps))
                                                {
                                                    elbowConnector2 = partConnector;
                                                    continue;
                                                }

                                                routingPrefsPartConnector = partConnector;
                                            }

                                            // From here on, connectors holds four tuples in order
                                            // from the first fitting to the last.
                                            connectors.Add(new Tuple<Connector, Connector, Line>(elbowConnector2, routingPrefsPartConnector, null));

                                            Line curve = mepLine;
                                            XYZ p2 = curve.GetEndPoint(1);
                                            if (!endPoint1.IsAlmostEqualTo(endPointSite1, Eps))
                                            {
                                                Line.CreateBound(endPoint1, endPointSite1);
                                            }

                                            // Rotate Elbows to Bypass Channel
                                            trans.Start("connect MEPCurve");

                                            var angle = 0.0;
                                            // The layout was built along world X, so unless the
                                            // run already points along +X, the whole group is
                                            // turned about an axis through startPos that is
                                            // perpendicular to the run. The cross product is taken
                                            // with world Y when the run lies along ±X, because
                                            // crossing with X there would give a zero vector.
                                            if (!mepLine.Direction.IsAlmostEqualTo(XYZ.BasisX, Eps))
                                            {
                                                XYZ axis = XYZ.Zero;
                                                if (mepLine.Direction.IsAlmostEqualTo(XYZ.BasisX) || mepLine.Direction.IsAlmostEqualTo(XYZ.BasisX.Negate()))
                                                {
                                                    axis = mepLine.Direction.CrossProduct(XYZ.BasisY).Normalize();
                                                }
                                                else
                                                {
                                                    axis = mepLine.Direction.CrossProduct(XYZ.BasisX).Normalize();
                                                }
                                                // up completes a frame with the run direction, and
                                                // the plane below is spanned by the run and up.
                                                XYZ up = axis.CrossProduct(mepLine.Direction).Normalize();

                                                using (Plane plane = Plane.CreateByOriginAndBasis(startPos, mepLine.Direction, up))
                                                {
                                                    // Measures the angle of world X within that plane,
                                                    // counted from the run. Example: a run along +Y
                                                    // gives axis (0, 0, -1), up = +X, projected
                                                    // coordinates (0, 1) and an angle of π/2; turning by
                                                    // -π/2 about (0, 0, -1) carries +X onto +Y.
                                                    var projectedCoordinates = plane.ProjectInto(startPos + XYZ.BasisX);
                                                    angle = Math.Atan2(projectedCoordinates.V, projectedCoordinates.U);
                                                }

                                                ElementTransformUtils.RotateElements(
                                                    doc,
                                                    familyInstancesForBypassingChannel,
                                                    Line.CreateBound(startPos, startPos + axis),
                                                    -angle);
                                            }

                                            // Selects the run's End connectors whose outward axis
                                            // matches the run direction. First() below takes the
                                            // coordinate system of the first one as the
                                            // cross-section frame and throws if none matches.
                                            var connectorsBypassingChannel = mep.ConnectorManager.Connectors
                                                .Cast<Connector>()
                                                .Where(c => c.ConnectorType == ConnectorType.End
                                                    && c.CoordinateSystem.BasisZ.IsAlmostEqualTo(mepLine.Direction, Eps))
                                                .ToList();

                                            // The first fitting placed; its FacingOrientation sets
                                            // the roll for round runs.
                                            var existingFamilyInstance = doc.GetElement(familyInstancesForBypassingChannel[0]) as FamilyInstance;
                                            var routingPrefsPartTransform = connectorsBypassingChannel.First().CoordinateSystem;
                                            XYZ channelDirection = mepLine.Direction;

                                            // Sets the roll about the run axis for rectangular and
                                            // oval runs. It is the angle of the first entry
                                            // connector's BasisX within the cross-section, plus a
                                            // quarter or half turn chosen from where the bypass
                                            // direction lies in that plane, plus a half turn when
                                            // BypassDirectionAbove is set. Example: a direction at
                                            // ±π/2 adds π/2, one near ±π adds π, and one within
                                            // ±π/4 adds nothing.
                                            if (connector.Shape == ConnectorProfileType.Rectangular ||
                                                connector.Shape == ConnectorProfileType.Oval)
                                            {
                                                using (Plane plane = Plane.CreateByOriginAndBasis(startPos, routingPrefsPartTransform.BasisX, routingPrefsPartTransform.BasisY))
                                                {
                                                    var projectedDirection = plane.ProjectInto(startPos + direction);
                                                    double directionAngle = Math.Atan2(projectedDirection.V, projectedDirection.U);
                                                    var projectedCoordinates = plane.ProjectInto(startPos + connectors[0].Item1.CoordinateSystem.BasisX);
                                                    angle = Math.Atan2(projectedCoordinates.V, projectedCoordinates.U);
                                                    if (Math.Abs(directionAngle) > 3 * Math.PI / 4)
                                                    {
                                                        angle += Math.PI;
                                                    }
                                                    else if (Math.Abs(directionAngle) > Math.PI / 4)
                                                    {
                                                        angle += Math.PI / 2;
                                                    }

                                                    if (Configuration.BypassDirectionAbove)
                                                    {
                                                        angle += Math.PI;
                                                    }
                                                }
                                            }
                                            else if (connector.Shape == ConnectorProfileType.Round)
                                            {
                                                // For round runs, the bypass direction is first
                                                // placed in the same cross-section plane.
                                                using (Plane plane = Plane.CreateByOriginAndBasis(startPos, routingPrefsPartTransform.BasisX, routingPrefsPartTransform.BasisY))
                                                {
                                                    var projectedDirection = plane.ProjectInto(startPos + direction);
                                                    double directionAngle = Math.Atan2(projectedDirection.V, projectedDirection.U);
                                                    // A direction in the lower band of the cross-section
                                                    // is flipped. That means V below 0 and an angle
                                                    // whose size is between π/4 and 3π/4, for example
                                                    // -π/2.
                                                    if (projectedDirection.V < 0 &&
                                                        Math.Abs(directionAngle) < 3 * Math.PI / 4 &&
                                                        Math.Abs(directionAngle) > Math.PI / 4)
                                                    {
                                                        direction = direction.Negate();
                                                    }

                                                    // side completes a frame with the flipped direction
                                                    // across the run, and the roll is the first
                                                    // fitting's FacingOrientation measured in that
                                                    // frame, plus π when BypassDirectionAbove is set.
                                                    XYZ side = channelDirection.CrossProduct(direction).Normalize();
                                                    using (Plane facingPlane = Plane.CreateByOriginAndBasis(startPos, direction, side))
                                                    {
                                                        var projectedFacing = facingPlane.ProjectInto(startPos + existingFamilyInstance.FacingOrientation);
                                                        if (Configuration.BypassDirectionAbove)
                                                        {
                                                            angle = Math.PI + Math.Atan2(projectedFacing.V, projectedFacing.U);
                                                        }
                                                        else
                                                        {
                                                            angle = Math.Atan2(projectedFacing.V, projectedFacing.U);
                                                        }
                                                    }
                                                }
                                            }

                                            // Cable-tray fittings are rolled only when rightBypass
                                            // is set, while all other runs are always rolled by
                                            // -angle about the run's axis through startPos.
                                            if (mep is CableTray)
                                            {
                                                if (rightBypass)
                                                {
                                                    ElementTransformUtils.RotateElements(
                                                        doc,
                                                        familyInstancesForBypassingChannel,
                                                        Line.CreateBound(startPos, startPos + channelDirection),
                                                        -angle);
                                                }
                                            }
                                            else
                                            {
                                                ElementTransformUtils.RotateElements(
                                                        doc,
                                                        familyInstancesForBypassingChannel,
                                                        Line.CreateBound(startPos, startPos + channelDirection),
                                                        -angle);
                                            }

                                            // Rotate first Elbow
                                            var diff = 0.0;
                                            // diff is the angle of a BasisX taken from the last
                                            // fitting, measured in the run connector's
                                            // cross-section. It comes from the last entry when the
                                            // first entry's axis matches the run's, and from the
                                            // last exit when that axis matches. When both match
                                            // the exit wins, and when neither matches diff stays
                                            // 0.
                                            if (routingPrefsPartTransform.BasisZ.IsAlmostEqualTo(connectors.First().Item1.CoordinateSystem.BasisZ, Eps))
                                            {
                                                var secondCoodinannateSystem = connectors.Last().Item1.CoordinateSystem;

                                                using (Plane plane = Plane.CreateByOriginAndBasis(routingPrefsPartTransform.Origin, routingPrefsPartTransform.BasisX, routingPrefsPartTransform.BasisY))
                                                {
                                                    var projectedCoordinates = plane.ProjectInto(secondCoodinannateSystem.Origin + secondCoodinannateSystem.BasisX);
                                                    diff = Math.Atan2(projectedCoordinates.V, projectedCoordinates.U);
                                                }
                                            }

                                            if (routingPrefsPartTransform.BasisZ.IsAlmostEqualTo(connectors.Last().Item2.CoordinateSystem.BasisZ, Eps))
                                            {
                                                var secondCoodinannateSystem = connectors.Last().Item2.CoordinateSystem;

                                                using (Plane plane = Plane.CreateByOriginAndBasis(routingPrefsPartTransform.Origin, routingPrefsPartTransform.BasisX, routingPrefsPartTransform.BasisY))
                                                {
                                                    var projectedCoordinates = plane.ProjectInto(secondCoodinannateSystem.Origin + secondCoodinannateSystem.BasisX);
                                                    diff = Math.Atan2(projectedCoordinates.V, projectedCoordinates.U);
                                                }
                                            }

                                            var connectorsPipeOrCableFirst = connectors[1].Item1;
                                            var connectorsPipeOrCableLast = connectors[0].Item2;
                                            // Folding |diff| into [0, π) reduces it to whether the
                                            // profile is turned a quarter or not. Example: diff =
                                            // -π gives normDiff 0, so height and width stay as
                                            // they are; diff = π/2 gives π/2, so they swap. The
                                            // second IsZero test catches values just below π.
                                            var normDiff = Math.Abs(diff) % Math.PI;

                                            if (connectorsBypassingChannel.First().Shape == ConnectorProfileType.Rectangular ||
                                                connectorsBypassingChannel.First().Shape == ConnectorProfileType.Oval)
                                            {
                                                if (Util.IsZero(normDiff, Eps) ||
                                                    Util.IsZero(normDiff - Math.PI, Eps))
                                                {
                                                    channelHeight = connectorsBypassingChannel.First().Height;
                                                    channelWidth = connectorsBypassingChannel.First().Width;
                                                }
                                                else
                                                {
                                                    channelHeight = connectorsBypassingChannel.First().Width;
                                                    channelWidth = connectorsBypassingChannel.First().Height;
                                                }
                                            }

                                            // Writes the sizes to all four fittings. "b" or "Kanal
                                            // Höhe" receives channelWidth, and "a" or "Kanal
                                            // Breite" receives channelHeight; a fitting lacking
                                            // both names of a pair keeps that size.
                                            for (int i = 0; i < connectors.Count; i++)
                                            {
                                                var paramWgh = connectors[i].Item1.Owner.LookupParameter("b");
                                                if (paramWgh is null)
                                                {
                                                    paramWgh = connectors[i].Item1.Owner.LookupParameter("Kanal Höhe");
                                                }
                                                if (paramWgh != null)
                                                {
                                                    paramWgh.Set(channelWidth);
                                                }

                                                var paramHgw = connectors[i].Item1.Owner.LookupParameter("a");
                                                if (paramHgw is null)
                                                {
                                                    paramHgw = connectors[i].Item1.Owner.LookupParameter("Kanal Breite");
                                                }
                                                if (paramHgw != null)
                                                {
                                                    paramHgw.Set(channelHeight);
                                                }
                                            }

                                            // Three segments join the four fittings: up, across
                                            // and down. Each runs from the exit of fitting i-1 to
                                            // the entry of fitting i.
                                            for (int i = 1; i < connectors.Count; i++)
                                            {
                                                // Each segment is a copy of the run, so it keeps the
                                                // run's type and parameters. The copy is shifted
                                                // from the bypass start toward the segment start,
                                                // and its location line is then replaced outright.
                                                XYZ vector = connectors[i - 1].Item2.Origin - elbowConnector1.Origin;

                                                ElementId newId = ElementTransformUtils.CopyElement(doc, mep.Id, vector).First();
                                                MEPCurve mepCurveNew = doc.GetElement(newId) as MEPCurve;
                                                Line usedCurveNew = Line.CreateBound(connectors[i - 1].Item2.Origin, connectors[i].Item1.Origin);

                                                if (mepCurveNew != null)
                                                {
                                                    (mepCurveNew.Location as LocationCurve).Curve = usedCurveNew;

                                                    // Reads the end connectors of the new segment after
                                                    // its line was set, so their origins sit on the two
                                                    // fitting connectors.
                                                    var connectorsNew = mepCurveNew.ConnectorManager.Connectors
                                                        .Cast<Connector>()
                                                        .Where(c => c.ConnectorType == ConnectorType.End)
                                                        .ToList();
                                                    foreach (Connector c in connectorsNew)
                                                    {
                                                        // Reset on each end so that the two candidates are
                                                        // always the exit of fitting i-1 and the entry of
                                                        // fitting i.
                                                        connectorsPipeOrCableFirst = connectors[i].Item1;
                                                        connectorsPipeOrCableLast = connectors[i - 1].Item2;
                                                        // An end is connected to a fitting connector only
                                                        // when it faces opposite that connector and sits on
                                                        // its origin. Both tests are needed, because the two
                                                        // ends of a segment lie at different points with
                                                        // opposite axes.
                                                        if (c.CoordinateSystem.BasisZ.IsAlmostEqualTo(connectorsPipeOrCableLast.CoordinateSystem.BasisZ.Negate(), Eps)
                                                            && c.Origin.IsAlmostEqualTo(connectorsPipeOrCableLast.Origin, Eps))
                                                        {
                                                            using (Plane plane = Plane.CreateByOriginAndBasis(
                                                                connectorsPipeOrCableLast.Origin,
                                                                connectorsPipeOrCableLast.CoordinateSystem.BasisX,
                                                                connectorsPipeOrCableLast.CoordinateSystem.BasisY))
                                                            {
                                                                var projectedCoordinates = plane.ProjectInto(c.CoordinateSystem.BasisY);
                                                                var diffBasic = Math.Atan2(projectedCoordinates.V, projectedCoordinates.U);
                                                                var basis = (mepCurveNew.Location as LocationCurve).Curve as Line;
                                                                c.ConnectTo(connectorsPipeOrCableLast);
                                                            }
                                                        }
                                                        else if (c.CoordinateSystem.BasisZ.IsAlmostEqualTo(connectorsPipeOrCableFirst.CoordinateSystem.BasisZ.Negate(), Eps)
                                                            && c.Origin.IsAlmostEqualTo(connectorsPipeOrCableFirst.Origin, Eps))
                                                        {
                                                            // The segment's other end joins the entry of the
                                                            // next fitting, closing that step of the chain.
                                                            c.ConnectTo(connectorsPipeOrCableFirst);
                                                        }
                                                    }
                                                }
                                            }

                                            // Exit of the fourth fitting; together with
                                            // elbowConnector1, it marks the two open ends of the
                                            // bypass.
                                            var lastConnector = connectors.Last().Item2;

                                            if (elbowConnector1 != null && mep != null)
                                            {
                                                // CAx_Util.InsertGap receives the original run and
                                                // these two connectors, inside the same transaction
                                                // as the new segments.
                                                CAx_Util.InsertGap(doc, mep, new List<Connector>() { elbowConnector1, lastConnector });
                                            }

                                            // Last step of the run; the group is assimilated only
                                            // after this commit.
                                            trans.Commit();
                                        }

                                        // Merges the committed steps into one undo entry. If an
                                        // exception skips this line, disposing the group rolls
                                        // back every step for this run.
                                        byPassTransactionGroup.Assimilate();
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
            {
                // Reached when the user cancels a pick. The cancellation is logged, and Revit
                // receives Cancelled.
                log.Error("Error: ", ex);
                return Result.Cancelled;
            }
            catch (Exception ex)
            {
                // Any other exception is written to the Trace listeners with a timestamp, its
                // message and an indented stack trace; Flush pushes it out before Revit receives
                // Failed.
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();

                return Result.Failed;
            }

            // Reached after every picked run was either given a bypass or skipped.
            return Result.Succeeded;
        }
    }
}
