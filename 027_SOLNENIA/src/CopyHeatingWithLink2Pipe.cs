/*
 * Copies the chain of fittings and pipes that links one picked heating unit to its supply and
 * return piping onto other picked units, then connects each copy into nearby hydronic pipes. Run
 * collects the template unit's connection lines with getHeatingConnectionLine and copies them to
 * each target, shifted by the offset between matching connectors and mirrored when the hand flip
 * differs. It then passes each copy to connectNewLine, which turns the copy to face the target
 * connector and moves each tee onto the nearest pipe of the same system type. There, insertGap
 * splits that pipe, and a fitting can also be placed over crossing pipes through InsertGap2. Every
 * step runs in its own transaction inside one transaction group, while FailureProcessor is
 * subscribed to remove disconnect warnings. The static TeePlane carries the latest tee's plane
 * from the tee step to the fitting rotation.
 */
namespace SOLNENIA
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Linq;
    using System.Windows;

    using log4net;

    using Autodesk.Revit.UI;
    using Autodesk.Revit.UI.Selection;
    using Autodesk.Revit.DB;
    using Autodesk.Revit.DB.ExtensibleStorage;
    using Autodesk.Revit.DB.Mechanical;
    using Autodesk.Revit.DB.Plumbing;
    using Autodesk.Revit.DB.Electrical;
    using Autodesk.Revit.Attributes;
    using Autodesk.Revit.DB.Structure;
    using Autodesk.Revit.DB.Events;

	using DalroMex;
    
    using SOLNENIA.Resources;

    /// <summary>
    /// Manual mode means Revit opens no transaction for the command, so every change below runs
    /// inside a Transaction the code starts and commits itself.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    public class CopyHeatingWithLink2Pipe : IExternalCommand
    {
        /// <summary>
        /// Only the two cancellation handlers write to this logger; all other exceptions in the
        /// class go to Trace instead.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(CopyElements));

        /// <summary>
        /// Tolerance passed to every IsAlmostEqualTo call in the class, both for connector axis
        /// directions and for point positions.
        /// </summary>
        private const double Eps = 0.0001;

        /// <summary>
        /// Static, so it is shared across calls: connectNewLine writes it while handling a tee and
        /// reads it later when rotating a newly placed fitting.
        /// </summary>
        private static Plane TeePlane { get; set; }

        /// <summary>
        /// Set by Run to a list holding just the active document.
        /// </summary>
        private IEnumerable<Document> m_docList;

        public Autodesk.Revit.UI.Result Execute(
          ExternalCommandData commandData,
          ref string message,
          ElementSet elements)
        {
            // With no valid licence the command ends as Cancelled before it reads the selection or
            // changes the document.
            if (false == Manager.Instance.IsValidLicense(false))
            {
                return Result.Cancelled;
            }

            return Run(commandData);
        }

        /// <summary>
        /// The command after the licence check.
        /// </summary>
        internal Result Run(ExternalCommandData commandData)
        {
            // The UI application supplies both the active document for the picks and the
            // application object whose FailuresProcessing event is hooked below.
            UIApplication uiApp = commandData.Application;
            UIDocument uiDoc = uiApp.ActiveUIDocument;
            Autodesk.Revit.ApplicationServices.Application app = uiApp.Application;
            Document doc = uiDoc.Document;
            m_docList = new List<Document>() { doc };

            try
            {
                Selection sel = uiDoc.Selection;
                // The current selection is read here before the prompts start.
                List<ElementId> selectionElementIds = uiDoc.Selection.GetElementIds().ToList();

                // The same filter object restricts the template pick and the later target picks;
                // it is only replaced by a pipe filter after the targets are chosen.
                ISelectionFilter filter = new MechanicalEquipmentSelectionFilter(doc);

                // The first pick is the template unit whose connection lines are copied. Pressing
                // Esc in any PickObject or PickObjects call throws OperationCanceledException,
                // which the first catch turns into Cancelled.
                Reference ElementReference = sel.PickObject(ObjectType.Element, filter, VelvaTro.SelectHeating);
                Element element = uiDoc.Document.GetElement(ElementReference);
                List<ElementId> ncElementIds = new List<ElementId>();

                // A pick that is not a family instance skips all work, and the command still
                // returns Succeeded.
                if (element is FamilyInstance finst)
                {
                    // The handler is attached before any transaction runs and removed in the
                    // finally block, so it is active only while this command runs.
                    app.FailuresProcessing += FailureProcessor;
                    ConnectorSet conns = finst.MEPModel.ConnectorManager.Connectors;
                    List<ElementId> heatingSupplyEleIds = null, heatingReturnEleIds = null;
                    Connector heatingSupplyConnBox = null, heatingReturnConnBox = null, supplyStartConn = null, returnStartConn = null;
                    XYZ heatingSupplyOrg = null; XYZ heatingReturnOrg = null;

                    // Each connector of the template is classified by pipe system type, and
                    // connectors of any other type are ignored. If a unit had two supply
                    // connectors, the values from the last one would remain.
                    ConnectorSetIterator cniter = conns.ForwardIterator();
                    while (cniter.MoveNext())
                    {
                        Connector conn = cniter.Current as Connector;
                        if (conn.PipeSystemType == PipeSystemType.SupplyHydronic)
                        {
                            heatingSupplyOrg = conn.Origin;
                            supplyStartConn = conn;
                            // Walks from the supply connector to the first elbow and returns the
                            // ids found, elbow first. The out parameter receives the connector
                            // next to the unit, not the one at the elbow.
                            heatingSupplyEleIds = getHeatingConnectionLine(conn, out heatingSupplyConnBox);
                            if (heatingSupplyEleIds.Any())
                            {
                                if (false == heatingSupplyConnBox.CoordinateSystem.BasisY.IsAlmostEqualTo(conn.CoordinateSystem.BasisY, Eps))
                                {
                                    XYZ basis = heatingSupplyConnBox.CoordinateSystem.BasisY;
                                    XYZ bas = conn.CoordinateSystem.BasisY;
                                    var angle = Math.Atan2(bas.Y, bas.X);
                                }
                                ncElementIds.AddRange(heatingSupplyEleIds);
                            }
                        }
                        else if (conn.PipeSystemType == PipeSystemType.ReturnHydronic)
                        {
                            // The return branch records the same three values as the supply
                            // branch: the connector origin used later as the copy offset base, the
                            // connector itself, and the return line's element ids.
                            heatingReturnOrg = conn.Origin;
                            returnStartConn = conn;
                            heatingReturnEleIds = getHeatingConnectionLine(cniter.Current as Connector, out heatingReturnConnBox);
                            if (heatingReturnEleIds.Any())
                            {
                                if (false == heatingReturnConnBox.CoordinateSystem.BasisY.IsAlmostEqualTo(conn.CoordinateSystem.BasisY, Eps))
                                {
                                    XYZ basis = heatingReturnConnBox.CoordinateSystem.BasisY;
                                    XYZ bas = conn.CoordinateSystem.BasisY;
                                    var angle = Math.Atan2(bas.Y, bas.X);
                                }
                                ncElementIds.AddRange(heatingReturnEleIds);
                            }
                        }
                    }
                    // Only a unit placed by a point goes on to the target picks; otherwise the
                    // command ends without copying anything.
                    LocationPoint locPt = element.Location as LocationPoint;
                    if (null != locPt)
                    {
                        XYZ pt = locPt.Point;
                        IList<Reference> refs = null;
                        // Both branches leave refs as a list, so the copy loop below treats one
                        // target and many targets the same way.
                        if (Data.ConnectMultiselect)
                        {
                            refs = sel.PickObjects(ObjectType.Element, filter, VelvaTro.SelectMultipleHeatings);
                        }
                        else
                        {
                            ElementReference = sel.PickObject(ObjectType.Element, filter, VelvaTro.SelectOneHeating);
                            refs = new List<Reference> { ElementReference };
                        }

                        List<Pipe> connPipes = new List<Pipe>();
                        // When pipes are not searched automatically, the user picks the pipes the
                        // tees should join. This list later limits findNearestPipes2Tee and grows
                        // with each pipe that insertGap creates.
                        if (false == Data.AutoFindPipe)
                        {
                            filter = new PipeSelectionFilter();
                            IList<Reference> csRefs = sel.PickObjects(ObjectType.Element, filter, VelvaTro.SelectConnectedChannels);
                            // Each picked pipe is sorted by the system type of its first
                            // connector. A pipe that is neither supply nor return is dropped and
                            // sets neither flag.
                            bool hw = false, hr = false;
                            foreach (Reference r in csRefs)
                            {
                                Pipe pipe = uiDoc.Document.GetElement(r) as Pipe;
                                if (pipe.ConnectorManager.Connectors.Cast<Connector>().First().PipeSystemType == PipeSystemType.SupplyHydronic)
                                {
                                    hw = true;
                                    connPipes.Add(pipe);
                                }
                                if (pipe.ConnectorManager.Connectors.Cast<Connector>().First().PipeSystemType == PipeSystemType.ReturnHydronic)
                                {
                                    hr = true;
                                    connPipes.Add(pipe);
                                }
                            }
                            // In single-target mode exactly one supply pipe and one return pipe
                            // must be picked. For example, two supply pipes give hw true and hr
                            // false, which throws. In multi-target mode any count is allowed as
                            // long as both types are present. The exception reaches the general
                            // catch, so the command returns Failed before the transaction group
                            // starts.
                            if (false == Data.ConnectMultiselect)
                            {
                                if (2 != connPipes.Count || (false == hw || false == hr))
                                {
                                    throw new Exception(VelvaTro.SelectionContainsMoreThanTwoElements);
                                }
                            }
                            else
                            {
                                if (false == hw || false == hr)
                                {
                                    throw new Exception(VelvaTro.SelectionContainsMoreThanTwoElements);
                                }
                            }
                        }
                        // All transactions below belong to this group. If an exception escapes
                        // before Assimilate, disposing the started group rolls all of them back.
                        using (TransactionGroup tg = new TransactionGroup(doc))
                        {
                            tg.Start("connect selected Heatings");

                            // Each target reference is handled in turn; the template unit may
                            // itself be among them.
                            foreach (Reference r in refs)
                            {
                                element = uiDoc.Document.GetElement(r);
                                List<ElementId> newHsElementIds = null, newHrElementIds = null;
                                Connector bhConn = null;

                                if (element is FamilyInstance bhfinst )
                                {
                                    // The target's connectors are split by system type in the same
                                    // way as the template's, so a supply line is only copied to a
                                    // supply connector.
                                    ConnectorSetIterator cniter1 = bhfinst.MEPModel.ConnectorManager.Connectors.ForwardIterator();

                                    while (cniter1.MoveNext())
                                    {
                                        bhConn = cniter1.Current as Connector;
                                        if (bhConn.PipeSystemType == PipeSystemType.SupplyHydronic)
                                        {
                                            XYZ bhOrg = bhConn.CoordinateSystem.Origin;
                                            if (null != bhOrg)
                                            {
                                                // The copy offset is the target connector's origin
                                                // minus the template's matching connector origin.
                                                // For example, a template supply connector at
                                                // (0,0,1) and a target supply connector at (5,2,1)
                                                // give (5,2,0), so the copied line starts at the
                                                // same spot relative to the target.
                                                XYZ vector = bhOrg - heatingSupplyOrg;
                                                using (Transaction tt = new Transaction(doc))
                                                {
                                                    tt.Start("copy heating");
                                                    
                                                    // All elements of the template supply line are
                                                    // copied at once, so their connections to each other
                                                    // are kept in the copy.
                                                    newHsElementIds = ElementTransformUtils.CopyElements(doc, heatingSupplyEleIds, vector) as List<ElementId>;

                                                    // Spiegelung
                                                    if (finst.HandFlipped != bhfinst.HandFlipped
                                                        && true == ElementTransformUtils.CanMirrorElements(doc, newHsElementIds))
                                                    {
                                                        // When the two units differ in hand flip, the copy
                                                        // is mirrored in a plane through the target
                                                        // connector whose normal is the target's hand
                                                        // orientation. If the API reports that the elements
                                                        // can't be mirrored, the copy stays as it is.
                                                        Plane plane = Plane.CreateByNormalAndOrigin(bhfinst.HandOrientation, bhOrg);
                                                        ElementTransformUtils.MirrorElements(doc, newHsElementIds, plane, false);
                                                    }
                                                    // The copy transaction must be committed first,
                                                    // because connectNewLine starts its own transactions
                                                    // and only one transaction can be open at a time.
                                                    tt.Commit();
                                                }

                                                // The template connector is passed as the source and
                                                // the target connector as the destination;
                                                // connectNewLine compares their axes and flip states
                                                // to orient the copy.
                                                connectNewLine(doc, supplyStartConn, bhConn, newHsElementIds, connPipes);
                                            }
                                        }
                                        else if (bhConn.PipeSystemType == PipeSystemType.ReturnHydronic)
                                        {
                                            XYZ bhOrg = bhConn.CoordinateSystem.Origin;
                                            if (null != bhOrg)
                                            {
                                                // The return line uses the template's return
                                                // connector origin as its base, so the supply and
                                                // return copies are each placed relative to their
                                                // own connectors.
                                                XYZ vector = bhOrg - heatingReturnOrg;
                                                using (Transaction tt = new Transaction(doc))
                                                {
                                                    tt.Start("copy heating");
                                                    
                                                    newHrElementIds = ElementTransformUtils.CopyElements(doc, heatingReturnEleIds, vector) as List<ElementId>;

                                                    // Spiegelung
                                                    if (finst.HandFlipped != bhfinst.HandFlipped
                                                        && true == ElementTransformUtils.CanMirrorElements(doc, newHrElementIds))
                                                    {
                                                        // Same mirror rule as for the supply copy, applied
                                                        // to the return copy.
                                                        Plane plane = Plane.CreateByNormalAndOrigin(bhfinst.HandOrientation, bhOrg);
                                                        ElementTransformUtils.MirrorElements(doc, newHrElementIds, plane, false);
                                                    }
                                                    tt.Commit();
                                                }

                                                // The return copy is connected in the same way, with
                                                // the return start connector as the source.
                                                connectNewLine(doc, returnStartConn, bhConn, newHrElementIds, connPipes);
                                            }
                                        }
                                    }
                                }
                                foreach (ElementId id in newHsElementIds)
                                {
                                    if (id == ElementId.InvalidElementId)
                                        continue;
                                    doc.GetElement(id);
                                }
                            }
                            // Merges all transactions of the run into one undo step.
                            tg.Assimilate();
                        }
                    }
                }
            }

            catch (Autodesk.Revit.Exceptions.OperationCanceledException ex) //用户取消提交数据
            {
                // Reached when the user cancels a pick; the event handler is still removed by the
                // finally block.
                log.Error("Error: ", ex);
                return Result.Cancelled;
            }

            catch (Exception ex)
            {
                // Any other error is written to Trace with a timestamp and stack trace, and the
                // command reports Failed.
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();

                return Result.Failed;
            }
            finally
            {
                // Runs on every exit path, including the returns inside the catch blocks, so the
                // handler never outlives the command.
                app.FailuresProcessing -= FailureProcessor;
            }
            // Also reached when no target unit was processed, for example when the template is not
            // point based.
            return Result.Succeeded;
        }

        /// <summary>
        /// Find Concept-level MEPCurve
        /// </summary>
        /// <param name="mepCurve"></param>
        /// <returns></returns>
        public static Curve FindMEPCurveCurve(MEPCurve mepCurve)
        {
            IList<XYZ> pts = new List<XYZ>();
            ConnectorSetIterator iter = mepCurve.ConnectorManager.Connectors.ForwardIterator();
            while (iter.MoveNext())
            {
                Connector conn = iter.Current as Connector;
                pts.Add(conn.Origin);
            }
            // Uses the first two connector origins, so the curve needs at least two connectors.
            // MakeUnbound turns the segment into an infinite line along the pipe axis, so points
            // beyond the pipe ends also lie on it.
            Line line = Line.CreateBound(pts.ElementAt(0), pts.ElementAt(1));
            line.MakeUnbound();
            return line;
        }

        /// <summary>
        /// connect New branches？
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="sourceConn"></param>
        /// <param name="destConn"></param>
        /// <param name="elementIds"></param>
        /// <param name="connPipes"></param>
        private static void connectNewLine(Document doc, Connector sourceConn, Connector destConn, List<ElementId> elementIds, List<Pipe> connPipes)
        {
            // Works in two passes over the copied elements. The first pass connects the copy's
            // free end to the target connector and rotates or mirrors it into place, moves each
            // tee onto a nearby pipe, and notes any fitting of the selected bypass family. The
            // second pass places or moves that fitting where the copied pipes cross other pipes.
            Connector conn = null;
            Pipe nearestPipe = null;
            FamilyInstance bp_finst = null;
            List<Pipe> linePipes = new List<Pipe>();
            TeePlane = null;

            // Errors in the first pass are traced and swallowed, so the second pass still runs on
            // whatever was connected.
            try
            {
                foreach (ElementId id in elementIds)
                {
                    Element ele = doc.GetElement(id);
                    if (ele is Pipe pipe)
                    {
                        linePipes.Add(pipe);
                        // A copied pipe with exactly one unused connector is the open end of the
                        // copy, the one that must meet the target connector.
                        if (pipe.ConnectorManager.UnusedConnectors.Size == 1)
                        {
                            using (Transaction tt = new Transaction(doc))
                            {
                                tt.Start("connect pipe");
                                // Only End connectors are considered, and First throws if the
                                // single unused connector is of another type.
                                conn = pipe.ConnectorManager.UnusedConnectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList().First();
                                // ConnectTo only links the connectors logically; the rotations and
                                // mirror below bring the geometry into line.
                                destConn.ConnectTo(conn);
                                XYZ vb = XYZ.BasisZ;
                                // A vertical axis through the target connector, so both rotations
                                // below turn the whole copy in plan about that point.
                                Line axis = Line.CreateBound(destConn.CoordinateSystem.Origin, destConn.CoordinateSystem.Origin + vb);
                                // The copy is turned until the pipe end faces against the target
                                // connector. Only the X and Y parts of the vectors enter atan2, so
                                // the angle is a plan angle. For example, a reversed target Z of
                                // (0,1,0) gives π/2 and a pipe end Z of (1,0,0) gives 0, so the
                                // copy turns π/2 counterclockwise.
                                if (false == conn.CoordinateSystem.BasisZ.IsAlmostEqualTo(destConn.CoordinateSystem.BasisZ.Negate(), Eps))
                                {
                                    XYZ vector = conn.CoordinateSystem.BasisZ;
                                    XYZ vectorB = destConn.CoordinateSystem.BasisZ.Negate();
                                    double RotationAngle = Math.Atan2(vectorB.Y, vectorB.X);

                                    RotationAngle -= Math.Atan2(vector.Y, vector.X);

                                    ElementTransformUtils.RotateElements(doc, elementIds, axis, RotationAngle);
                                }
                                // A second plan turn aligns the template and target connectors' Y
                                // axes. For example, a source Y of (1,0,0) and a target Y of
                                // (0,-1,0) give -π/2 - 0 = -π/2.
                                if (false == sourceConn.CoordinateSystem.BasisY.IsAlmostEqualTo(destConn.CoordinateSystem.BasisY, Eps))
                                {
                                    XYZ vb2 = destConn.CoordinateSystem.BasisY;
                                    XYZ vector2 = sourceConn.CoordinateSystem.BasisY;
                                    double RotationAngle1 = Math.Atan2(vb2.Y, vb2.X);

                                    RotationAngle1 -= Math.Atan2(vector2.Y, vector2.X);

                                    ElementTransformUtils.RotateElements(doc, elementIds, axis, RotationAngle1);
                                }
                                // When the two units differ in facing flip, the copy is mirrored
                                // in a plane through the target connector whose normal is that
                                // connector's X axis. Both connector owners are cast to
                                // FamilyInstance here.
                                if ((sourceConn.Owner as FamilyInstance).FacingFlipped != (destConn.Owner as FamilyInstance).FacingFlipped
                                    && true == ElementTransformUtils.CanMirrorElements(doc, elementIds))
                                {
                                    ElementTransformUtils.MirrorElements(doc, elementIds,
                                    Plane.CreateByNormalAndOrigin(destConn.CoordinateSystem.BasisX, destConn.Origin), false);
                                }
                                tt.Commit();
                            }
                        }
                    }
                    else if (ele is FamilyInstance finst)
                    {
                        // End connectors of a fitting are split into connected ones (the last such
                        // one is kept in conCor) and free ones. The number of free ends decides
                        // below whether the fitting is the line's open end or a tee.
                        List<Connector> connectors = new List<Connector>();
                        List<Connector> conConnectors = new List<Connector>();
                        Connector conCor = null;
                        foreach (Connector c in finst.MEPModel.ConnectorManager.Connectors)
                        {
                            if (c.ConnectorType == ConnectorType.End)
                            {
                                if (c.IsConnected)
                                {
                                    conCor = c;
                                }
                                else
                                {
                                    conConnectors.Add(c);
                                }
                            }
                        }

                        // One free end means this fitting is the open end of the copy. It is
                        // connected and turned like the pipe case, but about an axis through its
                        // own connector, with the angle taken as the target Z plan angle minus
                        // that of the reversed fitting Z.
                        if (conConnectors.Any() && conConnectors.Count == 1)
                        {
                            using (Transaction tt = new Transaction(doc))
                            {
                                tt.Start("connect pipe");
                                conn = conConnectors.First();
                                destConn.ConnectTo(conn);
                                XYZ vb = XYZ.BasisZ;
                                Line axis = Line.CreateBound(conn.CoordinateSystem.Origin, conn.CoordinateSystem.Origin + vb);
                                if (false == destConn.CoordinateSystem.BasisZ.IsAlmostEqualTo(conn.CoordinateSystem.BasisZ.Negate(), Eps))
                                {
                                    XYZ vector = destConn.CoordinateSystem.BasisZ;
                                    XYZ vectorB = conn.CoordinateSystem.BasisZ.Negate();
                                    double RotationAngle = Math.Atan2(vector.Y, vector.X);

                                    RotationAngle -= Math.Atan2(vectorB.Y, vectorB.X);

                                    ElementTransformUtils.RotateElements(doc, elementIds, axis, RotationAngle);
                                }
                                if ((sourceConn.Owner as FamilyInstance).FacingFlipped != (destConn.Owner as FamilyInstance).FacingFlipped
                                    && true == ElementTransformUtils.CanMirrorElements(doc, elementIds))
                                {
                                    ElementTransformUtils.MirrorElements(doc, elementIds,
                                    Plane.CreateByNormalAndOrigin(destConn.CoordinateSystem.BasisX, destConn.Origin), false);
                                }
                                tt.Commit();
                            }
                        }
                        else if (conConnectors.Any() && conConnectors.Count == 2)
                        {
                            // Two free ends mark a tee. Its centre is found by projecting the
                            // connected end onto the line through the two free ends; for example,
                            // free ends at (0,0,0) and (2,0,0) with the connected end at (1,1,0)
                            // give (1,0,0). This step needs the tee to have a connected end.
                            XYZ newOrigin = ClosestPointOnLine(conConnectors.First().Origin, conConnectors.Last().Origin, conCor.Origin);

                            // TeePlane is cleared for each run and overwritten for every tee
                            // handled. The bypass rotation further down reads it, so that rotation
                            // uses the plane of this run's most recently processed tee.
                            TeePlane = Plane.CreateByOriginAndBasis(newOrigin, conConnectors.First().CoordinateSystem.BasisX,
                                                            conConnectors.First().CoordinateSystem.BasisY);
                            // Finds a pipe of the same system type as the target connector that
                            // crosses the tee's plane closest to the tee centre; nearestPoint
                            // receives that crossing.
                            nearestPipe = findNearestPipes2Tee(doc, destConn.PipeSystemType, newOrigin, TeePlane, elementIds, out XYZ nearestPoint, connPipes);
                            if (null != nearestPipe)
                            {
                                using (Transaction tt = new Transaction(doc))
                                {
                                    tt.Start("move element");
                                    // The tee is moved by the gap between its centre and the
                                    // crossing point, so its run lies on the found pipe before the
                                    // pipe is split.
                                    XYZ vector = nearestPoint - newOrigin;
                                    ElementTransformUtils.MoveElement(doc, finst.Id, vector);
                                    tt.Commit();
                                }
                                // The found pipe is split around the tee's two free ends.
                                // connPipes is passed by reference so the new pipe piece is added
                                // to it.
                                insertGap(doc, nearestPipe, conConnectors, ref connPipes);
                            }
                        }
                        else if(finst.Symbol.Family.Name == Data.SelectedBypassFamilyName)
                        {
                            // A fitting of the selected bypass family is only remembered; if the
                            // copy holds several, the last one is used in the second pass.
                            bp_finst = finst;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, e.Message));
                Trace.Indent();
                Trace.WriteLine(e.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }

            // The second pass looks only at pipes of the copied line, so fittings in the copy take
            // part only through the remembered bypass instance.
            try
            {
                for (int i = 0; i < linePipes.Count; i++)
                {
                    // For each copied pipe, the pipe ids returned by this check are matched
                    // against it; ids that are not pipes or have no curve location are skipped
                    // below.
                    var newEleIds = CAx_Util.ExecuteElementCheck(doc, linePipes[i], null);
                    if (newEleIds.Any())
                    {
                        foreach (ElementId newEleId in newEleIds)
                        {
                            Pipe p = doc.GetElement(newEleId) as Pipe;
                            if (null == p)
                                continue;
                            LocationCurve pcLoc = p.Location as LocationCurve;
                            if (null == pcLoc)
                                continue;
                            LocationCurve ncLoc = linePipes[i].Location as LocationCurve;
                            if (null != ncLoc)
                            {
                                Line pcLine = pcLoc.Curve as Line;
                                if (null != pcLine)
                                {
                                    Line ncLine = ncLoc.Curve as Line;
                                    if (null != ncLine)
                                    {
                                        XYZ intersectionPoint, pointTmp;
                                        // Both locations must be straight lines. The computed
                                        // intersectionPoint is where the bypass fitting is moved
                                        // to or placed; the second out value is not used.
                                        CAx_Util.CalculateLineLineIntersection(pcLine, ncLine, out intersectionPoint, out pointTmp);

                                        // If the copy already holds a bypass fitting, it is moved
                                        // to the crossing point and flipped if needed, and
                                        // continue skips creating a new one.
                                        if (null != bp_finst)
                                        {
                                            using (Transaction tt = new Transaction(doc))
                                            {
                                                tt.Start("create bow");
                                                // The bypass instance must have at least two End
                                                // connectors, each joined to another element, or the
                                                // First calls throw and the second pass ends in its
                                                // catch.
                                                List<Connector> bypassConns = bp_finst.MEPModel.ConnectorManager.Connectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList();
                                                Connector ncConn = bypassConns[0].AllRefs.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End && c.Owner.Id != bypassConns[0].Owner.Id).ToList().First();
                                                Connector p_ncConn = ncConn.ConnectorManager.Connectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End && c != ncConn).ToList().First();
                                                Connector pConn = bypassConns[1].AllRefs.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End && c.Owner.Id != bypassConns[0].Owner.Id).ToList().First();
                                                Connector p_pConn = ncConn.ConnectorManager.Connectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End && c != ncConn).ToList().First();

                                                // Moving by the crossing point minus the current
                                                // location puts the fitting's insertion point
                                                // exactly on the crossing.
                                                bp_finst.Location.Move(intersectionPoint - (bp_finst.Location as LocationPoint).Point);
                                                // When the bypass is not meant to sit on top, it is
                                                // turned half a turn about the axis of its first
                                                // connector.
                                                if (false == Data.BypassOnTop)
                                                {
                                                    Line axisBypassCenter = Line.CreateBound(bypassConns[0].CoordinateSystem.Origin, bypassConns[0].CoordinateSystem.Origin + bypassConns[0].CoordinateSystem.BasisZ);
                                                    bp_finst.Location.Rotate(axisBypassCenter, Math.PI);
                                                }

                                                tt.Commit();
                                            }
                                            continue;
                                        }

                                        // A new fitting is only created when bypasses are enabled
                                        // and a family with the selected name exists; with no
                                        // match the switch does nothing.
                                        if (Data.WithBypass)
                                        {
                                            var familyName = Data.SelectedBypassFamilyName;
                                            using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                                            {
                                                var items = from Family f in collector.OfClass(typeof(Family))
                                                            where f.Name == familyName
                                                            select f;

                                                switch (items.Count())
                                                {
                                                    case 0:
                                                        break;
                                                    default:

                                                        // Among that family's types, the one named "Muffen"
                                                        // in the pipe fitting category is used; First throws
                                                        // if there is none, and the catch below traces it.
                                                        var filter = new FamilySymbolFilter(items.First().Id);
                                                        using (FilteredElementCollector collector2 = new FilteredElementCollector(doc))
                                                        {
                                                            var filteredCollector2 = collector2.WherePasses(filter);
                                                            filteredCollector2.WherePasses(filter);

                                                            var fs = from FamilySymbol f in filteredCollector2 where f.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeFitting && f.Name == "Muffen" select f;
                                                            FamilySymbol notYetActivatedType = fs.First();
                                                            using (Transaction transaction = new Transaction(doc))
                                                            {
                                                                transaction.Start("create bow");
                                                                // A family type must be active before an instance of
                                                                // it can be placed.
                                                                if (!notYetActivatedType.IsActive)
                                                                {
                                                                    notYetActivatedType.Activate();
                                                                }

                                                                // The instance is placed at the crossing point and
                                                                // committed at once, so the document is regenerated
                                                                // before its connectors are read.
                                                                var bp_finst_create = doc.Create.NewFamilyInstance(intersectionPoint, notYetActivatedType, StructuralType.NonStructural);
                                                                transaction.Commit();

                                                                List<Connector> bypassConns = bp_finst_create.MEPModel.ConnectorManager.Connectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList();
                                                                // The line between the fitting's first and last End
                                                                // connectors gives its current run direction, used
                                                                // for the plan alignment in the else branch below.
                                                                Line bypassConnectL = Line.CreateBound(bypassConns.First().Origin, bypassConns.Last().Origin);
                                                                using (Transaction tt = new Transaction(doc))
                                                                {
                                                                    tt.Start("create bow");
                                                                    // First turn about a horizontal axis through the
                                                                    // fitting's location. With an upward target
                                                                    // connector it turns π/2 about world Y; otherwise
                                                                    // π/2 about world X, or 3π/2 when the bypass is not
                                                                    // on top.
                                                                    Line lx = Line.CreateBound(((LocationPoint)bp_finst_create.Location).Point, ((LocationPoint)bp_finst_create.Location).Point + XYZ.BasisY);
                                                                    var angle = Math.PI / 2;
                                                                    if (destConn.CoordinateSystem.BasisZ.IsAlmostEqualTo(XYZ.BasisZ))
                                                                    {
                                                                        bp_finst_create.Location.Rotate(lx, angle);
                                                                    }
                                                                    else
                                                                    {
                                                                        lx = Line.CreateBound(((LocationPoint)bp_finst_create.Location).Point, ((LocationPoint)bp_finst_create.Location).Point + XYZ.BasisX);
                                                                        angle = Math.PI / 2;
                                                                        if (false == Data.BypassOnTop)
                                                                        {
                                                                            angle += Math.PI;
                                                                        }

                                                                        bp_finst_create.Location.Rotate(lx, angle);
                                                                    }
                                                                    tt.Commit();

                                                                    tt.Start("create bow");
                                                                    // Second turn about the vertical axis through the
                                                                    // fitting's location.
                                                                    lx = Line.CreateBound(((LocationPoint)bp_finst_create.Location).Point, ((LocationPoint)bp_finst_create.Location).Point + XYZ.BasisZ);
                                                                    if (destConn.CoordinateSystem.BasisZ.IsAlmostEqualTo(XYZ.BasisZ))
                                                                    {
                                                                        // For an upward connector the fitting is turned in
                                                                        // plan by the angle between the tee plane normal (the
                                                                        // crossed pipe's direction in a run without a tee) and
                                                                        // world Y. This angle is always between 0 and π, so
                                                                        // the direction of turn is not taken into account.
                                                                        angle = (TeePlane?.Normal ?? pcLine.Direction).AngleTo(XYZ.BasisY);
                                                                        if (false == Data.BypassOnTop)
                                                                        {
                                                                            angle += Math.PI;
                                                                        }

                                                                        bp_finst_create.Location.Rotate(lx, angle);
                                                                    }
                                                                    else
                                                                    {
                                                                        // In the non-upward case the fitting is turned in
                                                                        // plan by the copied pipe's direction angle minus
                                                                        // its own run angle. For example, a pipe along
                                                                        // (0,1,0) gives π/2 and a run along (1,0,0) gives 0,
                                                                        // so it turns π/2.
                                                                        var pLangle = Math.Atan2(ncLine.Direction.Y, ncLine.Direction.X);
                                                                        var plangle = Math.Atan2(bypassConnectL.Direction.Y, bypassConnectL.Direction.X);

                                                                        bp_finst_create.Location.Rotate(lx, pLangle - plangle);
                                                                    }

                                                                    tt.Commit();

                                                                    // InsertGap2 takes, for each pipe end, the first
                                                                    // connector in this list whose Z matches, so the
                                                                    // reversed order decides which connector wins when
                                                                    // both match.
                                                                    bypassConns.Reverse();
                                                                    // Splits the copied pipe around the new fitting's
                                                                    // connectors and adds the new piece to connPipes.
                                                                    InsertGap2(doc, linePipes[i], bypassConns, ref connPipes);
                                                                }
                                                            }
                                                        }
                                                        CAx_Util.getRoutingElements(doc);

                                                        break;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

            }
            catch (Exception e)
            {
                // Second-pass errors are traced and swallowed, so Run continues with the target's
                // next connector.
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, e.Message));
                Trace.Indent();
                Trace.WriteLine(e.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        /// <summary>
        /// Splits nearestPipe around a tee. The pipe is shortened to run between one pipe end and
        /// the tee connector facing that way, and a copy is reshaped to run from the other tee
        /// connector to the other pipe end. Neighbours on both ends are connected again. The pipe
        /// must have exactly two End connectors, or nothing happens.
        /// </summary>
        private static void insertGap(Document doc, Pipe nearestPipe, List<Connector> ncConnectors, ref List<Pipe> connPipes)
        {
            List<Connector> pipeConns = null;

            // Only End connectors are kept, so the count check below ignores any other connector
            // types.
            pipeConns = nearestPipe.ConnectorManager.Connectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList();

            if (2 == pipeConns.Count)
            {
                using (Transaction t3 = new Transaction(doc))
                {
                    t3.Start("change pipe length");

                    List<Tuple<Connector, Connector, Connector>> tpConnLists = new List<Tuple<Connector, Connector, Connector>>();

                    // For each pipe end, the neighbour connected to it and the tee connector whose
                    // Z points the same way are recorded as a triple (tee connector, pipe end,
                    // neighbour or null).
                    for (int i = 0; i < pipeConns.Count; i++)
                    {
                        var pipeConn = pipeConns[i];
                        // The neighbour is any End connector of another element in the end's
                        // references.
                        List<Connector> tempCons = pipeConn.AllRefs.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End && c.Owner.Id != pipeConn.Owner.Id).ToList();
                        Connector ncCon = null;
                        foreach (Connector c in ncConnectors)
                        {
                            // A tee connector pointing the same way as a pipe end lies on that
                            // end's side of the tee, so its origin marks where that side's pipe
                            // piece must stop.
                            if (c.CoordinateSystem.BasisZ.IsAlmostEqualTo(pipeConn.CoordinateSystem.BasisZ, Eps))
                            {
                                ncCon = c;
                                break;
                            }
                        }
                        // The neighbour is disconnected before the pipe is reshaped and remembered
                        // so it can be connected again afterwards; with no single neighbour, null
                        // is stored.
                        if (tempCons.Count == 1)
                        {
                            pipeConns[i].DisconnectFrom(tempCons[0]);
                            tpConnLists.Add(new Tuple<Connector, Connector, Connector>(ncCon, pipeConn, tempCons[0]));
                        }
                        else
                        {
                            tpConnLists.Add(new Tuple<Connector, Connector, Connector>(ncCon, pipeConn, null));
                        }
                    }
                    var curvePipeNearest = (nearestPipe.Location as LocationCurve);
                    // The piece for end 0 spans the matching tee connector and pipe end 0. This
                    // needs a tee connector matched to end 0, or Item1 is null and reading its
                    // Origin throws.
                    Line pNearest = Line.CreateBound(tpConnLists[0].Item1.Origin, tpConnLists[0].Item2.Origin);
                    // Reversed when needed so the new curve runs the same way as the original. For
                    // example, an original direction of (1,0,0) and a segment from the tee at
                    // (5,0,0) to end 0 at (0,0,0) give (-1,0,0), so the segment is reversed.
                    if (false == pNearest.Direction.IsAlmostEqualTo((curvePipeNearest.Curve as Line).Direction, Eps))
                    {
                        pNearest = pNearest.CreateReversed() as Line;
                    }
                    Line pNew = Line.CreateBound(tpConnLists[1].Item1.Origin, tpConnLists[1].Item2.Origin);
                    if (false == pNew.Direction.IsAlmostEqualTo((curvePipeNearest.Curve as Line).Direction, Eps))
                    {
                        pNew = pNew.CreateReversed() as Line;
                    }
                    // End 0's position is saved before the curve changes, because it is the
                    // reference point for the copy offset below.
                    XYZ pNearestOriginBeforeChange = tpConnLists[0].Item2.Origin;

                    // Reshaping the curve moves the pipe's ends; the change is committed before
                    // the move and connect steps.
                    curvePipeNearest.Curve = pNearest;
                    t3.Commit();
                    using (Transaction t = new Transaction(doc))
                    {
                        t.Start("move/connect pipe");
                        // The shortened pipe is moved by the gap between the tee connector matched
                        // to end 0 and pipe end 1, so end 1 meets that tee connector before they
                        // are joined. End 0's old neighbour is then connected again.
                        ElementTransformUtils.MoveElement(doc, tpConnLists[0].Item2.Owner.Id, tpConnLists[0].Item1.Origin - tpConnLists[1].Item2.Origin);
                        tpConnLists[1].Item2.ConnectTo(tpConnLists[0].Item1);
                        if (null != tpConnLists[0].Item3)
                        {
                            tpConnLists[0].Item3.ConnectTo(tpConnLists[0].Item2);
                        }

                        t.Commit();

                        t.Start("copy pipe");

                        // The copy is offset by pipe end 1's new position minus end 0's saved
                        // position, and is then given the curve for the other side.
                        XYZ vector = tpConnLists[1].Item2.Origin - pNearestOriginBeforeChange;
                        ICollection<ElementId> PipeIds = ElementTransformUtils.CopyElement(doc, nearestPipe.Id, vector);
                        var pipeCopy = doc.GetElement(PipeIds.First()) as Pipe;
                        // A copy of supply or return type is added to connPipes, so later searches
                        // in the same run can choose it.
                        if (pipeCopy.ConnectorManager.Connectors.Cast<Connector>().First().PipeSystemType == PipeSystemType.SupplyHydronic)
                        {
                            connPipes.Add(pipeCopy);
                        }
                        if (pipeCopy.ConnectorManager.Connectors.Cast<Connector>().First().PipeSystemType == PipeSystemType.ReturnHydronic)
                        {
                            connPipes.Add(pipeCopy);
                        }

                        curvePipeNearest = pipeCopy.Location as LocationCurve;

                        // The copy takes the curve for end 1's side, running from the second tee
                        // connector to the original end 1.
                        curvePipeNearest.Curve = pNew;

                        // The copy end that faces against the second tee connector is joined to
                        // it; any other End connector is joined to end 1's old neighbour, if there
                        // was one.
                        foreach (Connector con in pipeCopy.ConnectorManager.Connectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList())
                        {
                            if (con.CoordinateSystem.BasisZ.IsAlmostEqualTo(tpConnLists[1].Item1.CoordinateSystem.BasisZ.Negate(), Eps))
                            {
                                tpConnLists[1].Item1.ConnectTo(con);
                            }
                            else if (null != tpConnLists[1].Item3)
                            {
                                tpConnLists[1].Item3.ConnectTo(con);
                            }
                        }
                        t.Commit();
                    }
                }
            }
        }

        /// <summary>
        /// Splits a pipe around a newly placed fitting in the same way as insertGap, with two
        /// differences: the shortened pipe is not moved before being connected, and the old
        /// neighbour is only joined to a copy end that faces against it.
        /// </summary>
        private static void InsertGap2(Document doc, Pipe nearestPipe, List<Connector> ncConnectors, ref List<Pipe> connPipes)
        {
            List<Connector> pipeConns = null;

            // Only End connectors are kept, so pipes with other connector counts leave the
            // document unchanged.
            pipeConns = nearestPipe.ConnectorManager.Connectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList();

            if (2 == pipeConns.Count)
            {
                using (Transaction t3 = new Transaction(doc))
                {
                    t3.Start("change pipe length");

                    List<Tuple<Connector, Connector, Connector>> tpConnLists = new List<Tuple<Connector, Connector, Connector>>();

                    for (int i = 0; i < pipeConns.Count; i++)
                    {
                        var pipeConn = pipeConns[i];
                        List<Connector> tempCons = pipeConn.AllRefs.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End && c.Owner.Id != pipeConn.Owner.Id).ToList();
                        Connector ncCon = null;
                        foreach (Connector c in ncConnectors)
                        {
                            if (c.CoordinateSystem.BasisZ.IsAlmostEqualTo(pipeConn.CoordinateSystem.BasisZ, Eps))
                            {
                                ncCon = c;
                                break;
                            }
                        }
                        if (tempCons.Count == 1)
                        {
                            pipeConns[i].DisconnectFrom(tempCons[0]);
                            tpConnLists.Add(new Tuple<Connector, Connector, Connector>(ncCon, pipeConn, tempCons[0]));
                        }
                        else
                        {
                            tpConnLists.Add(new Tuple<Connector, Connector, Connector>(ncCon, pipeConn, null));
                        }
                    }
                    var curvePipeNearest = (nearestPipe.Location as LocationCurve);
                    Line pNearest = Line.CreateBound(tpConnLists[0].Item1.Origin, tpConnLists[0].Item2.Origin);
                    if (false == pNearest.Direction.IsAlmostEqualTo((curvePipeNearest.Curve as Line).Direction, Eps))
                    {
                        pNearest = pNearest.CreateReversed() as Line;
                    }
                    Line pNew = Line.CreateBound(tpConnLists[1].Item1.Origin, tpConnLists[1].Item2.Origin);
                    if (false == pNew.Direction.IsAlmostEqualTo((curvePipeNearest.Curve as Line).Direction, Eps))
                    {
                        pNew = pNew.CreateReversed() as Line;
                    }
                    XYZ pNearestOriginBeforeChange = tpConnLists[0].Item2.Origin;

                    curvePipeNearest.Curve = pNearest;
                    t3.Commit();
                    using (Transaction t = new Transaction(doc))
                    {
                        t.Start("move/connect pipe");
                        // Pipe end 1 is joined to the fitting connector matched to end 0 without
                        // moving the pipe first.
                        tpConnLists[1].Item2.ConnectTo(tpConnLists[0].Item1);
                        if (null != tpConnLists[0].Item3)
                        {
                            tpConnLists[0].Item3.ConnectTo(tpConnLists[0].Item2);
                        }

                        t.Commit();

                        t.Start("copy pipe");

                        // Same copy offset as in insertGap: pipe end 1's position after reshaping
                        // minus end 0's position before it.
                        XYZ vector = tpConnLists[1].Item2.Origin - pNearestOriginBeforeChange;
                        ICollection<ElementId> PipeIds = ElementTransformUtils.CopyElement(doc, nearestPipe.Id, vector);
                        var pipeCopy = doc.GetElement(PipeIds.First()) as Pipe;
                        if (pipeCopy.ConnectorManager.Connectors.Cast<Connector>().First().PipeSystemType == PipeSystemType.SupplyHydronic)
                        {
                            connPipes.Add(pipeCopy);
                        }
                        if (pipeCopy.ConnectorManager.Connectors.Cast<Connector>().First().PipeSystemType == PipeSystemType.ReturnHydronic)
                        {
                            connPipes.Add(pipeCopy);
                        }

                        curvePipeNearest = pipeCopy.Location as LocationCurve;

                        curvePipeNearest.Curve = pNew;

                        foreach (Connector con in pipeCopy.ConnectorManager.Connectors.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList())
                        {
                            if (con.CoordinateSystem.BasisZ.IsAlmostEqualTo(tpConnLists[1].Item1.CoordinateSystem.BasisZ.Negate(), Eps))
                            {
                                tpConnLists[1].Item1.ConnectTo(con);
                            }
                            else if (null != tpConnLists[1].Item3 && con.CoordinateSystem.BasisZ.IsAlmostEqualTo(tpConnLists[1].Item3.CoordinateSystem.BasisZ.Negate(), Eps))
                            {
                                // Unlike insertGap, the neighbour is only joined when its Z is
                                // opposite to that of the copy end, so a misaligned end stays
                                // unconnected.
                                tpConnLists[1].Item3.ConnectTo(con);
                            }
                        }
                        t.Commit();
                    }
                }
            }
        }

        /// <summary>
        /// Returns a box in a frame aligned with the wall's location line. The wall needs a curve
        /// location, a bounding box and a wall type.
        /// </summary>
        static BoundingBoxXYZ GetSectionViewParallelToConnection(Wall wall)
        {
            Curve c = (wall.Location as LocationCurve).Curve;
            XYZ p = c.GetEndPoint(0), q = c.GetEndPoint(1);
            XYZ v = q - p;
            BoundingBoxXYZ bim = wall.get_BoundingBox(null);
            double z0 = bim.Min.Z, z1 = bim.Max.Z, d = v.GetLength(), t = wall.WallType.Width / 2;
            // Local X runs along the wall, local Y is world up, and local Z is X × up. The box
            // spans ±d along the wall, the wall's elevation range widened by half its width, and
            // ±half its width across. For example, a wall from (0,0,0) to (10,0,0) gives origin
            // (5,0,0), X (1,0,0), Z (0,-1,0), and X extents of -10 to 10.
            XYZ bmin = new XYZ(-d, z0 - t, -t), bmax = new XYZ(d, z1 + t, t), origin = p + 0.5 * v, vx = v.Normalize(), vz = XYZ.BasisZ, vy = vx.CrossProduct(vz);
            Transform trans = Transform.Identity;
            trans.Origin = origin;
            trans.BasisX = vx;
            // BasisY is set to world up and BasisZ to the horizontal normal, so the box's depth
            // runs across the wall.
            trans.BasisY = vz;
            trans.BasisZ = vy;
            return new BoundingBoxXYZ { Transform = trans, Min = bmin, Max = bmax };
        }

        /// <summary>
        /// Walks outward from a connector and moves each connected element so that its connector
        /// meets conn, then continues from that element's other End connectors.
        /// </summary>
        private static void moveConnectionLineElements(Document doc, Connector conn)
        {
            LinkedList<Tuple<Connector, Connector>> conns = new LinkedList<Tuple<Connector, Connector>>();

            // Only End connectors of other elements that are actually connected to conn are
            // followed.
            ConnectorSetIterator tempCsi = conn.AllRefs.ForwardIterator();
            while (tempCsi.MoveNext())
            {
                Connector connTemp = tempCsi.Current as Connector;
                Connector startConn = null;
                if (connTemp.ConnectorType == ConnectorType.End && connTemp.Owner.UniqueId != conn.Owner.UniqueId && conn.IsConnectedTo(connTemp))
                {
                    // An element whose connector is already within Eps of conn is left in place
                    // but is still walked through.
                    if (false == connTemp.Origin.IsAlmostEqualTo(conn.Origin, Eps))
                    {
                        using (Transaction tt = new Transaction(doc))
                        {
                            tt.Start("move element");
                            XYZ vector = conn.Origin - connTemp.Origin;
                            ElementTransformUtils.MoveElement(doc, connTemp.Owner.Id, vector);
                            tt.Commit();
                        }
                    }
                    ConnectorSetIterator tempCsi1 = connTemp.ConnectorManager.Connectors.ForwardIterator();
                    while (tempCsi1.MoveNext())
                    {
                        startConn = tempCsi1.Current as Connector;
                        // Each other End connector of the reached element starts a further step,
                        // which continues the walk to the next element.
                        if (startConn.ConnectorType == ConnectorType.End && connTemp.Id != startConn.Id)
                        {
                            FamilyInstance temp_pfi = startConn.Owner as FamilyInstance;
                            if (null != temp_pfi)
                            {
                                MechanicalFitting temp_pf = temp_pfi.MEPModel as MechanicalFitting;
                                if (null != temp_pf && temp_pf.PartType == PartType.Elbow)
                                {
                                    List<ElementId> ncElementId = new List<ElementId>();
                                    ncElementId.Add(startConn.Owner.Id);
                                    // Reaching an elbow ends this whole call, so the rest of this
                                    // call's references are not visited; the elbow itself is not
                                    // moved.
                                    return;
                                }
                            }
                            // The recursion continues until an elbow is reached.
                            moveConnectionLineElements(doc, startConn);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// collects the elements of the connection line leading away from a connector
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="startConn"></param>
        /// <returns></returns>
        private static List<ElementId> getHeatingConnectionLine(Connector conn, out Connector startConn)
        {
            // When the walk stops at an elbow, startConn is this call's refConn. The callers above
            // the elbow overwrite it with their own refConn, so the outermost call returns the
            // connector next to the radiator.
            startConn = null;
            // Finds the element joined at conn: the End connector of another element that conn is
            // connected to. First throws if there is none, and the error reaches Run's catch.
            ConnectorSet cs = conn.AllRefs;
            Connector refConn = cs.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End && c.Owner.UniqueId != conn.Owner.UniqueId
                                              && conn.IsConnectedTo(c)).ToList().First();

            // The far End connector on that same element; the element must have a second End
            // connector.
            Connector tempConn = refConn.ConnectorManager.Connectors.Cast<Connector>()
                                  .Where(c => c.ConnectorType == ConnectorType.End && c.Id != refConn.Id).ToList().First();
            FamilyInstance tempPFi = tempConn.Owner as FamilyInstance;
            if (null != tempPFi)
            {
                MechanicalFitting tempPF = tempPFi.MEPModel as MechanicalFitting;
                // When the joined element is an elbow, the walk stops and the list holds only the
                // elbow.
                if (null != tempPF && tempPF.PartType == PartType.Elbow)
                {
                    startConn = refConn;
                    return new List<ElementId>() { tempConn.Owner.Id };
                }
            }

            Connector tempcon2 = null;
            // Otherwise the walk continues from the far end into the next element, so the returned
            // list is ordered from the elbow back toward the unit.
            List<ElementId> nsElId = getHeatingConnectionLine(tempConn, out tempcon2);
            startConn = refConn;
            // The current element is added after the deeper ones. For example, unit → pipe A →
            // elbow E gives [E, A], with startConn on A at the unit.
            nsElId.Add(tempConn.Owner.Id);
            return nsElId;
        }

        /// <summary>
        /// Chooses, from candidate pipes of the given system type, the one whose axis crosses the
        /// plane closest to origin. It returns null, with nearestPoint left at zero, when no
        /// straight candidate crosses.
        /// </summary>
        private static Pipe findNearestPipes2Tee(Document doc, PipeSystemType psType, XYZ origin, Plane plane, List<ElementId> elementIds, out XYZ nearestPoint, List<Pipe> connPipes)
        {
            // Stays at zero when no candidate is found.
            nearestPoint = XYZ.Zero;

            using (FilteredElementCollector collector = new FilteredElementCollector(doc))
            {
                using (FilteredElementCollector pipeCollector = new FilteredElementCollector(doc))
                {
                    FilteredElementCollector pipes = pipeCollector.OfClass(typeof(Pipe)).WhereElementIsNotElementType();
                    List<Pipe> _pipes = new List<Pipe>();
                    // With automatic search, every pipe in the document whose piping system type
                    // matches is a candidate; pipes without a piping system are skipped.
                    if (Data.AutoFindPipe)
                    {
                        foreach (Pipe pipe in pipes)
                        {
                            if (pipe.MEPSystem is PipingSystem mps && mps.SystemType == psType)
                            {
                                _pipes.Add(pipe);
                            }
                        }
                    }
                    else
                    {
                        // Otherwise only the user's picked pipes and the pieces added by insertGap
                        // are candidates, filtered by system type.
                        _pipes = connPipes.Where(p => (p.MEPSystem as PipingSystem).SystemType == psType).ToList();
                    }

                    Pipe nearestPipe = null;
                    double distance = double.MaxValue;
                    try
                    {
                        foreach (Pipe pipe in _pipes)
                        {
                            // The copied line's own pipes are skipped so the tee is not matched to
                            // its own branch.
                            if (elementIds.Contains(pipe.Id))
                                continue;
                            // Only straight pipes are tested.
                            Line line = (pipe.Location as LocationCurve).Curve as Line;
                            if (line != null)
                            {
                                XYZ intersectPt = CAx_Util.IntersectPlaneLine2Points(origin,
                                    plane, line.GetEndPoint(0), line.GetEndPoint(1));
                                // The strict comparison keeps the first pipe found when two
                                // crossings are equally close.
                                if (null != intersectPt && distance > origin.DistanceTo(intersectPt))
                                {
                                    nearestPipe = pipe;
                                    nearestPoint = intersectPt;
                                    distance = origin.DistanceTo(intersectPt);
                                }

                            }
                        }
                    }
                    catch (Exception e)
                    {
                        Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, e.Message));
                        Trace.Indent();
                        Trace.WriteLine(e.StackTrace);
                        Trace.Unindent();
                        Trace.Flush();
                    }
                    // Errors while scanning are traced, and the best pipe found up to that point
                    // is returned.
                    return nearestPipe;
                }
            }
        }

        /// <summary>
        /// <remarks>liefert für alle vorhandene Revit-Linkdatei die Ebenen,</remarks>
        /// </summary>
        /// <param name="doc"></param>
        /// <returns></returns>
        private static List<Tuple<Document, List<Level>>> getLinkedDocumentLevels(Document doc)
        {
            // For each linked model that is currently open, pairs its document with its levels
            // sorted by elevation, lowest first.
            var level_tabellen = new List<Tuple<Document, List<Level>>>();
            try
            {
                using (var collector = new FilteredElementCollector(doc))
                {
                    // The absolute path of each link type's external reference is turned into a
                    // user-visible path string for comparison.
                    var linkedFileNames = collector.OfClass(typeof(RevitLinkType)).Select(x => x.GetExternalFileReference()).Select(x => ModelPathUtils.ConvertModelPathToUserVisiblePath(x.GetAbsolutePath())).ToList();

                    // Open documents are matched to links by exact path string equality, so a link
                    // that is not loaded yields no entry.
                    foreach (var d in doc.Application.Documents.Cast<Document>().Where(d => linkedFileNames.Any(fileName => d.PathName.Equals(fileName))).ToList())
                    {
                        using (var coll = new FilteredElementCollector(d))
                        {
                            // Ascending elevation order puts the lowest level first in each list.
                            var levels = coll.OfClass(typeof(Level)).OfType<Level>().OrderBy(lev => lev.Elevation).ToList();
                            level_tabellen.Add(new Tuple<Document, List<Level>>(d, levels));
                        }
                    }
                }
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
            {
                log.Error("Error: ", ex);

            }

            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
            return level_tabellen;
        }

        private static XYZ ClosestPointOnLine(XYZ a, XYZ b, XYZ p)
        {
            // Return the point on line ab closest to point p
            XYZ ap = p - a;       //Vector from A to P   
            XYZ ab = b - a;       //Vector from A to B  

            double magnitudeAB = ab.DotProduct(ab);  // Magnitude of AB vector (it's length squared)     
            double ABAPproduct = ap.DotProduct(ab);     // The DOT product of a_to_p and a_to_b     
            // The factor t = (ap·ab)/(ab·ab) is not clamped, so the result can lie outside the
            // segment; equal a and b divide by zero. For example, a=(0,0,0), b=(4,0,0), p=(5,3,0)
            // give 20/16 = 1.25 and (5,0,0).
            return a + (ab * (ABAPproduct / magnitudeAB));
        }

        /// <summary>
        /// faileur processor for deleting annoying warning pop up about disconnecting ducts or pipes manually
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private static void FailureProcessor(object sender, FailuresProcessingEventArgs e)
        {
            // Runs for every failures-processing event raised while the command is subscribed.
            bool bError = false;
            // The sender is the application that raised the event; it is wrapped to reach the
            // active document.
            using (UIApplication uiApp = new UIApplication(sender as Autodesk.Revit.ApplicationServices.Application))
            {
                Document doc = uiApp.ActiveUIDocument.Document;
                FailuresAccessor fa = e.GetFailuresAccessor();
                IList<FailureMessageAccessor> lfma = fa.GetFailureMessages();
                foreach (FailureMessageAccessor fma in lfma.ToList())
                {
                    try
                    {
                        FailureDefinitionId id = fma.GetFailureDefinitionId();
                        // Only the failure that asks for elements to be disconnected is removed.
                        // The splitting code above disconnects and reconnects pipe ends, and this
                        // handler keeps that message from stopping the commit.
                        if (id == BuiltInFailures.ConnectorFailures.ElementsNeedToBeDisconnected)
                        {
                            ElementId failingId = fma.GetFailingElementIds().ToList()[0];
                            // Deleting the warning removes it from this commit's failure list;
                            // other failures stay untouched.
                            fa.DeleteWarning(fma);
                            bError = true;
                        }
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                        Trace.Indent();
                        Trace.WriteLine(ex.StackTrace);
                        Trace.Unindent();
                        Trace.Flush();
                    }
                }
                if (bError)
                {
                    e.SetProcessingResult(FailureProcessingResult.ProceedWithCommit);
                }
                e.SetProcessingResult(FailureProcessingResult.Continue);
            }
        }

    }
}
