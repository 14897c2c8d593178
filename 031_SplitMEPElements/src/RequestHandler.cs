/*
 * Splits straight MEP curves (ducts, pipes, cable trays and conduits) into pieces of a configured
 * length joined by union fittings, running as a Revit external event handler. Execute takes the
 * pending request id, runs SplitElements for a split request, and wakes the form in every case,
 * tracing any exception. SplitElements first maps each curve type to a union family type, then
 * works through the current or picked selection inside one transaction group. For each curve it
 * detaches the far-end neighbour, places and orients a fitting, plans piece lengths around branch
 * connections, shortens the original and copies the remaining pieces end to end. Lengths and gaps
 * come from static members of Data in millimetres and are converted to feet.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;

using static System.Math;

using VelvaTro;

namespace SplitMEPElements
{
    /// <summary>
    /// Execute reads the pending id from the Request property and dispatches on it; all the
    /// splitting work is done inside Execute's call.
    /// </summary>
    public class RequestHandler : IExternalEventHandler
    {
        private delegate void DoorOperation(FamilyInstance e);

        /// <summary>
        /// Millimetres per foot. Data lengths are in millimetres and Revit internal lengths are in
        /// feet, so settings are divided by this value and traced values are multiplied by it. For
        /// example, 2000 mm / 304.8 gives about 6.56 ft.
        /// </summary>
        private const double FT2MM = 304.8;
        /// <summary>
        /// Tolerance in feet for IsAlmostEqualTo when matching connector origins and unit
        /// directions. It is also the cut-off below which the fitting's connector offset counts as
        /// zero.
        /// </summary>
        private const double EPS = 0.0000001;

        /// <summary>
        /// Holds the pending request; Execute calls Take on it once per event to learn which action
        /// to run.
        /// </summary>
        public Request Request { get; } = new Request();
        private Data m_data = new Data();

        public RequestHandler()
        {
        }

        /// <summary>
        /// Name Revit shows for this external event handler, read from the resource strings.
        /// </summary>
        public string GetName()
        {
            return Resources.VelvaTro.RequestHandlerName;
        }

        /// <summary>
        /// Entry point Revit calls when the external event is raised. Any exception from the work
        /// is written to Trace with its stack and is not rethrown, so it never reaches Revit. The
        /// finally block wakes the form whether the work ran, returned early or failed.
        /// </summary>
        public void Execute(UIApplication uiapp)
        {
            try
            {
                RequestId request = Request.Take().ReqId;

                switch (request)
                {
                    // Returns at once; the finally block still runs and wakes the form.
                    case RequestId.None:
                        {
                            return;
                        }
                    case RequestId.SplitElements:
                        {
                            SplitElements(uiapp);
                            break;
                        }
                    // The two data requests have no action in this handler, so they only lead to
                    // the form being woken.
                    case RequestId.GetDataValues:
                        {
                            break;
                        }
                    case RequestId.SetDataValues:
                        {
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                // Logs the time and message, then the stack trace indented below it. Flushing
                // pushes the entry to the listeners at once.
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine($"{ex.StackTrace}");
                Trace.Unindent();
                Trace.Flush();
            }
            finally
            {
                // Runs on every path, including the None case and after a logged exception.
                App.m_thisApp.WakeFormUp();
            }
        }

        /// <summary>
        /// Splits each selected straight MEP curve into pieces of the configured length. Each curve
        /// is processed in up to three transactions: detach and classify, place the fitting and
        /// plan the pieces, then copy the pieces. All of them sit under one transaction group that
        /// is assimilated at the end. A curve that cannot be split is skipped with continue, which
        /// disposes its open transaction uncommitted and so rolls back what that transaction had
        /// done.
        /// </summary>
        private static void SplitElements(UIApplication uiapp)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Application app = uiapp.Application;
            Document doc = uidoc.Document;

            // Both Validation checks run before any model change; if either fails, a warning is
            // shown and nothing is modified.
            if (!Validation.ValidateMep(app))
            {
                Validation.MepWarning();
                return;
            }

            if (!Validation.ValidatePipesDefined(doc))
            {
                Validation.PipesDefinedWarning();
                return;
            }

            // Maps each MEP curve type id to the family type used as the union between pieces. The
            // per-element loop looks up the curve's type here and skips, with a warning, any curve
            // whose type has no entry.
            Dictionary<ElementId, FamilySymbol> typeConnectionDict 
                = new Dictionary<ElementId, FamilySymbol>();
            using (FilteredElementCollector col = new FilteredElementCollector(doc))
            {
                // Collects every MEP curve type in the document, whatever its kind, so the map can
                // cover ducts, pipes, cable trays and conduits alike.
                col.OfClass(typeof(MEPCurveType));
                foreach(MEPCurveType mepCurveType in col.ToElements().Cast<MEPCurveType>())
                {
                    var routingPreferenceManager = mepCurveType.RoutingPreferenceManager;

                    if (null != routingPreferenceManager)
                    {
                        // Walks the union rules in order. The ContainsKey guard keeps the first
                        // rule whose part is a family type, so later union rules never replace it.
                        int num = routingPreferenceManager.GetNumberOfRules(RoutingPreferenceRuleGroupType.Unions);
                        for (int index = 0; index != num; ++index)
                        {
                            RoutingPreferenceRule routingPreferenceRule = routingPreferenceManager.GetRule(RoutingPreferenceRuleGroupType.Unions, index);
                            Element element = doc.GetElement(routingPreferenceRule.MEPPartId);
                            // The exact type test accepts only elements whose runtime type is
                            // FamilySymbol itself. The else branch below uses is, which also
                            // accepts subclasses.
                            if (null != element && typeof(FamilySymbol) == element.GetType())
                            {
                                FamilySymbol fs = element as FamilySymbol;
                                if (!typeConnectionDict.ContainsKey(mepCurveType.Id))
                                {
                                    typeConnectionDict.Add(mepCurveType.Id, fs);
                                }
                            }
                        }
                    }
                    else
                    {
                        // Types without a routing preference manager fall back to a built-in
                        // parameter, addressed by its numeric value. Its element id, when valid
                        // and a family type, is used as the union instead.
                        Parameter p = mepCurveType.get_Parameter((BuiltInParameter)(-1114131));
                        if (null != p)
                        {
                            ElementId id = p.AsElementId();
                            if (id != ElementId.InvalidElementId)
                            {
                                Element element = doc.GetElement(id);
                                if (null != element && element is FamilySymbol)
                                {
                                    // Add is unguarded here, but the collector yields each type
                                    // once and this is the other branch of the same iteration, so
                                    // no key is added twice.
                                    typeConnectionDict.Add(mepCurveType.Id, element as FamilySymbol);
                                }
                            }
                        }
                    }
                }

                // Works from the current selection. When the selection is empty, the user picks
                // elements through MEPElementsSelectionFilter.
                if (null != uidoc && null != uidoc.Selection)
                {
                    ICollection<ElementId> selectionIds = uidoc.Selection.GetElementIds();
                    if (selectionIds.Count == 0)
                    {
                        try
                        {
                            ISelectionFilter isf = new MEPElementsSelectionFilter(doc);
                            // Picked references are appended to the selection id collection, so
                            // one collection serves both paths below.
                            IList<Reference> irefIds = uidoc.Selection.PickObjects(ObjectType.Element, isf);
                            foreach (Reference iref in irefIds)
                            {
                                selectionIds.Add(iref.ElementId);
                            }
                        }
                        catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                        {
                            // Cancelling the pick ends the command without changes. Any other pick
                            // failure is traced and also ends it.
                            return;
                        }
                        catch (Exception ex)
                        {
                            Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                            Trace.Indent();
                            Trace.WriteLine($"{ex.StackTrace}");
                            Trace.Unindent();
                            Trace.Flush();
                            return;
                        }
                    }

                    // Reached with zero ids when the pick returns nothing; nothing has been
                    // modified yet.
                    if (selectionIds.Count == 0)
                    {
                        System.Windows.Forms.MessageBox.Show("keine Elemente gewählt", 
                            "Warnung",
                            System.Windows.Forms.MessageBoxButtons.OK, 
                            System.Windows.Forms.MessageBoxIcon.Exclamation,
                            System.Windows.Forms.MessageBoxDefaultButton.Button1);
                        return;
                    }

                    // Every transaction for every element runs inside this group, and Assimilate
                    // at the end merges them into one undo entry. If an exception escapes, the
                    // group is disposed without being assimilated and Revit rolls the whole group
                    // back.
                    using (TransactionGroup tgl = new TransactionGroup(doc))
                    {
                        // The group name is what the undo list shows for the whole command.
                        tgl.Start("Schusslänge");
                        foreach(ElementId eid in selectionIds)
                        {
                            // Ids that do not resolve, or that resolve to anything other than an
                            // MEP curve, are passed over silently.
                            Element ecopy = doc.GetElement(eid);
                            if(null != ecopy && ecopy is MEPCurve)
                            {
                                ConnectorSet csnp = null;
                                MEPCurve mepCurve = ecopy as MEPCurve;
                                ElementId tid = ecopy.GetTypeId();
                                MEPCurveType mepCurveType = doc.GetElement(tid) as MEPCurveType;
                                // A curve type with no union entry cannot be split, so the user is
                                // warned once per such element and the loop moves on.
                                if (!typeConnectionDict.ContainsKey(mepCurveType.Id))
                                {
                                    System.Windows.Forms.MessageBox.Show("Element hat kein Verbindungselement",
                                        "Warnung",
                                        System.Windows.Forms.MessageBoxButtons.OK,
                                        System.Windows.Forms.MessageBoxIcon.Exclamation,
                                        System.Windows.Forms.MessageBoxDefaultButton.Button1);
                                    continue;
                                }
                                csnp = mepCurve.ConnectorManager.Connectors;
                                LocationCurve lc = ecopy.Location as LocationCurve;
                                // Only straight curves are split; arcs and other curve kinds are
                                // skipped without a message.
                                Line ol = lc.Curve as Line;
                                if(ol == null)
                                {
                                    continue;
                                }
                                // copyPointStart and copyPointEnd track the current piece while
                                // pieces are created. baseLine keeps the original geometry, and
                                // every piece end is measured and placed on it.
                                XYZ copyPointStart = ol.GetEndPoint(0);
                                XYZ copyPointEnd = ol.GetEndPoint(1);
                                // Keeps the original end point after copyPointEnd is moved to the
                                // first joint; it gives the direction used for shift and
                                // shiftBack.
                                XYZ unmovedCopyPointEnd = copyPointEnd;
                                Line baseLine = Line.CreateBound(copyPointStart, copyPointEnd);
                                // Length of the original curve in feet; every planned joint
                                // position lies between 0 and this value.
                                double baseLength = (copyPointEnd - copyPointStart).GetLength();
                                double shotLength = 0;
                                // Ducts take the keep-out gap by the branch's shape; the other
                                // kinds take their own configured gap.
                                double? minGap = null;
                                // fic is the union fitting at the current joint, cOrg is the curve
                                // end connector it attaches to, and cn is the neighbour that was
                                // connected to the original end before splitting. cn is
                                // reconnected to the last piece.
                                FamilyInstance fic = null;
                                Connector cOrg = null;
                                // Curve-type connectors sit along the body of the curve, where
                                // taps and terminals branch off. They decide where joints may not
                                // fall.
                                List<Connector> allCurveConnectors = new List<Connector>();
                                ConnectorSet csor = null;
                                Connector cn = null;
                                XYZ shift = XYZ.Zero;
                                XYZ shiftBack = XYZ.Zero;
                                // Holds the signed distance between the fitting's two opposite
                                // connectors once the fitting has been measured. It is added to
                                // every step between joints.
                                double angleForNewBasepoint = 0;
                                // When cut is true, pieces are planned from the start point
                                // towards the end; when false, from the end towards the start. An
                                // accessory at either end can override the Data default below.
                                bool cut = Data.FromStartPoint;
                                using (Transaction t = new Transaction(doc))
                                {
                                    // Reads the end connectors and detaches the far-end neighbour.
                                    // If the curve turns out not to be splittable, continue
                                    // disposes this transaction uncommitted and the detach is
                                    // rolled back.
                                    t.Start("add nozzle connectors");
                                    foreach (Connector c1 in csnp)
                                    {
                                        if (ConnectorType.End == c1.ConnectorType)
                                        {
                                            // The start connector is the one that sits at the
                                            // start point with its Z axis pointing away from the
                                            // curve, that is, from the end towards the start.
                                            if (c1.Origin.IsAlmostEqualTo(copyPointStart, EPS) && c1.CoordinateSystem.BasisZ.IsAlmostEqualTo((copyPointStart - copyPointEnd).Normalize(), EPS))
                                            {
                                                foreach (Connector c2 in c1.AllRefs)
                                                {
                                                    if (ConnectorType.End == c2.ConnectorType && c2.Owner.Id != ecopy.Id && c2.IsConnectedTo(c1))
                                                    {
                                                        BuiltInCategory bCat = (BuiltInCategory)c2.Owner.Category.Id.IntegerValue;
                                                        if (bCat == BuiltInCategory.OST_DuctAccessory || bCat == BuiltInCategory.OST_PipeAccessory)
                                                        {
                                                            // An accessory at the start makes planning run from
                                                            // the start, so full-length pieces begin at the
                                                            // accessory and the shorter remainder falls at the
                                                            // far end.
                                                            cut = true;
                                                        }
                                                    }
                                                }
                                            }
                                            else if (c1.Origin.IsAlmostEqualTo(copyPointEnd, EPS) && c1.CoordinateSystem.BasisZ.IsAlmostEqualTo((copyPointEnd - copyPointStart).Normalize(), EPS))
                                            {
                                                // The end connector is the one the fitting will be
                                                // mated to. Its neighbour is disconnected and kept
                                                // in cn so the last piece can be joined to it.
                                                cOrg = c1;
                                                foreach (Connector c2 in c1.AllRefs)
                                                {
                                                    if(ConnectorType.End == c2.ConnectorType && c2.Owner.Id != ecopy.Id && c2.IsConnectedTo(cOrg))
                                                    {
                                                        cOrg.DisconnectFrom(c2);
                                                        cn = c2;
                                                        BuiltInCategory bCat = (BuiltInCategory)cn.Owner.Category.Id.IntegerValue;
                                                        if (bCat == BuiltInCategory.OST_DuctAccessory || bCat == BuiltInCategory.OST_PipeAccessory)
                                                        {
                                                            // An accessory at the end makes planning run
                                                            // backwards from the end. If both ends have
                                                            // accessories, whichever end connector the set
                                                            // yields later decides.
                                                            cut = false;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        else if(c1.ConnectorType == ConnectorType.Curve)
                                        {
                                            // Collected for the branch check that keeps joints
                                            // clear of taps and terminals.
                                            allCurveConnectors.Add(c1);
                                        }
                                    }

                                    //control which splitting is possible because of defined section
                                    if(ecopy is Duct)
                                    {
                                        // Ducts choose their settings by the shape of the end
                                        // connector: rectangular uses the LuftKanal settings and
                                        // every other shape the LuftRohr settings. A kind whose
                                        // setting is inactive, or a curve of another kind, is
                                        // skipped.
                                        if (cOrg.Shape == ConnectorProfileType.Rectangular)
                                        {
                                            if (Data.LuftKanalActive)
                                            {
                                                // Configured millimetres converted to feet; for
                                                // example, 1500 mm gives about 4.92 ft.
                                                shotLength = Data.LuftKanalSlaenge / FT2MM;
                                            }
                                            else
                                            {
                                                continue;
                                            }
                                        }
                                        else
                                        {
                                            if (Data.LuftRohrActive)
                                            {
                                                shotLength = Data.LuftRohrSlaenge / FT2MM;
                                            }
                                            else
                                            {
                                                continue;
                                            }
                                        }
                                    }
                                    else if (ecopy is Pipe)
                                    {
                                        if (Data.WasserRohrActive)
                                        {
                                            shotLength = Data.WasserRohrSlaenge / FT2MM;
                                            minGap = Data.WasserRohrSlaengeMin;
                                        }
                                        else
                                        {
                                            continue;
                                        }
                                    }
                                    else if (ecopy is CableTray)
                                    {
                                        if (Data.KabelKanalActive)
                                        {
                                            shotLength = Data.KabelKanalSlaenge / FT2MM;
                                            minGap = Data.KabelKanalSlaengeMin;
                                        }
                                        else
                                        {
                                            continue;
                                        }
                                    }
                                    else if (ecopy is Conduit)
                                    {
                                        if (Data.KabelDurchfActive)
                                        {
                                            shotLength = Data.KabelDurchfSlaenge / FT2MM;
                                            minGap = Data.KabelDurchfSlaengeMin;
                                        }
                                        else
                                        {
                                            continue;
                                        }
                                    }
                                    else
                                    {
                                        continue;
                                    }

                                    // A curve shorter than one piece is left whole, and the skip
                                    // also undoes the neighbour detach.
                                    if (baseLength < shotLength)
                                    {
                                        continue;
                                    }
                                    t.Commit();
                                }


                                // Each entry holds the position of the piece's end farther from
                                // the start point, the piece length, and the branch connector to
                                // move onto that piece or null, all in feet. Entry 0 is always the
                                // original element's piece.
                                List<Tuple<double, double, Connector>> lengthArray = new List<Tuple<double, double, Connector>>();
                                // Running sum of piece lengths; evaluating baseLine at this sum
                                // gives each piece's end point.
                                double cumulatedLength = 0;
                                using (Transaction t = new Transaction(doc))
                                {
                                    try
                                    {
                                        // These values are shared across the orientation steps. lp
                                        // is the fitting's location point, and the vectors, axis
                                        // and angle carry over from the first rotation to the
                                        // follow-up check.
                                        LocationPoint lp = null;
                                        XYZ copyZVec = XYZ.Zero;
                                        XYZ iZVec = XYZ.Zero;
                                        Line rotAxis = null;
                                        double angle = 0;

                                        //place nozzle depending on size at end point of pipe
                                        if (typeConnectionDict.ContainsKey(mepCurveType.Id))
                                        {
                                            // The union is created at the original end point. The
                                            // size change is committed before connectors are read,
                                            // so the model is regenerated with the new size first.
                                            t.Start("create connection");
                                            FamilySymbol fs = typeConnectionDict[mepCurveType.Id];
                                            fic = doc.Create.NewFamilyInstance(copyPointEnd, fs, StructuralType.NonStructural);

                                            //change size of nozzle
                                            if (cOrg.Shape == ConnectorProfileType.Rectangular)
                                            {
                                                // Sizes are copied from the end connector. Each
                                                // dimension is looked up under a short name first
                                                // and a longer name as fallback; a family with
                                                // neither keeps its own size.
                                                Parameter p = fic.LookupParameter("a");
                                                if (null == p)
                                                {
                                                    p = fic.LookupParameter("Kanal Höhe");
                                                }
                                                if (null != p)
                                                {
                                                    p.Set(cOrg.Height);
                                                }
                                                p = fic.LookupParameter("b");
                                                if (null == p)
                                                {
                                                    p = fic.LookupParameter("Kanal Breite");
                                                }
                                                if (null != p)
                                                {
                                                    p.Set(cOrg.Width);
                                                }
                                            }
                                            else if (cOrg.Shape == ConnectorProfileType.Round)
                                            {
                                                // Round profiles try three parameter names in order
                                                // and set the first one found to the connector
                                                // radius.
                                                Parameter p = fic.LookupParameter("r1");
                                                if (null == p)
                                                {
                                                    p = fic.LookupParameter("Nennradius");
                                                }
                                                if (null == p)
                                                {
                                                    p = fic.LookupParameter("Nennradius 1");
                                                }
                                                if (null != p)
                                                {
                                                    p.Set(cOrg.Radius);
                                                }
                                            }
                                            t.Commit();

                                            t.Start("create connection");
                                            // csor stays bound to the fitting's connectors; later
                                            // steps find the mating connector and the free
                                            // connector in it.
                                            csor = fic.MEPModel.ConnectorManager.Connectors;
                                            // Only the first connector enumerated is checked. If
                                            // it is not already on the end connector, the whole
                                            // instance is moved by the difference so that this
                                            // connector lands on it.
                                            foreach(Connector c in csor)
                                            {
                                                if(c.Origin.IsAlmostEqualTo(cOrg.Origin, EPS))
                                                {
                                                    break;
                                                }
                                                XYZ shiftO = cOrg.Origin - c.Origin;
                                                lp = fic.Location as LocationPoint;
                                                lp.Move(shiftO);
                                                break;
                                            }
                                            t.Commit();

                                            t.Start("create connection");
                                            //measure the offset between the opposite connectors of the connection element
                                            bool direct = false;
                                            // Finds a pair of connectors whose Z axes point in
                                            // opposite directions, which are the two through ends
                                            // of the fitting. The distance between their origins
                                            // is stored in angleForNewBasepoint; for example,
                                            // connectors 0.2 ft apart give 0.2. Only the first
                                            // such pair in enumeration order is used.
                                            foreach(Connector c1 in csor)
                                            {
                                                foreach(Connector c2 in csor)
                                                {
                                                    XYZ c1vec = c1.CoordinateSystem.BasisZ;
                                                    XYZ c2vec = c2.CoordinateSystem.BasisZ.Negate();
                                                    if(c1vec.IsAlmostEqualTo(c2vec, EPS))
                                                    {
                                                        angleForNewBasepoint = (c1.Origin - c2.Origin).GetLength();
                                                        // A distance below EPS counts as coincident
                                                        // connectors, giving an offset of exactly 0.
                                                        if (angleForNewBasepoint < EPS)
                                                        {
                                                            angleForNewBasepoint = 0;
                                                            direct = true;
                                                            break;
                                                        }
                                                        else if ((c1.Origin + c1vec.Normalize() * angleForNewBasepoint).IsAlmostEqualTo(c2.Origin))
                                                        {
                                                            // The sign flips when stepping from c1 along its own
                                                            // Z axis by that distance reaches c2, so the value
                                                            // is negative in that arrangement.
                                                            angleForNewBasepoint *= -1;
                                                        }

                                                        direct = true;
                                                        break;
                                                    }
                                                }

                                                if(direct)
                                                {
                                                    break;
                                                }
                                            }
                                            t.Commit();
                                        }

                                        //find copy connector with correct alignment, rotate in BasisZ and find rotation axis
                                        Connector copyC = null;
                                        // Orients the fitting: finds its connector sitting on the
                                        // end connector and turns the instance until that
                                        // connector faces the curve.
                                        t.Start("position connection");
                                        foreach (Connector c in csor)
                                        {
                                            if (c.Origin.IsAlmostEqualTo(cOrg.Origin, EPS))
                                            {
                                                lp = c.Owner.Location as LocationPoint;
                                                // Connector Z axes point out of their owners, so
                                                // mating needs the fitting connector's Z to be the
                                                // reverse of the curve's. copyZVec is that reversed
                                                // axis and must end up equal to iZVec.
                                                copyZVec = c.CoordinateSystem.BasisZ.Negate();
                                                iZVec = cOrg.CoordinateSystem.BasisZ;
                                                // The default axis runs through the original end
                                                // point along the connector's Y axis. It is used for
                                                // the half turn when the directions are exactly
                                                // opposed, where a cross product would be zero.
                                                rotAxis = Line.CreateBound(copyPointEnd, copyPointEnd + c.CoordinateSystem.BasisY);
                                                angle = copyZVec.AngleTo(iZVec);
                                                if (copyZVec.IsAlmostEqualTo(iZVec.Negate(), EPS))
                                                {
                                                    lp.Rotate(rotAxis, PI);
                                                }
                                                else if (!copyZVec.IsAlmostEqualTo(iZVec, EPS))
                                                {
                                                    // For any other misalignment, the instance turns
                                                    // about the axis normal to both directions by the
                                                    // angle between them. A near-zero cross product
                                                    // means the vectors are already parallel, so nothing
                                                    // is turned.
                                                    XYZ nVec = copyZVec.CrossProduct(iZVec);
                                                    if (nVec.GetLength() > 0.0001)
                                                    {
                                                        rotAxis = Line.CreateBound(copyPointEnd, copyPointEnd + nVec);
                                                        angle = copyZVec.AngleTo(iZVec);
                                                        lp.Rotate(rotAxis, angle);
                                                    }
                                                }
                                                copyC = c;
                                                break;
                                            }
                                        }
                                        t.Commit();

                                        // Re-reads the connector after the first rotation is
                                        // committed and adds a second half turn about the same
                                        // axis if the directions are still opposed.
                                        t.Start("position connection");
                                        copyZVec = copyC.CoordinateSystem.BasisZ.Negate();
                                        if (copyZVec.IsAlmostEqualTo(iZVec.Negate(), EPS))
                                        {
                                            lp.Rotate(rotAxis, PI);
                                        }
                                        t.Commit();

                                        t.Start("position connection");
                                        // If no fitting connector was found on the end connector,
                                        // the element is skipped and continue disposes the started
                                        // transaction.
                                        if (copyC == null)
                                        {
                                            continue;
                                        }
                                        // With the Z axes aligned, the X axes are compared next,
                                        // so the fitting also turns about the connection to match
                                        // the curve connector's orientation.
                                        copyZVec = copyC.CoordinateSystem.BasisX;
                                        iZVec = cOrg.CoordinateSystem.BasisX;
                                        if (copyZVec.IsAlmostEqualTo(iZVec.Negate(), EPS))
                                        {
                                            rotAxis = Line.CreateBound(copyPointEnd, copyPointEnd + copyC.CoordinateSystem.BasisZ);
                                        }
                                        else if (!copyZVec.IsAlmostEqualTo(iZVec, EPS))
                                        {
                                            XYZ nVec = copyZVec.CrossProduct(iZVec);
                                            if (nVec.GetLength() > 0.0001)
                                            {
                                                rotAxis = Line.CreateBound(copyPointEnd, copyPointEnd + nVec);
                                                angle = copyZVec.AngleTo(iZVec);
                                                lp.Rotate(rotAxis, angle);
                                            }
                                        }
                                        t.Commit();

                                        //split baseLine by shot length
                                        if (shotLength > baseLength)
                                        {
                                            continue;
                                        }
                                        // Planning from the start puts the first joint one piece
                                        // in. Planning from the end starts at the end and puts the
                                        // first joint one piece plus the fitting offset back.
                                        double next = shotLength;
                                        double prev = 0;
                                        if (!cut)
                                        {
                                            prev = baseLength;
                                            next = prev - shotLength - angleForNewBasepoint;
                                        }

                                        // Each pass plans one piece between prev and next, then
                                        // steps next on. Example in millimetres with offset 0,
                                        // length 5000 and pieces of 2000, planned from the start:
                                        // joints fall at 2000 and 4000, then next is 6000, so the
                                        // remainder closes the list as 2000, 2000, 1000. Planned
                                        // from the end, the same curve gives 1000, 2000, 2000.
                                        while (true)
                                        {
                                            double cLength = 0;

                                            if (cut)
                                            {
                                                if (next > baseLength)
                                                {
                                                    // Here prev equals next minus shotLength minus the
                                                    // offset, so this is baseLength minus prev: the
                                                    // remainder from the last joint to the end.
                                                    cLength = baseLength + shotLength + angleForNewBasepoint - next;
                                                    lengthArray.Add(new Tuple<double, double, Connector>(baseLength, cLength, null));
                                                    break;
                                                }
                                            }
                                            else
                                            {
                                                if (next < 0)
                                                {
                                                    // The remainder from the start point to the last
                                                    // joint becomes the original element's piece.
                                                    cLength = prev;
                                                    lengthArray.Insert(0, new Tuple<double, double, Connector>(prev, cLength, null));
                                                    break;
                                                }
                                            }

                                            // start and end bound the keep-out zone around the
                                            // branch being checked, in feet along baseLine. They
                                            // are declared per pass, not per branch.
                                            double start = 0;
                                            double end = 0;
                                            // ccf carries a branch connector detached in this pass
                                            // onto the entry, or stays null.
                                            Connector ccf = null;
                                            foreach (Connector c1 in allCurveConnectors)
                                            {
                                                // Project gives the branch position as a parameter
                                                // on baseLine, which this code compares directly
                                                // with lengths measured from the start point.
                                                IntersectionResult ires = baseLine.Project(c1.Origin);
                                                foreach (Connector c2 in c1.AllRefs)
                                                {
                                                    if (c2.IsConnectedTo(c1) && ConnectorType.End == c2.ConnectorType)
                                                    {
                                                        int id = c2.Owner.Category.Id.IntegerValue;
                                                        double overhead = 0;
                                                        // Duct terminals may add an overhang from their own
                                                        // parameter, which widens the zone on both sides.
                                                        if (id == (int)BuiltInCategory.OST_DuctTerminal && null != c2.Owner.LookupParameter("Abdeckung Überstand"))
                                                        {
                                                            overhead = c2.Owner.LookupParameter("Abdeckung Überstand").AsDouble();
                                                        }

                                                        if (c2.Shape == ConnectorProfileType.Rectangular)
                                                        {
                                                            // Rectangular branches reserve half their width plus
                                                            // overhang plus gap on each side. Example: width 400
                                                            // mm, no overhang and a gap of 100 mm at a branch
                                                            // 3000 mm in give a zone from 2700 to 3300 mm.
                                                            start = ires.Parameter - (c2.Width / 2 + overhead) - (minGap ?? Data.LuftKanalSlaengeMin) / FT2MM;
                                                            end = ires.Parameter + (c2.Width / 2 + overhead) + (minGap ?? Data.LuftKanalSlaengeMin) / FT2MM;
                                                            break;
                                                        }
                                                        else if (c2.Shape == ConnectorProfileType.Round)
                                                        {
                                                            // Round branches use the radius in place of half the
                                                            // width, with the LuftRohr minimum as fallback gap.
                                                            start = ires.Parameter - (c2.Radius + overhead) - (minGap ?? Data.LuftRohrSlaengeMin) / FT2MM;
                                                            end = ires.Parameter + (c2.Radius + overhead) + (minGap ?? Data.LuftRohrSlaengeMin) / FT2MM;
                                                            break;
                                                        }
                                                        else if (c2.Shape == ConnectorProfileType.Oval)
                                                        {
                                                            // Oval branches set no zone of their own.
                                                            break;
                                                        }
                                                        break;
                                                    }
                                                }

                                                // A zone wider than a whole piece cannot be avoided
                                                // by moving the joint, so checking stops and the
                                                // current joint stands.
                                                if(Abs(end - start) > shotLength)
                                                {
                                                    break;
                                                }

                                                if (cut)
                                                {
                                                    // The fitting occupies the span from next to next
                                                    // plus the offset. When that span meets the zone,
                                                    // the joint is pulled back to just before the zone,
                                                    // which shortens the piece. Example with the zone
                                                    // 2700 to 3300 and next at 3000: next becomes 2700
                                                    // minus the offset.
                                                    if (next + angleForNewBasepoint > start && next < end)
                                                    {
                                                        next = start - angleForNewBasepoint;
                                                        break;
                                                    }
                                                    // A branch in the first piece stays on the original
                                                    // element, which keeps that piece.
                                                    else if (lengthArray.Count > 0 && prev < ires.Parameter && next > ires.Parameter)
                                                    {
                                                        // Disconnects the branch from this curve connector
                                                        // and records the branch connector in ccf, so it can
                                                        // be reattached to the copy that will hold this
                                                        // piece. The curve connector leaves the list so
                                                        // later passes skip it.
                                                        foreach (Connector c in c1.AllRefs)
                                                        {
                                                            if (c.IsConnectedTo(c1) && ConnectorType.End == c.ConnectorType)
                                                            {
                                                                t.Start("disconnect connection");
                                                                ccf = c;
                                                                allCurveConnectors.Remove(c1);
                                                                ccf.DisconnectFrom(c1);
                                                                t.Commit();
                                                                break;
                                                            }
                                                        }
                                                        break;
                                                    }
                                                }
                                                else
                                                {
                                                    // Planning backwards, a joint inside the zone moves
                                                    // to the zone's far side from the start, which
                                                    // shortens the piece. The loop then keeps checking
                                                    // the other branches against the new joint.
                                                    if (next + angleForNewBasepoint > start && next < end)
                                                    {
                                                        next = end;
                                                    }
                                                    else if (prev > ires.Parameter && next < ires.Parameter)
                                                    {
                                                        // A branch between this joint and the previous one
                                                        // belongs to this piece and is detached as above. No
                                                        // first-piece exception is needed here, because the
                                                        // original keeps the piece nearest the start, which
                                                        // is planned last without a branch check.
                                                        foreach (Connector c in c1.AllRefs)
                                                        {
                                                            if (c.IsConnectedTo(c1) && ConnectorType.End == c.ConnectorType)
                                                            {
                                                                t.Start("disconnect connection");
                                                                ccf = c;
                                                                allCurveConnectors.Remove(c1);
                                                                ccf.DisconnectFrom(c1);
                                                                t.Commit();
                                                                break;
                                                            }
                                                        }
                                                        break;
                                                    }
                                                }
                                            }

                                            // The piece length is the distance between the two
                                            // joints, whichever direction planning runs.
                                            cLength = Abs(next - prev);

                                            if (cut)
                                            {
                                                // Forward planning appends and backward planning
                                                // inserts at the front, so in both cases the list
                                                // runs from the start point to the end.
                                                lengthArray.Add(new Tuple<double, double, Connector>(next, cLength, ccf));
                                            }
                                            else
                                            {
                                                lengthArray.Insert(0, new Tuple<double, double, Connector>(prev, cLength, ccf));
                                            }

                                            prev = next;

                                            // Steps to the next joint by one piece plus the
                                            // fitting offset, forwards or backwards.
                                            next = cut ? next + shotLength + angleForNewBasepoint : next - (shotLength + angleForNewBasepoint);
                                        }

                                        // Traces each planned entry in millimetres.
                                        for (int i = 0; i < lengthArray.Count; i++)
                                        {
                                            Trace.WriteLine($"len: {lengthArray[i].Item1 * FT2MM} - {lengthArray[i].Item2 * FT2MM} - {lengthArray[i].Item3}");
                                            Trace.Flush();
                                        }

                                        //first break
                                        t.Start("Element verkuerzen");
                                        // The original element keeps the first planned piece, so
                                        // its curve is redrawn from the start point. Evaluate with
                                        // normalized true takes a fraction; for example, 1000 of
                                        // 5000 mm gives 0.2.
                                        cumulatedLength = lengthArray[0].Item2;
                                        copyPointEnd = baseLine.Evaluate(cumulatedLength / baseLength, true);
                                        Line line = Line.CreateBound(copyPointStart, copyPointEnd);
                                        lc.Curve = line;
                                        Trace.WriteLine($"cumulated length: {lengthArray[0].Item1 * FT2MM} - {cumulatedLength * FT2MM}");
                                        Trace.Flush();
                                        // shiftBack points from the new end towards the old end,
                                        // scaled by the fitting offset, and sets where each copy
                                        // begins.
                                        shiftBack = (unmovedCopyPointEnd - copyPointEnd).Normalize() * angleForNewBasepoint;
                                        // shift places the fitting's location point relative to a
                                        // piece end, at the distance from the mating connector to
                                        // that point, signed by the offset. With an offset of 0,
                                        // Sign gives 0 and the point sits on the piece end.
                                        shift = (unmovedCopyPointEnd - copyPointEnd).Normalize() * Abs(copyC.Origin.DistanceTo(lp.Point)) * Sign(angleForNewBasepoint);
                                        t.Commit();

                                        t.Start("verschiebe Verbinder");
                                        // Moves the fitting to follow the shortened end, then
                                        // connects it to the original's end connector, which moved
                                        // with the curve.
                                        XYZ shiftConn = copyPointEnd + shift - lp.Point;
                                        lp.Move(shiftConn);
                                        cOrg.ConnectTo(copyC);
                                        Trace.WriteLine($"distance: {cOrg.Origin.DistanceTo(copyC.Origin)}");
                                        Trace.Flush();
                                        t.Commit();
                                    }
                                    catch (Exception ex)
                                    {
                                        Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                                        Trace.Indent();
                                        Trace.WriteLine($"{ex.StackTrace}");
                                        Trace.Unindent();
                                        Trace.Flush();
                                        throw;
                                    }
                                }

                                // cNtoI is the fitting's free end connector, the one not joined to
                                // the original; the first copy's matching end is connected to it.
                                // If several connectors match, the last one enumerated is used.
                                Connector cNtoI = null;
                                foreach (Connector c in csor)
                                {
                                    if (!c.IsConnectedTo(cOrg) && c.ConnectorType == ConnectorType.End)
                                    {
                                        cNtoI = c;
                                    }
                                }

                                //all other parts
                                List<ElementId> elementIds = new List<ElementId>();
                                MEPCurve mepCurveCopy = null;
                                using (Transaction t = new Transaction(doc))
                                {
                                    try
                                    {
                                        // elementIds holds the previous piece and its fitting.
                                        // Each round copies that pair, so every new piece is made
                                        // from the one before it.
                                        ElementId newElementId = ecopy.Id;
                                        elementIds.Add(ecopy.Id);
                                        elementIds.Add(fic.Id);
                                        int count = lengthArray.Count;
                                        for (int i = 1; i < count; i++)
                                        {
                                            t.Start("copy Elements");
                                            // Moves the copy so that it starts one fitting offset
                                            // past the previous piece's end.
                                            XYZ translation = (copyPointEnd + shiftBack - copyPointStart);
                                            // The last piece needs no fitting after it, so the
                                            // fitting id is dropped before copying.
                                            if(i == count - 1)
                                            {
                                                elementIds.Remove(fic.Id);
                                            }
                                            // The first returned id is taken as the curve copy.
                                            elementIds = ElementTransformUtils.CopyElements(doc, elementIds, translation) as List<ElementId>;
                                            newElementId = elementIds[0];
                                            mepCurveCopy = doc.GetElement(newElementId) as MEPCurve;
                                            Connector piecePntr = cNtoI;
                                            // Of the copy's free end connectors, the one at the
                                            // previous fitting's free connector is joined to it.
                                            // The other is kept in cOrg and, after the last piece,
                                            // is joined to cn.
                                            foreach (Connector c in mepCurveCopy.ConnectorManager.Connectors)
                                            {
                                                if (c.ConnectorType == ConnectorType.End && !c.IsConnected)
                                                {
                                                    if (c.Origin.IsAlmostEqualTo(piecePntr.Origin, EPS))
                                                    {
                                                        c.ConnectTo(cNtoI);
                                                    }
                                                    else
                                                    {
                                                        cOrg = c;
                                                    }
                                                }
                                            }

                                            // Advances the running total and redraws the copy from
                                            // its own start to the point at that total on the
                                            // original line. For example, 2000 plus 2000 of 5000
                                            // mm ends it at 0.8 of baseLine.
                                            cumulatedLength += lengthArray[i].Item2;
                                            Trace.WriteLine($"cumulated length: {lengthArray[i].Item1 * FT2MM} - {cumulatedLength * FT2MM}");
                                            Trace.Flush();
                                            lc = mepCurveCopy.Location as LocationCurve;
                                            copyPointStart = lc.Curve.GetEndPoint(0);
                                            copyPointEnd = baseLine.Evaluate(cumulatedLength / baseLength, true);
                                            Line ocLine = Line.CreateBound(copyPointStart, copyPointEnd);
                                            lc.Curve = ocLine;
                                            t.Commit();
                                            // A branch detached during planning is moved onto this
                                            // piece, provided it has not been reconnected.
                                            if (null != lengthArray[i].Item3)
                                            {
                                                Connector cUse = lengthArray[i].Item3;
                                                if (!cUse.IsConnected)
                                                {
                                                    BuiltInCategory bCat = (BuiltInCategory)cUse.Owner.Category.Id.IntegerValue;

                                                    // A duct fitting on the branch is replaced: the
                                                    // branch duct attached to it is found, the old
                                                    // fitting is deleted, and a new takeoff is created
                                                    // from that duct's connector onto the copy.
                                                    if (bCat == BuiltInCategory.OST_DuctFitting)
                                                    {
                                                        foreach (Connector cRem in (cUse.Owner as FamilyInstance).MEPModel.ConnectorManager.Connectors)
                                                        {
                                                            if (cRem.ConnectorType == ConnectorType.End && cRem.IsConnected)
                                                            {
                                                                foreach (Connector c in cRem.AllRefs)
                                                                {
                                                                    if (ConnectorType.End == c.ConnectorType && cRem.IsConnectedTo(c) && c.Owner is MEPCurve)
                                                                    {
                                                                        t.Start("copy Elements");
                                                                        doc.Delete(cUse.Owner.Id);
                                                                        doc.Create.NewTakeoffFitting(c, mepCurveCopy);
                                                                        t.Commit();
                                                                        break;
                                                                    }
                                                                }
                                                                break;
                                                            }
                                                        }
                                                    }
                                                    else if (bCat == BuiltInCategory.OST_DuctTerminal)
                                                    {
                                                        // Air terminals are attached directly onto the copy.
                                                        if (ConnectorType.End == cUse.ConnectorType && !cUse.IsConnected)
                                                        {
                                                            t.Start("copy Elements");
                                                            MechanicalUtils.ConnectAirTerminalOnDuct(doc, cUse.Owner.Id, mepCurveCopy.Id);
                                                            t.Commit();
                                                        }
                                                    }
                                                }
                                            }

                                            t.Start("copy Elements");
                                            // For every piece but the last, the fitting copied
                                            // with this piece becomes the current one. Its free
                                            // connector becomes the next cNtoI, and it is moved to
                                            // this piece's end by the same shift as the first
                                            // fitting.
                                            if(i < count - 1)
                                            {
                                                fic = doc.GetElement(elementIds[1]) as FamilyInstance;
                                                csnp = fic.MEPModel.ConnectorManager.Connectors;
                                                foreach (Connector c in csnp)
                                                {
                                                    if(!c.IsConnected)
                                                    {
                                                        cNtoI = c;
                                                    }
                                                }
                                                LocationPoint lp = fic.Location as LocationPoint;
                                                XYZ shiftCopy = copyPointEnd + shift - lp.Point;
                                                lp.Move(shiftCopy);
                                            }
                                            else if(null != cn)
                                            {
                                                // After the last piece, the neighbour detached from
                                                // the original end is joined to the last piece's
                                                // free end.
                                                cn.ConnectTo(cOrg);
                                            }
                                            t.Commit();
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                                        Trace.Indent();
                                        Trace.WriteLine($"{ex.StackTrace}");
                                        Trace.Unindent();
                                        Trace.Flush();
                                        // Rethrowing after tracing lets the exception leave the
                                        // transaction group unassimilated, so the group's changes
                                        // are rolled back; Execute then traces it again.
                                        throw;
                                    }
                                }
                            }
                        }
                        // Merges every committed transaction of all processed elements into one
                        // undo step.
                        tgl.Assimilate();
                    }
                }
            }
        }
    }
}
