/*
 * Splits selected straight ducts, pipes, cable trays and conduits into pieces of a configured
 * length, joined by union fittings. Execute passes a licence check and hands over to Run. Run
 * loads per-kind piece lengths, minimum gaps and on/off flags from the current user's registry
 * into Data, shows SplitElementsForm and, on OK, writes the values back and calls SplitElements.
 * SplitElements maps each MEP curve type to a union family, then works through the selection one
 * element at a time. For each element it plans cut positions around taps and accessories, shortens
 * the original and appends moved copies of curve and fitting. Its transactions all run inside one
 * TransactionGroup that becomes a single undo step.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;

using DalroMex;
using VelvaTro_Utils;

using Microsoft.Win32;

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows.Forms;

namespace SplitMEPElements
{
    /// <summary>
    /// Manual transaction mode means Revit opens no transaction around the command, so every model
    /// change must go through the transactions that SplitElements starts itself.
    /// </summary>
    [TransactionAttribute(TransactionMode.Manual)]
    [RegenerationAttribute(RegenerationOption.Manual)]
    [JournalingAttribute(JournalingMode.UsingCommandData)]
    public class Command : IExternalCommand
    {
        /// <summary>
        /// Revit keeps lengths internally in feet, so the millimetre settings are divided by this
        /// factor before use, e.g. a 1500 mm piece length becomes 1500 / 304.8 ≈ 4.921 ft.
        /// </summary>
        private const double FT2MM = 304.8; // convert from foot to mm
        /// <summary>
        /// Tolerance passed to IsAlmostEqualTo for connector origins and direction vectors, and the
        /// floor below which the spacing between a fitting's two connectors counts as zero.
        /// </summary>
        private const double EPS = 0.0000001;

        #region private data
        private Dictionary<ElementId, List<Tuple<ElementId, Connector>>> m_dictElId = new Dictionary<ElementId, List<Tuple<ElementId, Connector>>>();
        #endregion

        #region public methods
        /// <summary>
        /// Revit entry point: when Manager reports no valid licence the command returns Cancelled
        /// without touching the model or showing any dialog; otherwise the result of Run is
        /// returned unchanged.
        /// </summary>
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            if (!Manager.Instance.IsValidLicense(false))
            {
                return Result.Cancelled;
            }
            return Run(commandData);
        }

        /// <summary>
        /// The command behind the licence check: settings, dialog and split.
        /// </summary>
        internal Result Run(ExternalCommandData commandData)
        {
            UIApplication uiapp = commandData.Application;
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.ApplicationServices.Application app = uiapp.Application;
            Document doc = uidoc.Document;

            #region Licensecheck and some settings
            // Failures while reading the registry are only logged. The
            // dialog still opens with whatever values are in Data.
            try
            {
                //Überprüfung, ob Elemente ausgewählt wurden
                if (uidoc.Selection.GetElementIds().Count == 0)
                {
                    // An empty selection ends the command with Failed before any setting is read
                    // or the dialog is shown, since SplitElements works only on the current
                    // selection.
                    MessageBox.Show("keine zu trennenden Elemente gewählt", "Warnung", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
                    return Result.Failed;
                }


                // The same key is written after the dialog. It is opened writable here, and when
                // it does not exist OpenSubKey returns null, which leaves every Data value as it
                // was.
                const string regKey = "SOFTWARE\\RALDERIO\\REVIT\\2020\\SplitMEPElements\\Parameter";
                RegistryKey key = Registry.CurrentUser.OpenSubKey(regKey, true);

                if (key != null)
                {
                    // For each of the five element kinds the block reads a piece length, a minimum
                    // gap and an active flag. Each assignment runs whether or not the value
                    // exists, and TryParse writes 0 on failure, so a missing or unreadable value
                    // sets the Data property to 0.0 or false instead of keeping its earlier value.
                    double tmpdbl = 0.0;

                    // Parsing uses the current culture, as does the plain ToString used when the
                    // values are saved, so a value written on one machine reads back the same
                    // there.
                    if (key.GetValue("luftKanalSlaenge") != null) double.TryParse((key.GetValue("luftKanalSlaenge")).ToString(), out tmpdbl);
                        Data.LuftKanalSlaenge = tmpdbl;

                    tmpdbl = 0.0;
                    if (key.GetValue("luftKanalSlaengeMin") != null) double.TryParse((key.GetValue("luftKanalSlaengeMin")).ToString(), out tmpdbl);
                        Data.LuftKanalSlaengeMin = tmpdbl;

                    int tmpVal = 0;
                    if (key.GetValue("luftKanalActive") != null) int.TryParse((key.GetValue("luftKanalActive")).ToString(), out tmpVal);
                        // Flags are stored as DWORD values and a saved true becomes 1, so only a
                        // stored 1 reads back as active; any other number or a missing value means
                        // inactive.
                        Data.LuftKanalActive = tmpVal == 1 ? true : false;

                    tmpdbl = 0.0;
                    if (key.GetValue("luftRohrSlaenge") != null) double.TryParse((key.GetValue("luftRohrSlaenge")).ToString(), out tmpdbl);
                        Data.LuftRohrSlaenge = tmpdbl;

                    tmpdbl = 0.0;
                    if (key.GetValue("luftRohrSlaengeMin") != null) double.TryParse((key.GetValue("luftRohrSlaengeMin")).ToString(), out tmpdbl);
                        Data.LuftRohrSlaengeMin = tmpdbl;

                    tmpVal = 0;
                    if (key.GetValue("luftRohrActive") != null) int.TryParse((key.GetValue("luftRohrActive")).ToString(), out tmpVal);
                        Data.LuftRohrActive = tmpVal == 1 ? true : false;

                    tmpdbl = 0.0;
                    if (key.GetValue("wasserRohrSlaenge") != null) double.TryParse((key.GetValue("wasserRohrSlaenge")).ToString(), out tmpdbl);
                        Data.WasserRohrSlaenge = tmpdbl;

                    tmpdbl = 0.0;
                    if (key.GetValue("wasserRohrSlaengeMin") != null) double.TryParse((key.GetValue("wasserRohrSlaengeMin")).ToString(), out tmpdbl);
                        Data.WasserRohrSlaengeMin = tmpdbl;

                    tmpVal = 0;
                    if (key.GetValue("wasserRohrActive") != null) int.TryParse((key.GetValue("wasserRohrActive")).ToString(), out tmpVal);
                        Data.WasserRohrActive = tmpVal == 1 ? true : false;

                    tmpdbl = 0.0;
                    if (key.GetValue("kabelKanalSlaenge") != null) double.TryParse((key.GetValue("kabelKanalSlaenge")).ToString(), out tmpdbl);
                        Data.KabelKanalSlaenge = tmpdbl;

                    tmpdbl = 0.0;
                    if (key.GetValue("kabelKanalSlaengeMin") != null) double.TryParse((key.GetValue("kabelKanalSlaengeMin")).ToString(), out tmpdbl);
                        Data.KabelKanalSlaengeMin = tmpdbl;

                    tmpVal = 0;
                    if (key.GetValue("kabelKanalActive") != null) int.TryParse((key.GetValue("kabelKanalActive")).ToString(), out tmpVal);
                        Data.KabelKanalActive = tmpVal == 1 ? true : false;

                    tmpdbl = 0.0;
                    if (key.GetValue("kabelDurchfSlaenge") != null) double.TryParse((key.GetValue("kabelDurchfSlaenge")).ToString(), out tmpdbl);
                        Data.KabelDurchfSlaenge = tmpdbl;

                    tmpdbl = 0.0;
                    if (key.GetValue("kabelDurchfSlaengeMin") != null) double.TryParse((key.GetValue("kabelDurchfSlaengeMin")).ToString(), out tmpdbl);
                        Data.KabelDurchfSlaengeMin = tmpdbl;

                    tmpVal = 0;
                    if (key.GetValue("kabelDurchfActive") != null) int.TryParse((key.GetValue("kabelDurchfActive")).ToString(), out tmpVal);
                        Data.KabelDurchfActive = tmpVal == 1 ? true : false;
                }
            }
            catch (Exception ex)
            {
                // Failures are written to the Trace listeners as a timestamped message followed by
                // the indented stack trace; each catch block in this file uses this same pattern.
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
            #endregion

            try
            {
                // The form is shown modally and its nullable DialogResult decides the outcome:
                // null or false ends the command with Cancelled, so nothing is saved and the model
                // stays unchanged.
                var form = new SplitElementsForm();
                form.ShowDialog();

                if (form.DialogResult == null ||
                    false == form.DialogResult.Value)
                {
                    return Result.Cancelled;
                }


                if (true == form.DialogResult)
                {
                    const string regKey = "SOFTWARE\\RALDERIO\\REVIT\\2020\\SplitMEPElements\\Parameter";
                    // CreateSubKey opens the key or creates it, so confirmed values are saved even
                    // on first use. Lengths go out as culture-formatted strings and flags as
                    // DWORDs, the forms Run parses when reading them; FromStartPoint is written as
                    // well.
                    RegistryKey key = Registry.CurrentUser.CreateSubKey(regKey);

                    if (key != null)
                    {

                        key.SetValue("luftKanalSlaenge", Data.LuftKanalSlaenge.ToString());
                        key.SetValue("luftKanalSlaengeMin", Data.LuftKanalSlaengeMin.ToString());
                        key.SetValue("luftKanalActive", Data.LuftKanalActive, RegistryValueKind.DWord);
                        key.SetValue("luftRohrSlaenge", Data.LuftRohrSlaenge.ToString());
                        key.SetValue("luftRohrSlaengeMin", Data.LuftRohrSlaengeMin.ToString());
                        key.SetValue("luftRohrActive", Data.LuftRohrActive, RegistryValueKind.DWord);
                        key.SetValue("wasserRohrSlaenge", Data.WasserRohrSlaenge.ToString());
                        key.SetValue("wasserRohrSlaengeMin", Data.WasserRohrSlaengeMin.ToString());
                        key.SetValue("wasserRohrActive", Data.WasserRohrActive, RegistryValueKind.DWord);
                        key.SetValue("kabelKanalSlaenge", Data.KabelKanalSlaenge.ToString());
                        key.SetValue("kabelKanalSlaengeMin", Data.KabelKanalSlaengeMin.ToString());
                        key.SetValue("kabelKanalActive", Data.KabelKanalActive, RegistryValueKind.DWord);
                        key.SetValue("kabelDurchfSlaenge", Data.KabelDurchfSlaenge.ToString());
                        key.SetValue("kabelDurchfSlaengeMin", Data.KabelDurchfSlaengeMin.ToString());
                        key.SetValue("kabelDurchfActive", Data.KabelDurchfActive, RegistryValueKind.DWord);
                        key.SetValue("fromStartPoint", Data.FromStartPoint, RegistryValueKind.DWord);
                    }
                    // The split starts only after the settings are stored. An exception escaping
                    // it, which the inner blocks rethrow, is logged below and turns the result
                    // into Cancelled.
                    SplitElements(uiapp);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return Result.Cancelled;
            }
            return Result.Succeeded;
        }
        #endregion

        #region private methods
        /// <summary>
        /// Reads only the active document, its current selection and the settings in Data. Elements
        /// that cannot be split because a tap zone is wider than one piece are rolled back,
        /// collected and reselected at the end; other unsuitable elements are skipped silently or
        /// after a message.
        /// </summary>
        internal static void SplitElements(UIApplication uiapp)
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.ApplicationServices.Application app = uiapp.Application;
            Document doc = uidoc.Document;

            // Check that the MEP modeling has been installed.
            if (!Validation.ValidateMep(app))
            {
                Validation.MepWarning();
                return;
            }
            // Check that the piping has been defined in the document, 
            // i.e. that placing elements will work.
            if (!Validation.ValidatePipesDefined(doc))
            {
                Validation.PipesDefinedWarning();
                return;
            }

            // Maps each MEPCurveType id to the FamilySymbol used as the union fitting between
            // pieces. A curve whose type has no entry cannot be split and is reported per element
            // further down.
            var dictMepTypeToFam = new Dictionary<ElementId, FamilySymbol>();

            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector.OfClass(typeof(MEPCurveType));

            foreach (MEPCurveType get in collector.ToElements().Cast<MEPCurveType>())
            {
                // Types with a routing preference manager take the part of the first Unions rule
                // whose element is exactly a FamilySymbol; later qualifying rules are ignored
                // because the key is then already present.
                RoutingPreferenceManager routingPreferenceManager = get.RoutingPreferenceManager;
                if (routingPreferenceManager != null)
                {
                    int ruleCount = routingPreferenceManager.GetNumberOfRules(RoutingPreferenceRuleGroupType.Unions);
                    for (int i = 0; i != ruleCount; i++)
                    {
                        RoutingPreferenceRule rule = routingPreferenceManager.GetRule(RoutingPreferenceRuleGroupType.Unions, i);

                        Element elem = doc.GetElement(rule.MEPPartId);

                        // The exact type comparison rejects any class derived from FamilySymbol,
                        // unlike the is test used in the other branch.
                        if (elem != null && typeof(FamilySymbol) == elem.GetType())
                        {
                            FamilySymbol symbol = elem as FamilySymbol;
                            Family family = symbol.Family;

                            if (!dictMepTypeToFam.ContainsKey(get.Id))
                            {
                                dictMepTypeToFam.Add(get.Id, symbol);
                            }
                        }
                    }
                }
                else
                {
                    // Types without a routing preference manager read their union family from this
                    // built-in parameter, looked up by its numeric value; an invalid id or a
                    // non-symbol element leaves the type unmapped.
                    Parameter p1 = get.get_Parameter((BuiltInParameter)(-1114131));
                    if (p1 != null)
                    {
                        ElementId id = p1.AsElementId();
                        if (id != ElementId.InvalidElementId)
                        {
                            Element elem = doc.GetElement(id);
                            if (elem != null && elem is FamilySymbol)
                            {
                                // Add cannot meet a duplicate key here, because each curve type is
                                // visited once and this branch adds at most one entry for it.
                                dictMepTypeToFam.Add(get.Id, elem as FamilySymbol);
                            }
                        }
                    }
                }
            }

            if (uidoc != null && uidoc.Selection != null)
            {
                // The group collects every transaction of the run. Each step commits on its own,
                // so later steps can see earlier results, yet the whole run becomes one undo entry
                // when the group is assimilated at the end.
                using (TransactionGroup transGroup = new TransactionGroup(doc))
                {
                    transGroup.Start("Schusslänge");

                    ICollection<ElementId> elemIds = uidoc.Selection.GetElementIds();
                    // Ids of curves that were rolled back because a tap's keep-out zone is wider
                    // than one piece; they become the selection at the end.
                    List<ElementId> unsplitIds = new List<ElementId>();

                    foreach (ElementId id in elemIds)
                    {
                        Element elem = doc.GetElement(id);
                        if (elem != null)
                        {
                            // Only MEP curves are processed; any other selected element is passed
                            // over without a message.
                            if (elem is MEPCurve)
                            {
                                ConnectorSet Connectors = null;

                                MEPCurve curv = elem as MEPCurve;
                                ElementId typeId = curv.GetTypeId();
                                MEPCurveType Mtype = doc.GetElement(typeId) as MEPCurveType;


                                // The warning is shown once for each affected element, which is
                                // then left unchanged.
                                if (false == dictMepTypeToFam.ContainsKey(Mtype.Id))
                                {
                                    MessageBox.Show("Element hat kein Verbindungselement", "Warnung", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
                                    continue;
                                }

                                Connectors = curv.ConnectorManager.Connectors;

                                LocationCurve loc = elem.Location as LocationCurve;

                                Autodesk.Revit.DB.Line axis = loc.Curve as Autodesk.Revit.DB.Line;
                                // A curve that is not a straight line, such as an arc, is skipped,
                                // because pieces are laid out along one straight axis.
                                if (axis == null) continue;

                                XYZ pt1, pt2;
                                pt1 = axis.GetEndPoint(0);
                                pt2 = axis.GetEndPoint(1);

                                // orgLine keeps the original geometry; every later position,
                                // including those of the copies, is evaluated on it even after the
                                // element itself has been shortened.
                                Autodesk.Revit.DB.Line orgLine = Autodesk.Revit.DB.Line.CreateBound(pt1, pt2);
                                // Length in feet; it is compared with rLen and used to normalise
                                // distances for Evaluate, e.g. 3 ft on a 10 ft run becomes
                                // parameter 0.3.
                                double orgLength = (pt2 - pt1).GetLength();
                                double rLen = 0.0;
                                // Ducts take the keep-out gap by the branch's shape; the other
                                // kinds take their own configured gap.
                                double? minGap = null;

                                // unionFitting is the fitting at the current joint. startConn and
                                // endConn are the curve's end connectors at pt1 and pt2.
                                // hangerConns holds curve-type connectors where taps or terminals
                                // join the side of the run. curConn is the neighbour that was
                                // attached at pt2.
                                FamilyInstance unionFitting = null;
                                Connector startConn = null;
                                Connector endConn = null;
                                List<Connector> hangerConns = new List<Connector>();

                                Connector curConn = null;
                                XYZ mVec = XYZ.Zero;
                                XYZ eVec = XYZ.Zero;
                                // Spacing between the union fitting's two connectors, i.e. the run
                                // length each joint takes up between two pieces.
                                double connectorDistance = 0.0;

                                // The dialog setting is the default. An accessory at either end
                                // overrides it below, so full-length pieces begin at the accessory
                                // and the odd remainder falls at the far end.
                                bool fromStartPoint = Data.FromStartPoint;

                                #region get connectors
                                // The end connector is disconnected inside this transaction. Every
                                // continue below leaves it uncommitted, and disposing a started
                                // Revit transaction rolls it back, so the neighbour is reconnected
                                // and the element left as it was.
                                using (Transaction trans = new Transaction(doc, "add nozzle connectors"))
                                {
                                    trans.Start();

                                    foreach (Connector conn in Connectors)
                                    {
                                        if (conn.ConnectorType == ConnectorType.End)
                                        {
                                            Debug.WriteLine(string.Format("conn: {0} shape: {1} width: {2:F1} height: {3:F1} radius: {4:F3}", conn.Origin, conn.Shape, conn.Width * FT2MM, conn.Height * FT2MM, conn.Radius * FT2MM));
                                            Debug.Flush();
                                            // An end connector belongs to pt1 when it sits there
                                            // and its BasisZ points away from the curve, from pt2
                                            // toward pt1; the mirrored test picks the connector at
                                            // pt2.
                                            if (true == conn.Origin.IsAlmostEqualTo(pt1, EPS) &&
                                                true == conn.CoordinateSystem.BasisZ.IsAlmostEqualTo((pt1 - pt2).Normalize(), EPS))
                                            {
                                                startConn = conn;
                                                foreach (Connector refs in conn.AllRefs)
                                                {
                                                    // At the start the connected neighbour is only
                                                    // inspected for being a duct or pipe accessory; it
                                                    // stays connected.
                                                    if (refs.ConnectorType == ConnectorType.End &&
                                                        refs.Owner.Id != curv.Id &&
                                                        refs.IsConnectedTo(startConn))
                                                    {
                                                        BuiltInCategory bic = (BuiltInCategory)refs.Owner.Category.Id.IntegerValue;
                                                        if (bic == BuiltInCategory.OST_DuctAccessory ||
                                                            bic == BuiltInCategory.OST_PipeAccessory)
                                                        {
                                                            fromStartPoint = true;
                                                        }
                                                    }
                                                }
                                            }
                                            else if (true == conn.Origin.IsAlmostEqualTo(pt2, EPS) &&
                                                     true == conn.CoordinateSystem.BasisZ.IsAlmostEqualTo((pt2 - pt1).Normalize(), EPS))
                                            {
                                                endConn = conn;
                                                foreach (Connector refs in conn.AllRefs)
                                                {
                                                    if (refs.ConnectorType == ConnectorType.End &&
                                                        refs.Owner.Id != curv.Id &&
                                                        refs.IsConnectedTo(endConn))
                                                    {
                                                        // At the end the neighbour is disconnected now so
                                                        // the union fitting can take this connector. It is
                                                        // kept in curConn to be reconnected to the last
                                                        // piece, or to the original on rollback.
                                                        endConn.DisconnectFrom(refs);
                                                        curConn = refs;
                                                        BuiltInCategory bic = (BuiltInCategory)curConn.Owner.Category.Id.IntegerValue;
                                                        if (bic == BuiltInCategory.OST_DuctAccessory ||
                                                            bic == BuiltInCategory.OST_PipeAccessory)
                                                        {
                                                            fromStartPoint = false;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        else if (conn.ConnectorType == ConnectorType.Curve)
                                        {
                                            // Curve-type connectors mark where taps, takeoffs or
                                            // terminals join the side of the run; each one defines
                                            // a keep-out zone for the joints.
                                            hangerConns.Add(conn);
                                        }
                                    }

                                    #region check section
                                    // A duct's branch is chosen by its end connector's profile:
                                    // rectangular uses the LuftKanal settings, any other profile
                                    // the LuftRohr settings. An inactive kind skips the element.
                                    if (elem is Autodesk.Revit.DB.Mechanical.Duct)
                                    {
                                        if (endConn.Shape == ConnectorProfileType.Rectangular)
                                        {
                                            if (false == Data.LuftKanalActive) continue;
                                            rLen = Data.LuftKanalSlaenge / FT2MM;
                                        }
                                        else
                                        {
                                            if (false == Data.LuftRohrActive) continue;
                                            rLen = Data.LuftRohrSlaenge / FT2MM;
                                        }
                                    }
                                    else if (elem is Autodesk.Revit.DB.Plumbing.Pipe)
                                    {
                                        if (false == Data.WasserRohrActive) continue;
                                        rLen = Data.WasserRohrSlaenge / FT2MM;
                                        // For pipes, cable trays and conduits the configured
                                        // minimum gap in millimetres applies to every tap,
                                        // whatever the tap's shape.
                                        minGap = Data.WasserRohrSlaengeMin;
                                    }
                                    else if (elem is Autodesk.Revit.DB.Electrical.CableTray)
                                    {
                                        if (false == Data.KabelKanalActive) continue;
                                        rLen = Data.KabelKanalSlaenge / FT2MM;
                                        minGap = Data.KabelKanalSlaengeMin;
                                    }
                                    else if (elem is Autodesk.Revit.DB.Electrical.Conduit)
                                    {
                                        if (false == Data.KabelDurchfActive) continue;
                                        rLen = Data.KabelDurchfSlaenge / FT2MM;
                                        minGap = Data.KabelDurchfSlaengeMin;
                                    }
                                    else continue;
                                    #endregion

                                    #region check length
                                    // A run shorter than one piece needs no joint; skipping here
                                    // rolls back the end disconnect as well.
                                    if (orgLength < rLen)
                                        continue;
                                    #endregion

                                    trans.Commit();
                                }
                                #endregion

                                #region add connection element and query the instance
                                // One entry per piece, ordered from pt1 to pt2. Item1 is the
                                // piece's end position in feet from pt1 and appears only in trace
                                // output. Item2 is the length of orgLine the piece occupies,
                                // including the fitting in front of it for every piece but the
                                // first. Item3 is a tap to be re-attached to that piece, or null.
                                List<Tuple<double, double, Connector>> lenAndConn = new List<Tuple<double, double, Connector>>();
                                // Running sum of Item2 values: the distance from pt1 at which the
                                // piece currently being placed ends.
                                double accuLen = 0.0;
                                Connector firstConn = null;
                                Connector lastConn = null;
                                using (Transaction trans = new Transaction(doc))
                                {
                                    try
                                    {
                                        LocationPoint loc2 = null;
                                        XYZ p1, p2;
                                        Autodesk.Revit.DB.Line iAxis;

                                        if (dictMepTypeToFam.ContainsKey(Mtype.Id))
                                        {
                                            trans.Start("create connection");

                                            FamilySymbol fS = dictMepTypeToFam[Mtype.Id];
                                            // The fitting is created at pt2 with its type's
                                            // default size, then sized, moved and turned to mate
                                            // with endConn.
                                            unionFitting = doc.Create.NewFamilyInstance(pt2, fS, StructuralType.NonStructural);


                                            // Size parameters are looked up through a list of
                                            // names, and the first one found wins. A family with
                                            // none of them keeps its default size, and a connector
                                            // that is neither rectangular nor round sets no size
                                            // at all.
                                            if (endConn.Shape == ConnectorProfileType.Rectangular)
                                            {
                                                Parameter pH = unionFitting.LookupParameter("a");
                                                if (pH == null)
                                                {
                                                    pH = unionFitting.LookupParameter("Kanal Höhe");
                                                }
                                                if (pH != null)
                                                {
                                                    pH.Set(endConn.Height);
                                                }
                                                pH = unionFitting.LookupParameter("b");
                                                if (pH == null)
                                                {
                                                    pH = unionFitting.LookupParameter("Kanal Breite");
                                                }
                                                if (pH != null)
                                                {
                                                    pH.Set(endConn.Width);
                                                }
                                            }
                                            else if (endConn.Shape == ConnectorProfileType.Round)
                                            {
                                                Parameter pR = unionFitting.LookupParameter("r1");
                                                if (pR == null)
                                                {
                                                    pR = unionFitting.LookupParameter("Nennradius");
                                                }
                                                if (pR == null)
                                                {
                                                    pR = unionFitting.LookupParameter("Nennradius 1");
                                                }
                                                if (pR != null)
                                                {
                                                    pR.Set(endConn.Radius);
                                                }
                                            }

                                            loc2 = unionFitting.Location as LocationPoint;

                                            var nozzles = unionFitting.MEPModel.ConnectorManager.Connectors;

                                            #region sort connectors
                                            // firstConn and lastConn are the first and last
                                            // connectors in the set's enumeration order. firstConn
                                            // is mated to the curve's end, while lastConn stays
                                            // free and is where the next piece starts.
                                            firstConn = (from Connector p in nozzles.Cast<Connector>().ToList() select p).First();
                                            lastConn = (from Connector p in nozzles.Cast<Connector>().ToList() select p).Last();
                                            #endregion

                                            #region move connection element
                                            // The fitting is translated so firstConn lies on
                                            // endConn. The rotations that follow use axes through
                                            // firstConn's origin, so that point stays on the
                                            // joint.
                                            if (false == firstConn.Origin.IsAlmostEqualTo(endConn.Origin, EPS))
                                            {
                                                XYZ moveVec = endConn.Origin - firstConn.Origin;
                                                loc2.Move(moveVec);
                                            }
                                            #endregion

                                            #region rotate connection element
                                            // Example: connectors 0.1 ft apart give
                                            // connectorDistance 0.1, so each joint after the first
                                            // piece uses 0.1 ft of the run. A spacing below EPS,
                                            // with both connectors at one point, counts as zero.
                                            connectorDistance = (firstConn.Origin - lastConn.Origin).GetLength();
                                            if (connectorDistance < EPS)
                                            {
                                                connectorDistance = 0.0;
                                            }
                                            // Mated connectors must face each other, so
                                            // firstConn's BasisZ has to end up opposite endConn's.
                                            // When both point the same way, a half turn about a
                                            // vertical axis flips the fitting. Otherwise it turns
                                            // about their common normal, with an extra half turn
                                            // if that left the axes parallel rather than opposed.
                                            if (false == endConn.CoordinateSystem.BasisZ.IsAlmostEqualTo(firstConn.CoordinateSystem.BasisZ.Negate(), EPS))
                                            {
                                                double rAngle = endConn.CoordinateSystem.BasisZ.AngleTo(firstConn.CoordinateSystem.BasisZ);
                                                if (Util.IsZero(rAngle))
                                                {
                                                    Autodesk.Revit.DB.Line rAxis = Autodesk.Revit.DB.Line.CreateBound(firstConn.Origin, firstConn.Origin + XYZ.BasisZ);
                                                    loc2.Rotate(rAxis, Math.PI);
                                                }
                                                else
                                                {
                                                    XYZ rAxisPt = endConn.CoordinateSystem.BasisZ.CrossProduct(firstConn.CoordinateSystem.BasisZ).Normalize();
                                                    Autodesk.Revit.DB.Line rAxis = Autodesk.Revit.DB.Line.CreateBound(firstConn.Origin, firstConn.Origin + rAxisPt);
                                                    loc2.Rotate(rAxis, -rAngle);
                                                    rAngle = endConn.CoordinateSystem.BasisZ.AngleTo(firstConn.CoordinateSystem.BasisZ);
                                                    if (Util.IsZero(rAngle))
                                                    {
                                                        loc2.Rotate(rAxis, Math.PI);
                                                    }
                                                }
                                            }
                                            #endregion

                                            trans.Commit();
                                        }

                                        #region rotate connection element
                                        // With the axes opposed, the fitting may still need
                                        // rolling about the run axis to line up the
                                        // cross-sections. Equal BasisY vectors get a half turn;
                                        // otherwise the turn is the angle between them modulo π,
                                        // skipped when that is zero. Example: 90° apart gives a
                                        // 90° turn, 180° apart gives none.
                                        trans.Start("position connection");
                                        p1 = firstConn.CoordinateSystem.BasisY;
                                        p2 = endConn.CoordinateSystem.BasisY;
                                        iAxis = Autodesk.Revit.DB.Line.CreateBound(firstConn.Origin, firstConn.Origin + firstConn.CoordinateSystem.BasisZ);
                                        if (true == p1.IsAlmostEqualTo(p2, EPS))
                                        {
                                            loc2.Rotate(iAxis, Math.PI);
                                        }
                                        else if (false == p1.IsAlmostEqualTo(p2, EPS))
                                        {
                                            double rAngle = p1.AngleTo(p2) % Math.PI;
                                            if (false == Util.IsZero(rAngle))
                                            {
                                                loc2.Rotate(iAxis, rAngle);
                                            }
                                        }
                                        trans.Commit();
                                        #endregion

                                        if (rLen > orgLength)
                                            continue;

                                        // First cut. Example: from the start with rLen 3 ft it
                                        // lies at 3; from the end on a 10 ft run with a 0.5 ft
                                        // fitting it lies at 10 - 3 - 0.5 = 6.5, so one step
                                        // always spans one piece plus one joint.
                                        double accLength = rLen;
                                        double prvLength = 0.0;
                                        if (false == fromStartPoint)
                                        {
                                            prvLength = orgLength;
                                            accLength = prvLength - rLen - connectorDistance;
                                        }

                                        bool rolledBack = false;
                                        // Each pass places one piece. It first checks whether the
                                        // run is used up, then moves the cut out of a tap zone or
                                        // hands a tap lying on the piece over to it, records the
                                        // piece and advances the cut by rLen + connectorDistance.
                                        while (true)
                                        {
                                            double elemLength = 0.0;
                                            if (fromStartPoint)
                                            {
                                                if (accLength > orgLength)
                                                {
                                                    // The final piece takes what is left: orgLength +
                                                    // rLen + connectorDistance - accLength equals
                                                    // orgLength - prvLength. Example: orgLength 9, rLen
                                                    // 3 and 0.5 ft fittings give cuts at 3 and 6.5, then
                                                    // 10 > 9, so the last entry is (9, 2.5) and the
                                                    // lengths read 3, 3.5, 2.5.
                                                    elemLength = orgLength + rLen + connectorDistance - accLength;
                                                    lenAndConn.Add(new Tuple<double, double, Connector>(orgLength, elemLength, null));

                                                    for (int i = 1; i < lenAndConn.Count; i++)
                                                    {
                                                        if (lenAndConn[i].Item3 != null && i > 2)
                                                        {
                                                            break;
                                                        }
                                                    }
                                                    break;
                                                }
                                            }
                                            else
                                            {
                                                if (accLength < 0.0)
                                                {
                                                    // From the end the loop stops once the next cut
                                                    // would fall before pt1, and the remainder prvLength
                                                    // becomes the first piece at index 0. Example:
                                                    // orgLength 10, rLen 3, 0.5 ft fittings give (10,
                                                    // 3.5) and (6.5, 3.5), then accLength -0.5 puts (3,
                                                    // 3) in front.
                                                    elemLength = prvLength;
                                                    lenAndConn.Insert(0, new Tuple<double, double, Connector>(prvLength, elemLength, null));

                                                    for (int i = lenAndConn.Count - 1; i > 0; i--)
                                                    {
                                                        if (lenAndConn[i].Item3 != null && i < lenAndConn.Count - 2)
                                                        {
                                                            break;
                                                        }
                                                    }
                                                    break;
                                                }
                                            }

                                            double tmpMinDist = 0.0;
                                            double tmpMaxDist = 0.0;
                                            Connector dConn = null;

                                            // Each tap is projected onto orgLine. Its keep-out
                                            // zone is the projection minus and plus half the
                                            // branch width, or the radius, plus any cover
                                            // overhang, widened on each side by the gap converted
                                            // from millimetres to feet. Only the first connected
                                            // end connector on the tap counts.
                                            foreach (Connector cont in hangerConns)
                                            {
                                                IntersectionResult ires = orgLine.Project(cont.Origin);
                                                foreach (Connector refCont in cont.AllRefs)
                                                {
                                                    if (true == refCont.IsConnectedTo(cont) &&
                                                        refCont.ConnectorType == ConnectorType.End)
                                                    {
                                                        int bicInt = refCont.Owner.Category.Id.IntegerValue;

                                                        double tmpAddLen = 0.0;
                                                        if (bicInt == (int)BuiltInCategory.OST_DuctTerminal &&
                                                            refCont.Owner.LookupParameter("Abdeckung Überstand") != null)
                                                        {
                                                            // On an air terminal the cover overhang parameter is
                                                            // read as an internal length and widens the zone on
                                                            // both sides.
                                                            tmpAddLen = refCont.Owner.LookupParameter("Abdeckung Überstand").AsDouble();
                                                        }
                                                        if (refCont.Shape == ConnectorProfileType.Rectangular)
                                                        {
                                                            // Example: a 400 mm wide rectangular branch at 2000
                                                            // mm along the run with a 100 mm gap gives a zone
                                                            // from 1700 to 2300 mm, about 5.577 to 7.546 ft.
                                                            tmpMinDist = ires.Parameter - ((refCont.Width / 2.0) + tmpAddLen) - (minGap ?? Data.LuftKanalSlaengeMin) / FT2MM;
                                                            tmpMaxDist = ires.Parameter + ((refCont.Width / 2.0) + tmpAddLen) + (minGap ?? Data.LuftKanalSlaengeMin) / FT2MM;
                                                        }
                                                        else if (refCont.Shape == ConnectorProfileType.Round)
                                                        {
                                                            tmpMinDist = ires.Parameter - (refCont.Radius + tmpAddLen) - (minGap ?? Data.LuftRohrSlaengeMin) / FT2MM;
                                                            tmpMaxDist = ires.Parameter + (refCont.Radius + tmpAddLen) + (minGap ?? Data.LuftRohrSlaengeMin) / FT2MM;
                                                        }
                                                        break;
                                                    }
                                                }

                                                // If a zone is wider than a piece, no cut position
                                                // can avoid it. The fitting is then deleted, the end
                                                // neighbour reconnected and the element recorded in
                                                // unsplitIds, before the curve is ever shortened.
                                                // With the 600 mm zone above, any piece length under
                                                // 600 mm ends up here.
                                                if (Math.Abs(tmpMaxDist - tmpMinDist) > rLen)
                                                {
                                                    trans.Start("rollback connection");
                                                    if (null != curConn)
                                                        endConn.ConnectTo(curConn);
                                                    doc.Delete(unionFitting.Id);
                                                    trans.Commit();
                                                    unsplitIds.Add(elem.Id);
                                                    rolledBack = true;
                                                    break;
                                                }

                                                if (fromStartPoint)
                                                {
                                                    // A joint whose span (the cut plus the fitting
                                                    // length) overlaps the zone is pulled back so that
                                                    // the fitting ends just before the zone. The piece
                                                    // before it becomes shorter than standard. Only the
                                                    // first conflicting connector is handled per step.
                                                    // A tap in the first piece stays on the original
                                                    // element, which keeps that piece.
                                                    if (((accLength + connectorDistance) > tmpMinDist) && (accLength < tmpMaxDist))
                                                    {
                                                        // Example: with the zone 5.577 to 7.546 ft and 0.5
                                                        // ft fittings, a cut at 6.5 moves to 5.077, so the
                                                        // fitting ends exactly at 5.577 and the piece before
                                                        // it is about 0.92 ft shorter than standard.
                                                        accLength = tmpMinDist - connectorDistance;
                                                        break;
                                                    }
                                                    else if (lenAndConn.Count > 0 && prvLength < ires.Parameter && accLength > ires.Parameter)
                                                    {
                                                        foreach (Connector refCont in cont.AllRefs)
                                                        {
                                                            if (true == refCont.IsConnectedTo(cont) &&
                                                                refCont.ConnectorType == ConnectorType.End)
                                                            {
                                                                trans.Start("disconnect connection");
                                                                dConn = refCont;
                                                                hangerConns.Remove(cont);
                                                                dConn.DisconnectFrom(cont);

                                                                trans.Commit();

                                                                break;
                                                            }
                                                        }
                                                        break;
                                                    }
                                                }
                                                else
                                                {
                                                    // When splitting from the end, a conflicting joint
                                                    // is pushed toward the start, past the far edge of
                                                    // the keep-out zone. A piece reaching the start
                                                    // becomes the first one once the zero remainder is
                                                    // dropped, so its tap stays on the original element.
                                                    if (((accLength + connectorDistance) > tmpMinDist) && (accLength < tmpMaxDist))
                                                    {
                                                        // From the end the cut jumps to tmpMaxDist, e.g.
                                                        // from 6.5 to 7.546 ft for the zone above. Without a
                                                        // break, the remaining taps are then checked against
                                                        // the moved cut, unlike the start direction, which
                                                        // stops at the first conflict.
                                                        accLength = tmpMaxDist;
                                                    }
                                                    else if (false == Util.IsZero(accLength) && prvLength > ires.Parameter && accLength < ires.Parameter)
                                                    {
                                                        foreach (Connector refCont in cont.AllRefs)
                                                        {
                                                            if (true == refCont.IsConnectedTo(cont) &&
                                                                refCont.ConnectorType == ConnectorType.End)
                                                            {
                                                                trans.Start("disconnect connection");
                                                                dConn = refCont;
                                                                hangerConns.Remove(cont);
                                                                dConn.DisconnectFrom(cont);

                                                                trans.Commit();

                                                                break;
                                                            }
                                                        }
                                                        break;
                                                    }
                                                }
                                            }
                                            // After a rollback no piece is recorded; the continue
                                            // below then moves on to the next selected element.
                                            if (rolledBack) break;

                                            // Math.Abs lets one formula serve both directions,
                                            // whether accLength lies after or before prvLength.
                                            elemLength = Math.Abs(accLength - prvLength);
                                            Trace.WriteLine(string.Format("accuLen: {0:F3} - prevLen: {1:F3} - elementLen: {2:F3}", accLength * FT2MM, prvLength * FT2MM, elemLength * FT2MM));
                                            Trace.Flush();

                                            if (fromStartPoint)
                                            {
                                                lenAndConn.Add(new Tuple<double, double, Connector>(accLength, elemLength, dConn));
                                            }
                                            else
                                            {
                                                // From the end each piece is inserted at index 0, so
                                                // the list stays ordered from pt1 to pt2 and the
                                                // copying below walks it the same way for both
                                                // directions.
                                                lenAndConn.Insert(0, new Tuple<double, double, Connector>(prvLength, elemLength, dConn));
                                            }
                                            prvLength = accLength;
                                            // The next cut lies one piece plus one fitting further
                                            // along in the chosen direction, e.g. 3 + 3 + 0.5 =
                                            // 6.5 ft from the start.
                                            accLength += fromStartPoint ? rLen + connectorDistance : -(rLen + connectorDistance);
                                        }
                                        if (rolledBack) continue;

                                        // A zero piece appears when the length divides exactly:
                                        // the first one from the end, the last one from the start.
                                        // Keeping it would shorten the original curve to nothing, or
                                        // add a piece running back over the last fitting.
                                        if (Util.IsZero(lenAndConn[0].Item2))
                                        {
                                            lenAndConn.RemoveAt(0);
                                        }
                                        else if (Util.IsZero(lenAndConn[lenAndConn.Count - 1].Item2))
                                        {
                                            lenAndConn.RemoveAt(lenAndConn.Count - 1);
                                        }

                                        // The original keeps pt1 and now ends after the first
                                        // piece's length, evaluated on orgLine as a normalised
                                        // parameter: 3 ft of a 10 ft run evaluates at 0.3. The
                                        // code then reads endConn's origin at the new end.
                                        trans.Start("Element verkuerzen");
                                        #region shorten element
                                        accuLen = lenAndConn[0].Item2;

                                        pt2 = orgLine.Evaluate(accuLen / orgLength, true);
                                        Autodesk.Revit.DB.Line shortLine = Autodesk.Revit.DB.Line.CreateBound(pt1, pt2);
                                        loc.Curve = shortLine;
                                        Trace.WriteLine(string.Format("cumulated length: {0:F3} - {1:F3}", lenAndConn[0].Item1 * FT2MM, shortLine.Length * FT2MM));
                                        Trace.Flush();
                                        eVec = (pt2 - pt1).Normalize() * connectorDistance;
                                        trans.Commit();
                                        #endregion

                                        trans.Start("verschiebe Verbinder");
                                        #region move connector
                                        // The fitting is moved onto the new end of the shortened
                                        // element and joined to it; the original plus this fitting
                                        // form the first link of the chain.
                                        XYZ moveVec2 = endConn.CoordinateSystem.Origin - firstConn.CoordinateSystem.Origin;
                                        loc2.Move(moveVec2);

                                        endConn.ConnectTo(firstConn);
                                        Trace.WriteLine(string.Format("connectorDistance: {0:F3} - mVecLen: {1:F3} - distance: {2:F3}", connectorDistance * FT2MM, eVec.GetLength() * FT2MM, endConn.Origin.DistanceTo(firstConn.Origin) * FT2MM));
                                        Trace.Flush();

                                        trans.Commit();
                                        #endregion
                                    }
                                    catch (Exception ex)
                                    {
                                        Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                                        Trace.Indent();
                                        Trace.WriteLine(ex.StackTrace);
                                        Trace.Unindent();
                                        Trace.Flush();
                                        // An exception here ends the split, and the group, left
                                        // unassimilated, undoes every change made so far.
                                        throw;
                                    }
                                }
#endregion

                                #region remaining element
                                // pieceIds starts as the original element and its fitting. Each
                                // pass copies the previous pair so that its start lands on the
                                // free connector lastConn, then sets the copied curve's length to
                                // its planned end. With a single entry in lenAndConn no copy is
                                // made.
                                List<ElementId> pieceIds = new List<ElementId>();
                                MEPCurve curv2 = null;
                                using (Transaction trans = new Transaction(doc))
                                {
                                    try
                                    {
                                        ElementId elemId = elem.Id;
                                        pieceIds.Add(elem.Id);
                                        pieceIds.Add(unionFitting.Id);
                                        for (int i = 1, cnt = lenAndConn.Count; i < cnt; i++)
                                        {
                                            trans.Start("copy Elements");
                                            // The whole pair is translated, so the copy stays on
                                            // the original axis. Example: original 0 to 3 ft and
                                            // fitting 3 to 3.5 ft give a shift of 3.5 ft, so the
                                            // copy starts at 3.5.
                                            XYZ moveVec = lastConn.Origin - startConn.Origin;
                                            if (i == cnt - 1)
                                            {
                                                // The last piece is copied without a fitting, since
                                                // nothing follows it.
                                                pieceIds.Remove(unionFitting.Id);
                                            }

                                            // Index 0 of the returned ids is taken as the copied
                                            // curve and index 1 as its fitting. The returned list
                                            // replaces pieceIds, so the next pass copies this
                                            // copy.
                                            pieceIds = ElementTransformUtils.CopyElements(doc, pieceIds, moveVec) as List<ElementId>;
                                            elemId = pieceIds[0];
                                            curv2 = doc.GetElement(elemId) as MEPCurve;

                                            XYZ p3, p4;
                                            Autodesk.Revit.DB.Line newLine;

                                            // The copied curve's connector lying on lastConn
                                            // becomes startConn and is joined to it; any other
                                            // connector becomes endConn, and if there are several
                                            // the last one seen is kept.
                                            foreach (Connector conn2 in curv2.ConnectorManager.Connectors)
                                            {
                                                if (true == conn2.Origin.IsAlmostEqualTo(lastConn.Origin, EPS))
                                                {
                                                    startConn = conn2;
                                                    conn2.ConnectTo(lastConn);
                                                }
                                                else
                                                {
                                                    endConn = conn2;
                                                }
                                            }

                                            // Example: entries 3, 3.5, 3.5 on a 10 ft run place
                                            // the copies' ends at 6.5 and 10 ft, parameters 0.65
                                            // and 1.0, so each copy is 3 ft long after its 0.5 ft
                                            // fitting.
                                            accuLen = accuLen + lenAndConn[i].Item2;
                                            loc = curv2.Location as LocationCurve;
                                            p3 = startConn.Origin;
                                            p4 = orgLine.Evaluate(accuLen / orgLength, true);
                                            newLine = Autodesk.Revit.DB.Line.CreateBound(p3, p4);
                                            loc.Curve = newLine;

                                            trans.Commit();
                                            Trace.WriteLine(string.Format("Linelength: {0} - {1}", newLine.Length * FT2MM, accuLen * FT2MM));
                                            Trace.Flush();

                                            // A tap handed over during planning is re-attached
                                            // here if it is still free. For a duct fitting, the
                                            // old fitting is deleted and a new takeoff is created
                                            // on this copy from the branch curve's connector. An
                                            // air terminal is connected onto the copy with
                                            // MechanicalUtils. Taps of other categories stay
                                            // disconnected.
                                            if (lenAndConn[i].Item3 != null)
                                            {
                                                Connector cConn = lenAndConn[i].Item3;
                                                if (false == cConn.IsConnected)
                                                {
                                                    var holderId = cConn.Owner.Id;
                                                    BuiltInCategory bic = (BuiltInCategory)cConn.Owner.Category.Id.IntegerValue;
                                                    if (bic == BuiltInCategory.OST_DuctFitting)
                                                    {
                                                        FamilyInstance holder = cConn.Owner as FamilyInstance;
                                                        var connectors = holder.MEPModel.ConnectorManager.Connectors;
                                                        foreach (Connector conn in connectors)
                                                        {
                                                            if (conn.ConnectorType == ConnectorType.End &&
                                                                conn.IsConnected == true)
                                                            {
                                                                var refConns = conn.AllRefs;
                                                                foreach (Connector refConn in refConns)
                                                                {
                                                                    if (refConn.ConnectorType == ConnectorType.End &&
                                                                        conn.IsConnectedTo(refConn) &&
                                                                        refConn.Owner is MEPCurve)
                                                                    {
                                                                        trans.Start("copy Elements");

                                                                        // The old fitting is deleted first; the branch
                                                                        // curve's connector refConn then feeds
                                                                        // NewTakeoffFitting on curv2.
                                                                        doc.Delete(cConn.Owner.Id);
                                                                        doc.Create.NewTakeoffFitting(refConn, curv2);

                                                                        trans.Commit();
                                                                        break;
                                                                    }
                                                                }
                                                                break;
                                                            }
                                                        }
                                                    }
                                                    else if (bic == BuiltInCategory.OST_DuctTerminal &&
                                                            cConn.ConnectorType == ConnectorType.End &&
                                                            false == cConn.IsConnected)
                                                    {
                                                        trans.Start("copy Elements");

                                                        Autodesk.Revit.DB.Mechanical.MechanicalUtils.ConnectAirTerminalOnDuct(doc, cConn.Owner.Id, curv2.Id);

                                                        trans.Commit();
                                                        
                                                    }
                                                }
                                            }


                                            trans.Start("move Elements");
                                            { 
                                                // For every copy but the last, the copied fitting is
                                                // found again. Its connected connector becomes
                                                // firstConn and its free one lastConn, and the
                                                // fitting is moved so firstConn sits on the copy's
                                                // new end. lastConn then sets the next pass's
                                                // translation.
                                                if (i < cnt - 1)
                                                {
                                                    unionFitting = doc.GetElement(pieceIds[1]) as FamilyInstance;
                                                    Connectors = unionFitting.MEPModel.ConnectorManager.Connectors;

                                                    foreach (Connector co in Connectors)
                                                    {
                                                        if (co.IsConnected)
                                                        {
                                                            firstConn = co;
                                                            co.AllRefs.Cast<Connector>().Where(p => p.Owner is MEPCurve).ToList().First();
                                                        }
                                                        else
                                                        {
                                                            lastConn = co;
                                                        }
                                                    }

                                                    LocationPoint loc2 = unionFitting.Location as LocationPoint;
                                                    XYZ moveVec2 = endConn.Origin - firstConn.Origin;
                                                    loc2.Move(moveVec2);
                                                }
                                                else if (null != curConn)
                                                {
                                                    // After the last copy, the neighbour disconnected
                                                    // from the original end at the start is joined to
                                                    // the new end of the chain.
                                                    curConn.ConnectTo(endConn);
                                                }
                                            }
                                            trans.Commit();
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                                        Trace.Indent();
                                        Trace.WriteLine(ex.StackTrace);
                                        Trace.Unindent();
                                        Trace.Flush();
                                        throw;
                                    }
                                }
                                #endregion
                            }
                        }
                    }

                    // Elements rolled back because of oversized tap zones become the new selection
                    // and are brought into view before the warning.
                    if (unsplitIds.Any())
                    {
                        uidoc.Selection.SetElementIds(unsplitIds);
                        uidoc.ShowElements(unsplitIds);
                        uidoc.RefreshActiveView();

                        MessageBox.Show("Elemente konnten nicht aufgeteilt werden", "Warnung", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
                    }

                    // Assimilate merges every transaction committed above into one undo entry
                    // carrying the group's name.
                    transGroup.Assimilate();
                }
            }
        }
        #endregion
    }
}
