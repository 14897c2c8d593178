using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using log4net;
using PositionNumbers.Resources;
using System.Collections;

namespace PositionNumbers
{
    /// <summary>
    /// Revit calls Execute on its API thread when the dialog raises the external event, so all
    /// document access for the dialog happens here; GetName supplies the handler's display name.
    /// </summary>
    public class RequestHandler : IExternalEventHandler
    {
        #region Klassenvariable

        /// <summary>
        /// Millimetres per foot (1 ft = 304.8 mm); Revit stores lengths internally in feet.
        /// </summary>
        private const double FT2MM = 304.8;
        private const double EPS = 0.0000001;

        /// <summary>
        /// Overwritten at the start of every Execute with a new list built from the live Revit
        /// selection; HighlitePlantElements and DeletePlantParameterValues replace it with the ids
        /// of a whole plant, and DeletePosNumbers may append to it within the same call.
        /// </summary>
        private static List<ElementId> SelectedElementIds { get; set; }
        /// <summary>
        /// The browse order that InitializeSetManualPosNr builds: the selection as it came for
        /// "loose", or the chain walk order for "strand". It stays null until that request has run
        /// once, and HighlightIndexedPosNrElement reads it.
        /// </summary>
        private static List<ElementId> OrderedElementIds { get; set; }
        /// <summary>
        /// Position inside OrderedElementIds; reset to 0 on each InitializeSetManualPosNr and
        /// wrapped at both ends by HighlightIndexedPosNrElement, so it stays within 0..Count-1.
        /// </summary>
        private static int OrderedElementIdsIdx { get; set; }
        /// <summary>
        /// Running numeric value during AutoSetPosNumber: seeded from the start number, moved past
        /// numbers already taken, then advanced by FollowChain through nextPosNumber after each
        /// numbered element.
        /// </summary>
        private double PosNrCurValue { get; set; }


        #endregion  // Klassenvariable


        #region class ConnectedElementIds

        /// <summary>
        /// class ConnectedElementIds
        /// </summary>
        private class ConnectedElementIds
        {
            /// <summary>
            /// PosNr
            /// </summary>
            public string PosNr { get; set; } = string.Empty;


            /// <summary>
            /// Constructor
            /// </summary>
            public ConnectedElementIds()
            {
                // Each entry pairs a neighbouring element id with a flag telling whether that
                // neighbour is in the selection being numbered; getNextInChain and FollowChain
                // follow only entries flagged true, so a walk never leaves the selection.
                ConnElemIds = new List<Tuple<ElementId, bool>>();
            }


            /// <summary>
            /// List of ConnectedElementIds
            /// </summary>
            public List<Tuple<ElementId, bool>> ConnElemIds { get; set; }
 
        }   // class ConnectedElementIds


        #endregion  // class ConnectedElementIds


        #region Felder

        /// <summary>
        /// Single request slot that the dialog fills and Execute reads once per call through Take.
        /// </summary>
        private readonly Request m_request = new Request();

        static readonly ILog log
                = LogManager.GetLogger(typeof(RequestHandler));

        #endregion // Felder


        #region Eigenschaften

        /// <summary/>
        public Request Request => m_request;

        /// <summary>
        /// Adjacency map rebuilt on every strand or auto-number run: one entry per selected
        /// element, holding its existing PosNr string and its neighbours sorted by id. Every
        /// neighbour flagged true is also a key here, because the flag is set only for ids of the
        /// same selection whose elements were added as keys.
        /// </summary>
        private Dictionary<ElementId, ConnectedElementIds>
                               ElementIdChain { get; }
                                      = new Dictionary<ElementId, ConnectedElementIds>();
        /// <summary>
        /// Visited set shared by getNextInChain and FollowChain; it is cleared together with
        /// ElementIdChain, so each element is entered at most once per run even where the duct
        /// network forms a loop.
        /// </summary>
        private HashSet<ElementId> UsedElmntIds { get; }
                                      = new HashSet<ElementId>();


        #endregion  // Eigenschaften


        #region Verwaltungsoperationen

        /// <summary>
        /// Name reported to Revit for this external event handler, taken from the resources.
        /// </summary>
        public string GetName()
        {
            return Resources.VelvaTro.RequestHandlerName;
        }
        #endregion // Verwaltungsoperationen


        #region Ausführungsoperationen

         #region  method Execute

        /// <summary>
        /// Method: Execute
        /// </summary>
        /// <param name="uiapp"></param>
        public void Execute(UIApplication uiapp)
        {
            // Any exception from any request ends in the catch at the end of the method and is
            // only written to Trace, so no error reaches Revit from this handler.
            try
            {
                UIDocument uidoc = uiapp.ActiveUIDocument;
                Autodesk.Revit.ApplicationServices.Application revapp = uiapp.Application;
                var doc = uidoc.Document;
                // The request is fetched once; every branch reads its fields (DnValue, EnValue,
                // FnValue, SelListe, Refresh) from this object.
                ExchangeRequest request = Request.Take();

                // Captured before the switch, so branches see what the user had selected when the
                // event fired, unless a branch replaces the list.
                SelectedElementIds = uidoc.Selection.GetElementIds()
                                          .ToList();

                RequestId requestId = request.ReqId;

                #region request:select me
                switch (requestId)
                {
                    // An empty request ends the call without touching selection or dialog.
                    case RequestId.None:
                        return;

                    // Both helpers only fetch the active document objects and return; the model
                    // and dialog stay unchanged.
                    case RequestId.SetDataValues:                    // hier nix 
                        setDataValues(uiapp, request);                  // nix tun
                        break;

                    case RequestId.GetDataValues:                   // hier nix
                        getDataValues(uiapp);                           // nix tun
                        break;

                    // Replaces the selection with every element of the plant chosen in the
                    // dialog's combo boxes, reduced to duct elements, and brings them into view.
                    case RequestId.HighlitePlantElements:   // alle Elemente des gewählten Stranges selektieren

                        // schon selektierte Elmte abwählen
                        SelectedElementIds = getPlantElementIds(doc, 
                                                                request.DnValue,
                                                                request.SelListe)
                                                .ToList();
                        // nur MEPCurve und Formteile auswählen 
                        List<ElementId> selectedElmntIds = new List<ElementId>();
                        // Only MEPCurves and elements in one of the five duct categories are kept;
                        // any other id coming from the plant dictionary is dropped from the new
                        // selection.
                        foreach (var curId in SelectedElementIds)
                        {
                            var elmt = doc.GetElement(curId);
                            if ((elmt is MEPCurve) || (elmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctSystem)
                                                    || (elmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctCurves)
                                                    || (elmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctAccessory)
                                                    || (elmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctFitting)
                                                    || (elmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctTerminal))
                            {
                                selectedElmntIds.Add(curId); 
                            }
                        }

                        // akt. Selektion abwählen und neue setzen
                        uidoc.Selection.SetElementIds(selectedElmntIds);

                        // ShowElements zooms the active view to the new selection, and the refresh
                        // redraws it so the highlight appears at once.
                        uidoc.ShowElements(selectedElmntIds);
                        uidoc.RefreshActiveView();
                        break;


                    // Builds the selection from the dialog's chosen rows: each PosNumberDataItem
                    // contributes every id in every one of its number buckets, rows of other types
                    // are ignored and invalid ids are skipped.
                    case RequestId.HighlightPosNrElements:   // alle Elemente des gewählten PosNr.-Eintrags selektieren
                        ICollection<ElementId> selectedElIds = new List<ElementId>();
                        foreach (var item in request.SelListe)
                        {
                            if (item is PosNumberDataItem dataItem)
                            {
                                // Example: a row with buckets "01" {a, b} and "02" {c} adds a, b
                                // and c.
                                foreach (var kvPair in dataItem.PositionNumberDict)
                                {
                                    foreach (ElementId elmtId in kvPair.Value)
                                    {
                                        if (elmtId != ElementId.InvalidElementId)
                                        {
                                            selectedElIds.Add(elmtId);
                                        }
                                    }

                                }
                            }
                        }

                        // akt. Selektion abwählen und neue setzen
                        uidoc.Selection.SetElementIds(selectedElIds);

                        // ggf. zoomen auf selektierte Elmente
                        uidoc.ShowElements(selectedElIds);
                        uidoc.RefreshActiveView();
                        break;


                    // Moves through OrderedElementIds one element at a time, selects it and shows
                    // its number. Example with three elements: index 2 and "INC" wraps to 0, index
                    // 0 and "DEC" wraps to 2; any other DnValue, or a list of one element, leaves
                    // the index where it is and just reselects.
                    case RequestId.HighlightIndexedPosNrElement:
                        if (OrderedElementIds.Any())
                        {
                            // nur, wenn mehr als ein Element

                            if (OrderedElementIds.Count > 1)
                            {
                                // Forward step, wrapping from the last element back to the first.
                                if (request.DnValue == "INC")
                                {
                                    if (OrderedElementIdsIdx < OrderedElementIds.Count - 1)
                                    {
                                        OrderedElementIdsIdx++;
                                    }
                                    else
                                    {
                                        OrderedElementIdsIdx = 0;
                                    }
                                }
                                else if (request.DnValue == "DEC")
                                {
                                    // Backward step, wrapping from the first element to the last.
                                    if (OrderedElementIdsIdx > 0)
                                    {
                                        OrderedElementIdsIdx--;
                                    }
                                    else
                                    {
                                        OrderedElementIdsIdx = OrderedElementIds.Count - 1;
                                    }
                                }
                            }

                            // akt. Selektion abwählen und neue setzen
                            uidoc.Selection.SetElementIds(
                                                new List<ElementId>
                                                        { OrderedElementIds[OrderedElementIdsIdx] });

                            // ReverseElementIdDict holds, for each element id, an entry carrying
                            // its PosNumber; a null number is shown as an empty box.
                            var posNr = ManagePosNumbers.ReverseElementIdDict[OrderedElementIds[OrderedElementIdsIdx]].PosNumber;
                            ShowPosNumber(posNr ?? string.Empty);

                            uidoc.RefreshActiveView();
                        }
                        break;


                    // Only reapplies the captured selection and redraws; the connection chain for
                    // automatic numbering is built later, in AutoSetPosNumber.
                    case RequestId.InitializeSetAutomaticPosNr:
                        if (SelectedElementIds.Any())
                        {
                            // akt. Selektion abwählen und neue setzen
                            uidoc.Selection.SetElementIds(SelectedElementIds);

                            uidoc.RefreshActiveView();
                        }
                        break;


                    case RequestId.InitializeSetManualPosNr:
                        // Browsing always starts again at the first element after a new
                        // initialisation.
                        OrderedElementIdsIdx = 0;                           // Indexpositin rücksetzen
                        // "loose" takes the selected ids in the order the selection returned them,
                        // without looking at connections; it assigns the same list object, and
                        // since later calls give SelectedElementIds a fresh list this order stays
                        // as it was.
                        if (request.DnValue == "loose")
                        {
                            // keine BFS den Vektor (Strang) der ElementIds nehmen (sollte schon so sein, da Bearbeiter die Auswahl so trifft)
                            OrderedElementIds = SelectedElementIds;
                        }
                        else if (request.DnValue == "strand")
                        {

                            // BFS über allen Elementen des Stranges

                            // Selektiert wird das Startelement !!!
                            selectStartElement(uidoc);

                            // die Elemente des "aktuellen Stranges" haben wir in SelectedElementIds
                            var elmt = (Element)null;
                            // Deferred query: elements are fetched from SelectedElementIds each
                            // time it is enumerated, ids without an element are skipped, and the
                            // captured variable elmt is assigned inside the where clause.
                            var elmts = from elmntId in SelectedElementIds
                                      where (elmt = doc.GetElement(elmntId)) != null
                                      select elmt;

                            // BFS
                            int fittingType = 0;
                            // Both must be cleared before the build: ElementIdChain.Add throws on
                            // a key left from a previous run, and stale visited ids would stop the
                            // walk early.
                            ElementIdChain.Clear();
                            UsedElmntIds.Clear();
                            List<Connector> conn_list = null;
                            var conns = new List<Connector>();
                            foreach (var curElmt in elmts)            // schleife über alle Elmts im "aktuellen Strang"
                            {
                                // Every element gets an entry first, with PosNr empty and no
                                // neighbours, so the lookups below and in the walks find it.
                                ElementIdChain.Add(curElmt.Id, new ConnectedElementIds());

                                // PosNr, falls schon vorhanden
                                var parNr = curElmt.LookupParameter(Resources.VelvaTro.PosNrParamName);
                                // An existing number is copied into the chain; an element without
                                // a value keeps string.Empty, which FollowChain treats as not yet
                                // numbered.
                                if ((parNr != null) && parNr.HasValue)
                                {
                                    ElementIdChain[curElmt.Id].PosNr = parNr.AsString();
                                }

                                // For duct curves only End or Curve connectors that are connected
                                // feed conn_list; the unconnected ones of the same kinds are
                                // gathered into conns.
                                if (curElmt is MEPCurve)
                                {
                                    var mepCurve = curElmt as MEPCurve;
                                    conn_list
                                        = mepCurve
                                            .ConnectorManager
                                            .Connectors
                                            .Cast<Connector>()
                                            .Where(c =>
                                                          (c.ConnectorType == ConnectorType.End
                                                            || c.ConnectorType == ConnectorType.Curve)
                                                          && c.IsConnected)
                                            .ToList();

                                    conns.AddRange(mepCurve
                                            .ConnectorManager
                                            .Connectors
                                            .Cast<Connector>()
                                            .Where(c =>
                                                          (c.ConnectorType == ConnectorType.End
                                                            || c.ConnectorType == ConnectorType.Curve)
                                                          && !c.IsConnected)
                                            .ToList()
                                            );
                                }
                                else if (curElmt is FamilyInstance)
                                {
                                    // Family instances expose connectors through MEPModel;
                                    // fittings are read through their MechanicalFitting view,
                                    // other families through MEPModel directly, with the same
                                    // connector filter on both paths.
                                    var fI = curElmt as FamilyInstance;

                                    var mf = fI.MEPModel as MechanicalFitting;
                                    if (mf != null)
                                    {
                                        conn_list
                                            = mf.ConnectorManager
                                                .Connectors
                                                .Cast<Connector>()
                                                .Where(c =>
                                                              (c.ConnectorType == ConnectorType.End
                                                                || c.ConnectorType == ConnectorType.Curve)
                                                              && c.IsConnected)
                                                .ToList();
                                    }
                                    else
                                    {
                                        conn_list
                                            = fI.MEPModel.ConnectorManager
                                                .Connectors
                                                .Cast<Connector>()
                                                .Where(c =>
                                                            (c.ConnectorType == ConnectorType.End
                                                                || c.ConnectorType == ConnectorType.Curve)
                                                            && c.IsConnected)
                                                .ToList();
                                    }
                                }

                                // Verknüpfungen herstellen
                                fittingType = 0;
                                if (conn_list != null)
                                {
                                    // For each connected connector, AllRefs lists the connectors
                                    // joined to it; the filter keeps End or Curve connectors that
                                    // belong to another element and report being connected back to
                                    // this one.
                                    foreach (var conn in conn_list)
                                    {
                                        var refList
                                            = conn.AllRefs
                                                .Cast<Connector>()
                                                .Where(c =>
                                                            (
                                                                (c.ConnectorType == ConnectorType.End)
                                                                || (c.ConnectorType == ConnectorType.Curve)
                                                            )
                                                            && (
                                                                    (c.Owner.UniqueId != conn.Owner.UniqueId)
                                                                    && c.IsConnectedTo(conn)
                                                                )
                                                        )
                                                .ToList();
                                        // Only the first matching partner per connector is
                                        // recorded, so each connector yields at most one neighbour
                                        // entry.
                                        if ((refList != null) && refList.Any())
                                        {
                                            // The flag is true only when the neighbour is part of
                                            // the current selection; neighbours outside it are
                                            // stored with false and never followed.
                                            if (SelectedElementIds.Contains(refList.First().Owner.Id))
                                            {
                                                ElementIdChain[curElmt.Id].ConnElemIds
                                                                .Add(new Tuple<ElementId,bool>(
                                                                                    refList.First().Owner.Id,
                                                                                    true));
                                                fittingType++;
                                            }
                                            else
                                            {
                                                ElementIdChain[curElmt.Id].ConnElemIds
                                                            .Add(new Tuple<ElementId, bool>(
                                                                                refList.First().Owner.Id,
                                                                                false));
                                            }

                                            // Each recorded link is traced as owner id and
                                            // neighbour id, which shows how the chain was
                                            // assembled.
                                            Trace.WriteLine(
                                                string.Format(
                                                        "conn.Owner.Id: {0} - refList.First().Owner.Id: {1}",
                                                        conn.Owner.Id,
                                                        refList.First().Owner.Id
                                                    )
                                            );
                                        }
                                    }
                                }

                                // Sorting by id fixes the walk order at branches. Example:
                                // neighbours with ids 812 and 455 are visited 455 first, so where
                                // the strand splits, the lower-id branch is listed or numbered
                                // first.
                                ElementIdChain[curElmt.Id].ConnElemIds
                                    .Sort((x, y) => x.Item1.Compare(y.Item1));
                            }

                            // Ermitteln des Startelements
                            var startElmntId = ElementId.InvalidElementId;
                            // The start element is the first entry in App.SelectedPlantElements
                            // marked IsStartelement, which selectStartElement set just above; if
                            // none is marked, the id stays InvalidElementId.
                            foreach (var curItem in App.SelectedPlantElements)
                            {
                                if (curItem.IsStartelement)
                                {
                                    startElmntId = curItem.ElId;
                                    break;
                                }
                            }

                            // Ermitteln der OrderElementIds
                            List<ElementId> orderedElementIds
                                                = new List<ElementId>() { startElmntId };

                            // getNextInChain appends ids in visit order after the start. Example:
                            // start A is linked to B, and B to A, C (id 30) and D (id 20); the
                            // list becomes A, B, D, C.
                            getNextInChain(startElmntId,
                                        ref orderedElementIds);
                            OrderedElementIds = orderedElementIds;
                        }
                        {
                            // This block runs for every DnValue, including values other than
                            // "loose" or "strand", and shows the number of the element at index 0
                            // of whatever list OrderedElementIds now holds.
                            var posNr = ManagePosNumbers.ReverseElementIdDict[OrderedElementIds[OrderedElementIdsIdx]].PosNumber;
                            ShowPosNumber(posNr ?? string.Empty);
                        }

                        // akt. Selektion abwählen und neue setzen

                        uidoc.Selection.SetElementIds(
                                        new List<ElementId>
                                                { OrderedElementIds.First() });

                        uidoc.RefreshActiveView();
                        break;

                    // Rebuilds the number dictionaries from the model through a UIApplication
                    // wrapper on the same application, which the using block disposes, then
                    // reloads the dialog with no plant chosen.
                    case RequestId.RefreshDialog:
                        // MainDict neu aufbauen
                        using (var curUiapp = new UIApplication(doc.Application))
                        {
                            ManagePosNumbers.UpdateMainDict(curUiapp);

                            UpdateDialog(null);
                        }
                        break;

                    // Switches on the automatic updater kept by App, so model edits are tracked
                    // from now on.
                    case RequestId.EnableAutoUpdate:
                        App.MyApp.RegisterUpdater();
                        break;

                    // Switches the automatic updater off again.
                    case RequestId.DisableAutoUpdate:
                        App.MyApp.UnregisterUpdater();
                        break;

                    // Tooltip form lifetime is handled by App; the handler only forwards the call
                    // on Revit's thread.
                    case RequestId.CloseTooltipForm:
                        App.MyApp.CloseTooltipForm(uiapp);
                        break;

                    case RequestId.CreateTooltipForm:
                        App.MyApp.CreateTooltipForm(uiapp);
                        break;

                    // Writes each App.SelectedPosElements entry's NewPos to its element's number
                    // parameter, one transaction per element, and then rebuilds the display list
                    // from the captured selection.
                    case RequestId.ChangePosNumber:                     // Array SelectedElementIds aktualisieren
                        using (var tGrp = new TransactionGroup(doc))
                        {
                            tGrp.Start("ChangePosNumber");

                            foreach (var curElmnt in App.SelectedPosElements)
                            {
                                // An empty NewPos marks an entry the user left unchanged, so its
                                // parameter is not written.
                                if (curElmnt.NewPos != string.Empty)
                                {
                                    var parameter = doc.GetElement(curElmnt.ElId)
                                                       .LookupParameter(Resources.VelvaTro.PosNrParamName);

                                    if (parameter != null)
                                    {
                                        using (Transaction trans = new Transaction(doc))
                                        {
                                            trans.Start("setParameter");
                                            parameter.Set(curElmnt.NewPos);
                                            trans.Commit();
                                        }
                                    }
                                }
                            }

                            // Assimilate merges the per-element transactions into a single undo
                            // step named "ChangePosNumber".
                            tGrp.Assimilate();
                        }


                        // The list is refilled from the captured selection: each duct element that
                        // has a number appears as its number followed by the ElementSystemName
                        // parameter value in brackets, for example "03  [X]"; elements without a
                        // number are left out.
                        App.SelectedPosElements.Clear();
                        foreach (ElementId elmntId in SelectedElementIds)
                        {
                            var curElmt = doc.GetElement(elmntId);
                            if ((curElmt is MEPCurve) || (curElmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctSystem)
                                                 || (curElmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctCurves)
                                                 || (curElmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctAccessory)
                                                 || (curElmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctFitting)
                                                 || (curElmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctTerminal))
                            {
                                var par = curElmt.LookupParameter(Resources.VelvaTro.PosNrParamName);
                                if ((par != null) && par.HasValue)
                                {
                                    var parItemString = par.AsString();

                                    par = curElmt.LookupParameter(
                                                        Resources.VelvaTro.ElementSystemName);
                                    parItemString += "  [" + par.AsString() + "]";

                                    App.SelectedPosElements.Add(new App.SelectedElement(parItemString, null, elmntId));
                                }
                            }
                        }

                        // The dictionaries are rebuilt from the model after the writes, then the
                        // dialog is reloaded for the plant in DnValue, or with no plant when
                        // DnValue is empty, and the dialog's Refresh callback runs.
                        using (var curUiapp = new UIApplication(doc.Application))
                        {
                            ManagePosNumbers.UpdateMainDict(curUiapp);

                            if (request.DnValue != string.Empty)
                            {
                                UpdateDialog(request.DnValue);
                            }
                            else
                            {
                                UpdateDialog(null);
                            }

                            request.Refresh?.Invoke();
                        }
                        break;


                    // Lets the user pick the start element again and then refreshes the dialog.
                    case RequestId.SelectStartElement:
                        selectStartElement(uidoc);

                        request.Refresh?.Invoke();
                        break;


                    // Sets the number in DnValue on the first selected element, but only when
                    // FnValue is "true", and keeps the PosNumbersDict buckets under the element's
                    // plant and system abbreviation in step with the parameter.
                    case RequestId.ManuSetPosNumber:
                        try
                        {
                            if (request.FnValue == "true")
                            {
                                using (var tGrp = new TransactionGroup(doc))
                                {
                                    tGrp.Start("set Position number");

                                    if (request.DnValue != string.Empty)
                                    {
                                        var selectedIds = uidoc.Selection.GetElementIds();
                                        // The first selected element is the one numbered; an empty
                                        // selection throws here, the local catch traces it, and
                                        // the group is disposed without Assimilate, which rolls it
                                        // back.
                                        var selectedId = selectedIds.First();

                                        // The reverse entry supplies PlantName and SystemAbbrev,
                                        // the two keys that locate this element's number buckets.
                                        var elIdItem = ManagePosNumbers.ReverseElementIdDict[selectedId];
                                        var elmt = doc.GetElement(selectedId);

                                        using (Transaction trans = new Transaction(doc))
                                        {
                                            trans.Start("setParameter");
                                            var par = elmt.LookupParameter(Resources.VelvaTro.PosNrParamName);

                                            if (par != null)
                                            {
                                                // No number yet: the new number gets a bucket in
                                                // PosNumbersDict only if it does not already exist.
                                                // The element is then added to that bucket.
                                                if ((!par.HasValue) || par.AsString().Equals(String.Empty))
                                                {
                                                    // PosNr ist noch nicht gesetzt
                                                    if (!ManagePosNumbers.PosNumbersDict[elIdItem.PlantName][elIdItem.SystemAbbrev].ContainsKey(request.DnValue))
                                                    {
                                                        ManagePosNumbers.PosNumbersDict[elIdItem.PlantName][elIdItem.SystemAbbrev].Add(request.DnValue, new HashSet<ElementId>());
                                                    }
                                                    ManagePosNumbers.PosNumbersDict[elIdItem.PlantName][elIdItem.SystemAbbrev][request.DnValue].Add(selectedId);
                                                }
                                                else if (!par.AsString().Equals(request.DnValue))
                                                {
                                                    // PosNr wird ersetzt
                                                    if (ManagePosNumbers.PosNumbersDict[elIdItem.PlantName][elIdItem.SystemAbbrev][par.AsString()].Count > 1)
                                                    {
                                                        ManagePosNumbers.PosNumbersDict[elIdItem.PlantName][elIdItem.SystemAbbrev][par.AsString()].Remove(selectedId);
                                                    }
                                                    else
                                                    {
                                                        ManagePosNumbers.PosNumbersDict[elIdItem.PlantName][elIdItem.SystemAbbrev].Remove(par.AsString());
                                                    }

                                                    // The target bucket is reused if present and created
                                                    // otherwise; when the new number equals the old one,
                                                    // no bucket changes and only the parameter is
                                                    // written again.
                                                    if (ManagePosNumbers.PosNumbersDict[elIdItem.PlantName][elIdItem.SystemAbbrev].ContainsKey(request.DnValue))
                                                    {
                                                        ManagePosNumbers.PosNumbersDict[elIdItem.PlantName][elIdItem.SystemAbbrev][request.DnValue].Add(selectedId);
                                                    }
                                                    else
                                                    {
                                                        ManagePosNumbers.PosNumbersDict[elIdItem.PlantName][elIdItem.SystemAbbrev].Add(request.DnValue, new HashSet<ElementId>());
                                                        ManagePosNumbers.PosNumbersDict[elIdItem.PlantName][elIdItem.SystemAbbrev][request.DnValue].Add(selectedId);
                                                    }
                                                }

                                                // The parameter and the reverse entry are updated
                                                // together, so index browsing shows the new number
                                                // without a full rebuild.
                                                par.Set(request.DnValue);
                                                ManagePosNumbers.ReverseElementIdDict[selectedId].PosNumber = request.DnValue;
                                            }
                                            // The transaction is committed even when the element
                                            // has no number parameter and nothing was written.
                                            trans.Commit();
                                        }
                                    }

                                    tGrp.Assimilate();
                                }

                                // The dialog is refreshed only on the "true" path; otherwise the
                                // request does nothing at all.
                                request.Refresh?.Invoke();
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure here is traced and the request ends without reloading the
                            // dialog.
                            Trace.WriteLine(ex.Message);
                            Trace.WriteLine(ex.StackTrace);
                            Trace.Flush();
                        }
                        break;


                    // Numbers the selected strand automatically: DnValue is the start number,
                    // EnValue the integer increment and FnValue "true" turns on overwriting; the
                    // plant is whatever the dialog's plant combo shows.
                    case RequestId.AutoSetPosNumber:
                        String plantName = SelectedPlant();
                        try
                        {
                            using (var tGrp = new TransactionGroup(doc))
                            {
                                tGrp.Start("set Position number");

                                if (request.DnValue != string.Empty)
                                {
                                    // Works on the live selection; the strand must be selected
                                    // when the request runs.
                                    var selectedIds = uidoc.Selection.GetElementIds();

                                    // gleiche Anlkage und gleiches System
                                    // SystemName prüfen
                                    Element elmt = null;
                                    // Deferred query, so each later enumeration fetches the
                                    // elements from the selection again.
                                    var elmts = from elId in selectedIds
                                                where (elmt = doc.GetElement(elId)) != null
                                                select elmt;

                                    foreach (var curGrp in elmts.GroupBy(
                                                                e => e.get_Parameter(
                                                                            BuiltInParameter.RBS_SYSTEM_NAME_PARAM)
                                                                        .AsString())
                                                                .ToList())
                                    {
                                    }

                                    // BFS über allen Elementen des Stranges

                                    //  hier am Anfang verknüpfen, um die Elmte aus der Selektion herauszufiltern 
                                    // ermitteln der Elemente die allesamt verbunden sind

                                    // BFS
                                    int fittingType = 0;
                                    // Same chain build as in InitializeSetManualPosNr, except that
                                    // neighbour membership is checked against the live selection,
                                    // selectedIds.
                                    ElementIdChain.Clear();
                                    UsedElmntIds.Clear();
                                    List<Connector> conn_list = null;
                                    var conns = new List<Connector>();
                                    foreach (var curElmt in elmts)            // schleife über alle Elmts im "aktuellen Strang"
                                    {
                                        ElementIdChain.Add(curElmt.Id, new ConnectedElementIds());

                                        // PosNr, falls schon vorhanden
                                        var parNr = curElmt.LookupParameter(Resources.VelvaTro.PosNrParamName);
                                        if ((parNr != null) && parNr.HasValue)
                                        {
                                            ElementIdChain[curElmt.Id].PosNr = parNr.AsString();
                                        }

                                        if (curElmt is MEPCurve)
                                        {
                                            var mepCurve = curElmt as MEPCurve;
                                            conn_list
                                                = mepCurve
                                                    .ConnectorManager
                                                    .Connectors
                                                    .Cast<Connector>()
                                                    .Where(c =>
                                                                  (c.ConnectorType == ConnectorType.End
                                                                    || c.ConnectorType == ConnectorType.Curve)
                                                                  && c.IsConnected)
                                                    .ToList();

                                            conns.AddRange(mepCurve
                                                    .ConnectorManager
                                                    .Connectors
                                                    .Cast<Connector>()
                                                    .Where(c =>
                                                                  (c.ConnectorType == ConnectorType.End
                                                                    || c.ConnectorType == ConnectorType.Curve)
                                                                  && !c.IsConnected)
                                                    .ToList()
                                                    );
                                        }
                                        else if (curElmt is FamilyInstance)
                                        {
                                            var fI = curElmt as FamilyInstance;

                                            var mf = fI.MEPModel as MechanicalFitting;
                                            if (mf != null)
                                            {
                                                conn_list
                                                    = mf.ConnectorManager
                                                        .Connectors
                                                        .Cast<Connector>()
                                                        .Where(c =>
                                                                      (c.ConnectorType == ConnectorType.End
                                                                        || c.ConnectorType == ConnectorType.Curve)
                                                                      && c.IsConnected)
                                                        .ToList();
                                            }
                                            else
                                            {
                                                conn_list
                                                    = fI.MEPModel.ConnectorManager
                                                        .Connectors
                                                        .Cast<Connector>()
                                                        .Where(c =>
                                                                    (c.ConnectorType == ConnectorType.End
                                                                        || c.ConnectorType == ConnectorType.Curve)
                                                                    && c.IsConnected)
                                                        .ToList();
                                            }
                                        }

                                        // Verknüpfungen herstellen
                                        fittingType = 0;
                                        if (conn_list != null)
                                        {
                                            foreach (var conn in conn_list)
                                            {
                                                var refList
                                                    = conn.AllRefs
                                                        .Cast<Connector>()
                                                        .Where(c =>
                                                                    (
                                                                        (c.ConnectorType == ConnectorType.End)
                                                                        || (c.ConnectorType == ConnectorType.Curve)
                                                                    )
                                                                    && (
                                                                            (c.Owner.UniqueId != conn.Owner.UniqueId)
                                                                            && c.IsConnectedTo(conn)
                                                                        )
                                                                )
                                                        .ToList();
                                                if ((refList != null) && refList.Any())
                                                {
                                                    if (selectedIds.Contains(refList.First().Owner.Id))
                                                    {
                                                        ElementIdChain[curElmt.Id].ConnElemIds
                                                                        .Add(new Tuple<ElementId, bool>(
                                                                                            refList.First().Owner.Id,
                                                                                            true));
                                                        fittingType++;
                                                    }
                                                    else
                                                    {
                                                        ElementIdChain[curElmt.Id].ConnElemIds
                                                                    .Add(new Tuple<ElementId, bool>(
                                                                                        refList.First().Owner.Id,
                                                                                        false));
                                                    }
                                                }
                                            }
                                        }

                                        ElementIdChain[curElmt.Id].ConnElemIds
                                                .Sort((x, y) => x.Item1.Compare(y.Item1));
                                    }

                                    // Trace 
                                    foreach (var item in ElementIdChain)
                                    {
                                        Trace.WriteLine(string.Format("\nElementId: {0}", item.Key));
                                        foreach(var sItem in item.Value.ConnElemIds)
                                        {
                                            Trace.WriteLine(string.Format("\tElementId: {0} - isInSelection: {1}", sItem.Item1, sItem.Item2));
                                        }
                                    }


                                    // end BFS


                                    // Ermitteln des Startelements
                                    var startElmntId = ElementId.InvalidElementId;
                                    foreach (var curItem in App.SelectedPlantElements)
                                    {
                                        if (curItem.IsStartelement)
                                        {
                                            startElmntId = curItem.ElId;
                                            break;
                                        }
                                    }

                                    // ElementIds der Kette sortieren
                                    var elementIds = ElementIdChain.Keys
                                                    .ToList();

                                    elementIds.Sort((x, y) => x.Compare(y));
                                    
                                    // Numbering begins at the start element chosen earlier with
                                    // selectStartElement.
                                    var prevElmtId = startElmntId;
                                    var curElmtId = ElementId.InvalidElementId;
                                    // The start number is read as the dialog checked it, a dot or a
                                    // comma as decimal point; both parses throw on bad input. The
                                    // local catch then rolls back by disposing the transaction
                                    // without commit.
                                    var curPosValue = double.Parse(request.DnValue.Replace(',', '.'), CultureInfo.InvariantCulture);
                                    // The increment is parsed with the current culture and must be
                                    // a whole number; for example start "5,5" with increment "1"
                                    // yields 5.5, 6.5, 7.5 and so on.
                                    var curPosIncr = int.Parse(request.EnValue);
                                    var posNrOverwrite = (request.FnValue == "true") ? true : false;
                                    // The shared field carries the value across the recursive
                                    // FollowChain calls, which advance it through nextPosNumber.
                                    PosNrCurValue = curPosValue;
                                    if (!posNrOverwrite)
                                    {
                                        var str = ElementIdChain[prevElmtId].PosNr ?? string.Empty;
                                    }

                                    fittingType = 0;

                                    using (Transaction trans = new Transaction(doc))
                                    {
                                        trans.Start("setParameter");

                                        // The start element's system abbreviation, together with
                                        // the plant name, picks the bucket dictionary in
                                        // PosNumbersDict used for every collision check in this
                                        // run.
                                        var paramName =  doc.GetElement(prevElmtId)
                                                .get_Parameter(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM)
                                                .AsString();

                                        // Advances the start value until its text is free, or is
                                        // taken only by an element currently listed in
                                        // App.SelectedPosElements while overwriting is on. Example
                                        // without overwrite: start 1, increment 1, "01" and "02"
                                        // taken, so numbering starts at "03". The single &
                                        // evaluates both sides every time.
                                        while (true)
                                        {
                                            // "00.###" gives at least two integer digits, up to
                                            // three decimals with trailing zeros dropped, and
                                            // always a dot: 3 gives "03", 5.5 gives "05.5",
                                            // 1.23456 gives "01.235".
                                            var tmpPosNr = string.Format(
                                                                    CultureInfo.InvariantCulture,
                                                                    "{0:00.###}", PosNrCurValue);
                                            if (!ManagePosNumbers.PosNumbersDict[plantName][paramName]
                                                            .ContainsKey(tmpPosNr) 
                                                    || (
                                                            App.SelectedPosElements.ToList().Where(x => x.ActPos.Equals(tmpPosNr)).Any()
                                                            & posNrOverwrite
                                                        )
                                                )
                                            {
                                                break;
                                            }
                                            else
                                            {
                                                // With an increment of 0 and a taken start number,
                                                // the run is aborted.
                                                if (curPosIncr == 0)
                                                {
                                                    throw new InvalidOperationException();
                                                }
                                                PosNrCurValue += curPosIncr;
                                            }
                                            
                                        }
                                        // FollowChain numbers the start element and then,
                                        // recursively, its in-selection neighbours, all inside
                                        // this one transaction, so the whole strand is committed
                                        // together.
                                        FollowChain(doc, prevElmtId, plantName, paramName, curPosIncr, posNrOverwrite);

                                        trans.Commit();
                                    }

                                    Trace.Flush();

                                    var firstSelected = doc.GetElement(selectedIds.First());
                                }

                                // Assimilate turns the run into one undo step named "set Position
                                // number".
                                tGrp.Assimilate();
                            }

                            // MainDict neu aufbauen
                            using (var curUiapp = new UIApplication(doc.Application))
                            {
                                // Runs only after a successful run: the dictionaries are rebuilt
                                // so the dialog lists the new numbers, and its message is cleared.
                                ManagePosNumbers.UpdateMainDict(curUiapp);

                                ClearMessage();

                                request.Refresh?.Invoke();
                            }
                        }
                        catch (Exception ex)
                        {
                            Trace.WriteLine(ex.Message);
                            Trace.WriteLine(ex.StackTrace);
                            Trace.Flush();
                        }
                        break;


                    // Clears the number parameter of the duct elements in the captured selection,
                    // or, when nothing is selected, of every element listed under
                    // ElementIdsMainDict[DnValue][EnValue].
                    case RequestId.DeletePosNumbers:
                        try
                        {
                            Element elmt = null;

                            List<Element> elmnts = new List<Element>();
                            List<MEPSystem> mEPSystems = new List<MEPSystem>();
                            ElementCategoryFilter categoryFilter =
                                        new ElementCategoryFilter(BuiltInCategory.OST_DuctSystem);
                            // Collector over the model's duct systems, used below to match
                            // selected ids that are themselves systems.
                            FilteredElementCollector mepSystems
                                    = new FilteredElementCollector(doc).WherePasses(categoryFilter)
                                            .OfClass(typeof(MEPSystem));
                            // Gathers each selected element into elmnts and its systems into
                            // mEPSystems: curves give their own MEPSystem, while other ids add any
                            // duct system whose id equals the selected id.
                            foreach (ElementId elId in SelectedElementIds)
                            {
                                elmt = doc.GetElement(elId);
                                elmnts.Add(elmt);

                                if (elmt is MEPCurve)
                                {
                                    var mepCurve = elmt as MEPCurve;
                                    mEPSystems.Add(mepCurve.MEPSystem);
                                }
                                else
                                {
                                    var systems
                                            = from MEPSystem 
                                                  c in mepSystems 
                                              where c.Id == elId
                                              select c;

                                    if (systems.Any())
                                    {
                                        mEPSystems.AddRange(systems);
                                    }

                                    doc.GetElement(elId);
                                }
                            }

                            // Fallback to a whole dictionary entry: every item of every inner list
                            // is added to the list captured for this call.
                            if (!SelectedElementIds.Any())
                            {
                                var elDict
                                    = ManagePosNumbers.ElementIdsMainDict[request.DnValue][request.EnValue];

                                foreach (var curKey in elDict.Keys)
                                {
                                    foreach (var curElmntItem in elDict[curKey])
                                    {
                                        SelectedElementIds.Add(curElmntItem.ElId);
                                    }
                                }
                            }

                            using (var tGrp = new TransactionGroup(doc))
                            {
                                tGrp.Start("DeletePosNumbers");

                                using (Transaction trans = new Transaction(doc))
                                {
                                    trans.Start("setParameter");

                                    // Only elements that pass the same duct filter used elsewhere
                                    // are cleared; other ids are skipped.
                                    foreach (var elmntId in SelectedElementIds)
                                    {
                                        var curElmnt = doc.GetElement(elmntId);
                                        if ((curElmnt is MEPCurve) || (curElmnt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctSystem)
                                                            || (curElmnt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctCurves)
                                                            || (curElmnt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctAccessory)
                                                            || (curElmnt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctFitting)
                                                            || (curElmnt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctTerminal))
                                        {
                                            // löschen 
                                            var posNrPar = curElmnt.LookupParameter(Resources.VelvaTro.PosNrParamName);
                                            // Only elements that already hold a value are written;
                                            // the empty string left behind counts as not set, as
                                            // the check in ManuSetPosNumber shows.
                                            if ((posNrPar != null) && posNrPar.HasValue)
                                            {
                                                posNrPar.Set(string.Empty);
                                            }
                                        }
                                    }

                                    // deselct all
                                    uidoc.Selection.SetElementIds(new List<ElementId>());

                                    trans.Commit();
                                }

                                tGrp.Assimilate();
                            }

                            // MainDict neu aufbauen
                            using (var curUiapp = new UIApplication(doc.Application))
                            {
                                ManagePosNumbers.UpdateMainDict(curUiapp);

                                // The dialog reloads for the plant in DnValue, or with no plant
                                // when DnValue is empty.
                                if (request.DnValue != string.Empty)
                                {
                                    UpdateDialog(request.DnValue);
                                }
                                else
                                {
                                    UpdateDialog(null);
                                }

                                request.Refresh?.Invoke();
                            }
                        }
                        catch (Exception ex)
                        {
                            Trace.WriteLine(ex.Message);
                            Trace.WriteLine(ex.StackTrace);
                            Trace.Flush();
                        }
                        break;


                    // Writes the plant name in DnValue to every element of the duct network of the
                    // first selected curve, filling only empty values, and then reloads the dialog
                    // for that plant.
                    case RequestId.CreatePlantParameter:                   // Aktuelles Eintragsfeld 
                                                                           // mit PlantParamName-Wert 
                                                                           // in allen Strängen des Systems besetzen
                        if (SelectedElementIds.Any())
                        {
                            using (var tGrp = new TransactionGroup(doc))
                            {
                                tGrp.Start("CreatePlantParameter");

                                using (Transaction trans = new Transaction(doc))
                                {
                                    trans.Start("setParameter");

                                    // Element holen
                                    Element elmnt = null;
                                    // The loop stops at the first MEPCurve; if there is none,
                                    // elmnt ends as the last selected element, the cast below
                                    // gives null and the transaction commits without a change.
                                    foreach (var elId in SelectedElementIds)
                                    {
                                        elmnt = doc.GetElement(elId);
                                        if (elmnt is MEPCurve)
                                        {
                                            break;
                                        }
                                    }

                                    // Änderung der PlantParamName-Paramterwertes in allen zusammenhängenden Element des Stranges
                                    var mepCurve = elmnt as MEPCurve;
                                    if (mepCurve != null)
                                    {
                                        // Only a MechanicalSystem offers DuctNetwork, the elements
                                        // that make up the duct network; any other system type
                                        // leaves everything untouched.
                                        var mechSystem = mepCurve.MEPSystem as MechanicalSystem;
                                        if (mechSystem != null)
                                        {
                                            foreach (var curElmnt in mechSystem.DuctNetwork)
                                            {
                                                // Parameter PlantParamName holen und 
                                                // aktualisieren
                                                var par = ((Element)curElmnt).LookupParameter(
                                                                Resources.VelvaTro.PlantParamName);
                                                // Existing plant names are kept; only elements whose
                                                // plant parameter has no value get the new name,
                                                // unlike ChangePlantName, which overwrites.
                                                if ((par != null) && !par.HasValue)
                                                {
                                                    par.Set(request.DnValue);
                                                }
                                            }
                                        }
                                    }

                                    // deselct all
                                    uidoc.Selection.SetElementIds(new List<ElementId>());
                                    trans.Commit();
                                }

                                tGrp.Assimilate();
                            }

                            using (var curUiapp = new UIApplication(doc.Application))
                            {
                                ManagePosNumbers.UpdateMainDict(curUiapp);

                                // The dialog reloads with the new plant chosen.
                                UpdateDialog(request.DnValue);

                                request.Refresh?.Invoke();
                            }
                        }
                        break;


                    // Renames the plant to DnValue on every element of the duct systems reached
                    // from a set of start elements, one representative element per system.
                    case RequestId.ChangePlantName:

                        // Änderung der PlantParamName-Paramterwertes in allen zusammenhängenden Element des Stranges
                        using (var tGrp = new TransactionGroup(doc))
                        {
                            tGrp.Start("CreatePlantParameter");

                            using (Transaction trans = new Transaction(doc))
                            {
                                trans.Start("setParameter");

                                var startElmnt = new List<Element>();

                                // With nothing selected, start elements come from
                                // ElementIdsMainDict under the plant in EnValue: one per listed
                                // SelListe row when FnValue is set and rows are chosen, one per
                                // entry under FnValue when no rows are chosen, and one per entry
                                // at every level when FnValue is empty.
                                if (!SelectedElementIds.Any())
                                {
                                    if (request.FnValue != null && request.FnValue != string.Empty)
                                    {
                                        // mehere Elmt
                                        if (request.SelListe.Any())
                                        {
                                            // The foreach casts each row, so every SelListe item
                                            // must be a SystemNameDataItem; any other type throws
                                            // and ends the request in the outer catch.
                                            foreach (SystemNameDataItem curItem in request.SelListe)
                                            {
                                                // The first item of each list supplies the element
                                                // whose system name later finds the mechanical
                                                // systems to rename.
                                                var valDict = ManagePosNumbers.ElementIdsMainDict[request.EnValue][request.FnValue][curItem.ItemName];
                                                startElmnt.Add(doc.GetElement(valDict.First().ElId));
                                            }

                                        }
                                        else
                                        {
                                            // einen Elmt
                                            var systemDict = ManagePosNumbers.ElementIdsMainDict[request.EnValue];
                                            foreach (var curSystemItem in systemDict)
                                            {
                                                // Only the entry whose key equals FnValue
                                                // contributes, one element for each of its inner
                                                // lists, after which the search stops.
                                                if (curSystemItem.Key.Equals(request.FnValue))
                                                {
                                                    foreach (var curPressureItem in curSystemItem.Value)
                                                    {
                                                        startElmnt.Add(doc.GetElement(curPressureItem.Value.First().ElId));
                                                    }

                                                    break;
                                                }
                                            }
                                        }

                                    }
                                    else
                                    {
                                        // alle
                                        foreach (var curplantNameItem in ManagePosNumbers.ElementIdsMainDict[request.EnValue])
                                        {
                                            foreach (var cursystemItem in curplantNameItem.Value)
                                            {
                                                startElmnt.Add(doc.GetElement(cursystemItem.Value.First().ElId));
                                            }
                                        }
                                    }

                                }
                                else
                                {
                                    // abbrevList records system names already seen, so each system
                                    // gives one start element. Example: three selected ducts in
                                    // systems S1, S1 and S2 give two start elements.
                                    List<string> abbrevList = new List<string>();
                                    foreach (var selectedItem in SelectedElementIds)
                                    {
                                        var curElmt = doc.GetElement(selectedItem);

                                        var par = curElmt.get_Parameter(
                                                        BuiltInParameter.RBS_SYSTEM_NAME_PARAM);
                                        if (!abbrevList.Contains(par.AsString()))
                                        {
                                            abbrevList.Add(par.AsString());
                                            startElmnt.Add(curElmt);
                                        }
                                    }
                                }

                                // Collector of all mechanical systems, enumerated again for each
                                // start element.
                                var collector = new FilteredElementCollector(doc)
                                                        .OfClass(typeof(MechanicalSystem));
                                foreach (var curElmt in startElmnt)
                                {
                                    var lsMechSystem = new List<MechanicalSystem>();
                                    foreach (MechanicalSystem mepSystem in collector)
                                    {
                                        if (mepSystem != null)
                                        {
                                            // Systems are matched by name against the start
                                            // element's system name parameter; every system with
                                            // that name is renamed.
                                            if (mepSystem.Name.Equals(curElmt.get_Parameter(
                                                        BuiltInParameter.RBS_SYSTEM_NAME_PARAM)
                                                    .AsString()))
                                            {
                                                lsMechSystem.Add(mepSystem);
                                            }
                                        }
                                    }

                                    foreach (var mechSystem in lsMechSystem)
                                    {
                                        foreach (var curElmnt in mechSystem.DuctNetwork)
                                        {
                                            // Parameter PlantParamName holen und 
                                            // aktualisieren
                                            var par = ((Element)curElmnt).LookupParameter(
                                                            Resources.VelvaTro.PlantParamName);
                                            // Any writable plant parameter is overwritten, so
                                            // earlier names are replaced, not only empty ones.
                                            if ((par != null) && (!par.IsReadOnly))
                                            {
                                                par.Set(request.DnValue);
                                            }
                                        }
                                    }
                                }

                                // deselct all
                                uidoc.Selection.SetElementIds(new List<ElementId>());
                                trans.Commit();
                            }

                            tGrp.Assimilate();
                        }

                        using (var curUiapp = new UIApplication(doc.Application))
                        {
                            ManagePosNumbers.UpdateMainDict(curUiapp);

                            // The false argument keeps the dialog's current message while the
                            // dialog reloads with the new plant name.
                            UpdateDialog(request.DnValue, false);

                            request.Refresh?.Invoke();
                        }
                        break;

                    // Replaces the captured selection with every element of the plant chosen in
                    // the dialog, blanks their writable plant parameter, and then resets the
                    // dialog.
                    case RequestId.DeletePlantParameterValues:           // Löschen des PlantParamName von den gewählten Elementen  
                                                                         // und der abhängigen Elemente
                                                                         
                        SelectedElementIds = getPlantElementIds(doc, 
                                                                request.DnValue,
                                                                request.SelListe)
                                                .ToList();


                        // Änderung der PlantParamName-Paramterwertes in allen zusammenhängenden Element des Stranges
                        using (var tGrp = new TransactionGroup(doc))
                        {
                            tGrp.Start("CreatePlantParameter");

                            using (Transaction trans = new Transaction(doc))
                            {
                                trans.Start("setParameter");

                                foreach (var selItem in SelectedElementIds)
                                {
                                    var par = doc.GetElement(selItem)
                                                 .LookupParameter(
                                                        Resources.VelvaTro.PlantParamName);

                                    // Read-only parameters are skipped without error.
                                    if ((par != null) && !par.IsReadOnly)
                                    {
                                        par.Set(string.Empty);
                                    }
                                }

                                // deselect all
                                uidoc.Selection.SetElementIds(new List<ElementId>());
                                trans.Commit();
                            }

                            tGrp.Assimilate();
                        }

                        using (var curUiapp = new UIApplication(doc.Application))
                        {
                            ManagePosNumbers.UpdateMainDict(curUiapp);

                            // Both combo box sources are emptied before the dialog reloads with no
                            // plant chosen.
                            ResetDialog();
                        }
                        break;
                }
                #endregion  // request:select me
            }
            catch (Exception ex)
            {
                // Shared handler for every branch without its own catch; the stack trace goes to
                // Trace together with the message.
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
            return;
        }

        #endregion // method Execute

        /// <summary>
        /// Verfolgung/Setzen des PosNumber-Parameter
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="elId"></param>
        /// <param name="abbrevKey"></param>
        /// <param name="posNrIncrement"></param>
        /// <param name="posNrOverwrite"></param>
        /// <returns></returns>
        private ElementId FollowChain(Document doc, 
                                     ElementId elId, string plantName, 
                                     string abbrevKey, int posNrIncrement,
                                     bool posNrOverwrite)
        {
            // Depth-first numbering: the current element gets the current value, the value
            // advances, then each in-selection neighbour not yet visited is entered in ascending
            // id order. An exception ends only the current call and its subtree; the caller goes
            // on with its next neighbour, and the result is always InvalidElementId.
            try
            {
                var elmt = doc.GetElement(elId);
                var tID = elmt.GetTypeId();
                var elmtType = doc.GetElement(tID) as ElementType;
                // Marking the element visited before anything else ends the recursion where the
                // network forms a loop.
                UsedElmntIds.Add(elId);
                // Elements of families listed in App.NoPosFamiliesList get no number and use up no
                // value, but the walk still passes through them to reach their neighbours.
                if (!App.NoPosFamiliesList.Contains(elmtType.FamilyName))
                {
                    // hier geht es los
                    if (posNrOverwrite)
                    {   // festlegen, ob BFS ...
                        var curParameter = elmt.LookupParameter(
                                Resources.VelvaTro.PosNrParamName);
                        if (curParameter != null)
                        {
                            // The chain entry is updated with the parameter, so the trace below
                            // and later lookups show the written number.
                            ElementIdChain[elId].PosNr = string.Format(
                                    CultureInfo.InvariantCulture,
                                    "{0:00.###}", PosNrCurValue);
                            curParameter.Set(ElementIdChain[elId].PosNr);
                        }
                    }
                    else
                    {
                        // Without overwrite only elements with no number are written, but the
                        // value still advances for elements that keep theirs. Example: start 3,
                        // increment 1, chain A (empty), B ("07"), C (empty): A gets "03", B keeps
                        // "07", C gets "05", provided "04" and "05" are free.
                        if (ElementIdChain[elId].PosNr == string.Empty)
                        {
                            var curParameter = elmt.LookupParameter(
                                    Resources.VelvaTro.PosNrParamName);
                            if (curParameter != null)
                            {
                                ElementIdChain[elId].PosNr = string.Format(
                                        CultureInfo.InvariantCulture,
                                        "{0:00.###}", PosNrCurValue);
                                curParameter.Set(ElementIdChain[elId].PosNr);
                            }
                        }
                    }
                    UsedElmntIds.Add(elId);
                    // nextPosNumber returns the next value whose text is free in the same bucket
                    // dictionary, following the same overwrite rule as the start search.
                    PosNrCurValue = nextPosNumber(plantName, abbrevKey,
                                                PosNrCurValue,
                                                posNrIncrement, posNrOverwrite);
                }

                Trace.WriteLine(
                        string.Format(
                                "\tElementId: {0} - PosNr: {1}",
                                elId,
                                ElementIdChain[elId].PosNr
                            )
                    );

                // Neighbours are already sorted by id, so at a branch the lower-id side is
                // numbered in full before the other side.
                foreach (var sElId in ElementIdChain[elId].ConnElemIds)
                {
                    if (sElId.Item2 && !UsedElmntIds.Contains(sElId.Item1))
                    {
                        FollowChain(doc, sElId.Item1, plantName, abbrevKey,
                                    posNrIncrement, posNrOverwrite);
                    }
                }

            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }

            return ElementId.InvalidElementId;
        }


        private void getNextInChain(ElementId elId,
                                    ref List<ElementId> elementIds)
        {
                // Same traversal as FollowChain without writing anything: each newly reached id is
                // appended before it is descended into, so the list comes out in pre-order; the
                // caller adds the start id itself.
                UsedElmntIds.Add(elId);
                Trace.WriteLine(
                        string.Format(
                                "\tElementId: {0} - PosNr: {1}",
                                elId,
                                ElementIdChain[elId].PosNr
                            )
                    );

                foreach (var curElId in ElementIdChain[elId].ConnElemIds)
                {
                    if (curElId.Item2 && !UsedElmntIds.Contains(curElId.Item1))
                    {
                        elementIds.Add(curElId.Item1);
                        getNextInChain(curElId.Item1,
                                        ref elementIds);
                    }
                }
        }

        /// <summary>
        ///     Elmntinhalt von MyForm.ListView_selectedElmnts ersetzen (reset)
        /// 
        /// </summary>
        #region dialog
        // The dialog is reached only through these methods: where WPF is missing (Mono) they fail
        // when called, and the rest of the handler still compiles and runs.

        private static void ShowPosNumber(string posNr)
        {
            // Puts the number into the dialog's position-number box.
            App.MyForm.SetTextBox_PosNumber(posNr);
        }

        private static void ClearMessage()
        {
            App.MyForm.ClearMessage();
        }

        /// <summary>
        /// Clears the message unless told not to, then reloads the dialog for the given plant, or
        /// with none when plantName is null.
        /// </summary>
        private static void UpdateDialog(string plantName, bool clearMessage = true)
        {
            if (clearMessage)
            {
                App.MyForm.ClearMessage();
            }
            App.MyForm.updateDialog(plantName, null);
        }

        private static void ResetDialog()
        {
            App.MyForm.ClearMessage();
            // Both combo box sources are emptied before the reload.
            App.MyForm.ComboBox_selectPlant.ItemsSource = null;
            App.MyForm.ComboBox_selectAbbreviation.ItemsSource = null;
            App.MyForm.updateDialog(null, null);
        }

        private static string SelectedPlant()
        {
            // Returns the plant combo's value as a string, or null when nothing is chosen or the
            // value is not a string.
            return App.MyForm.ComboBox_selectPlant.SelectedValue as string;
        }
        #endregion // dialog

        private static void selectStartElement(UIDocument uidoc)
        {
            // Elmntliste lokal halten
            var selectedList = App.SelectedPlantElements;

            // deselct all
            uidoc.Selection.SetElementIds(new List<ElementId>());
            // The selection is emptied before the pick, so nothing from earlier stays highlighted
            // while the user chooses.
            uidoc.RefreshActiveView();

            // PickObject waits for the user to click one element; pressing Escape throws Revit's
            // OperationCanceledException, which Execute's catch traces.
            var sel = uidoc.Selection.PickObject(
                        Autodesk.Revit.UI.Selection.ObjectType.Element,
                        Resources.VelvaTro.SelectStartElement);

            var selElmtIds = new List<ElementId>();
            foreach (var item in selectedList)
            {
                selElmtIds.Add(item.ElId);
                // Exactly the picked element is marked as start, and all other entries are reset.
                // Example: with entries a, b, c and b picked, only b.IsStartelement is true.
                item.IsStartelement = (sel.ElementId == item.ElId);
            }

            // A pick outside the strand leaves every entry unmarked and shows an information
            // message before the strand selection is restored.
            if (!selElmtIds.Contains(sel.ElementId))
            {
                var taskDialog = VelvaTro_Utils.Util.InfoMsg(
                                    "PosNr erzeugen.",
                                    "Gewähltes Element muß dem gewählten Strang angehören.",
                                    "");
            }
            // The whole strand is selected again after the pick.
            uidoc.Selection.SetElementIds(selElmtIds);
            uidoc.RefreshActiveView();

            App.SelectedPlantElements = selectedList;
        }

        private static void setDataValues(UIApplication uiapp,
                                          ExchangeRequest request
                                          )
        {
            // Only fetches the application and document objects; nothing is read from the request
            // or written.
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.ApplicationServices.Application revapp = uiapp.Application;
            Document doc = uidoc.Document;
        }

        public static List<string> getDataValues(UIApplication uiapp
                                                 )
        {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Autodesk.Revit.ApplicationServices.Application revapp = uiapp.Application;
            Document doc = uidoc.Document;

            // Always returns null after fetching the document objects.
            return null;
        }

  #region getPlantElementIds
        private static ICollection<ElementId> getPlantElementIds(Document doc,
                                                                 string plantName,
                                                                 IList<object> objList = null)
        {
            // plantName und objList ist hier (noch) nicht relevant

            List<ElementId> retList = new List<ElementId>();

            try
            {
                // The current combo box items decide the plant; with nothing chosen, ToString on
                // null throws, the catch traces it and an empty list comes back.
                string curPlantName = App.MyForm.ComboBox_selectPlant.SelectedItem.ToString();
                string curAbbrevKey = App.MyForm.ComboBox_selectAbbreviation.SelectedItem.ToString();
                _ = (App.MyForm.DataGrid_systemNames.SelectedValue as SystemNameDataItem)?.ItemName;

                var abbrevList = new List<string>();

                // ElementIdsMainDict is nested plant, then second-level key, then system name,
                // then items carrying ElId; every ElId under the chosen plant is collected, across
                // all second-level keys.
                var pDict = ManagePosNumbers.ElementIdsMainDict[curPlantName];
                foreach (var curItem in pDict)
                {
                    foreach (var curSysName in pDict[curItem.Key])
                    {
                        foreach (var curElItem in ManagePosNumbers.ElementIdsMainDict[curPlantName][curItem.Key][curSysName.Key])
                        {
                            retList.Add(curElItem.ElId);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }

            // After a failure part way through, the ids gathered so far are returned.
            return retList;
        }
        #endregion // getPlantElementIds

        #region nextPosNumber
        /// <summary>
        /// Advances at least once, then keeps adding the increment while the formatted value is
        /// already a key in the bucket dictionary, unless overwriting is on and an entry in
        /// App.SelectedPosElements currently shows that number. Example: value 3, increment 1, "04"
        /// and "05" taken, no overwrite: the result is 6. With overwrite and "04" listed, the
        /// result is 4.
        /// </summary>
        private static double nextPosNumber(string plantName, string abbrevKey, double posNrCurValue, int posNrIncrement, bool posNrOverwrite)
        {
            string tmpPosNr;
            do
            {
                posNrCurValue += posNrIncrement;
                tmpPosNr = string.Format(
                                        CultureInfo.InvariantCulture,
                                        "{0:00.###}", posNrCurValue);
            } while (
                       ManagePosNumbers.PosNumbersDict[plantName][abbrevKey]
                                                            .ContainsKey(tmpPosNr)
                       && (
                            !App.SelectedPosElements.ToList().Where(x => x.ActPos.Equals(tmpPosNr)).Any()
                            || !posNrOverwrite
                       )
                    );

            return posNrCurValue;
        }
        #endregion  // nextPosNumber

        #endregion // Ausführungsoperationen
    }   // class RequestHandler
}   // namespace PositionNumbers
