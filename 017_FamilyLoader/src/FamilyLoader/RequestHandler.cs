/*
 * Runs queued requests inside Revit's API context. Execute takes one request from Request and
 * picks a branch by its id: copy parameter values between selected elements, read a source
 * element's parameters, or run one of two batch updates. Each batch is first listed into a static
 * stack: AllFamilyFiles for family files, TupleList for elements. Every later call then pops one
 * item, updates it, refreshes the dialog's progress and hands the request back through
 * Request.MakeXRequest and the dialog's external event, so each item runs in a separate Execute
 * call. StackCount keeps the listed batch size, so progress is that size minus the items left.
 * getDataValues must run before SetDataValues, because it stores the source element id that
 * SetDataValues copies from.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using FamilyLoader_Utils;
using log4net;
using App = TorraRia.App;
using Data = TorraRia.Data;
using DialogParameterUpdate = TorraRia.DialogParameterUpdate;
using VelvaTro_Utils;

namespace FamilyLoader
{
    public class RequestHandler : IExternalEventHandler
    {
        /// <summary>
        /// Millimetres per foot, which is Revit's internal length unit.
        /// </summary>
        private const double FT2MM = 304.8;
        private const double EPS = 0.0000001;

        //Instanz erzeugen
        private static RequestHandler instance = null;
        /// <summary>
        /// The add-in path and its folder come from the assembly that defines App. They are
        /// resolved once, when this type is first used.
        /// </summary>
        private static string m_addInPath = typeof(App).Assembly.Location;
        private static string m_addinDirectory = Path.GetDirectoryName(m_addInPath);

        /// <summary>
        /// Element that SetDataValues copies values from. getDataValues sets it to the first
        /// selected element; until then it is InvalidElementId.
        /// </summary>
        private static ElementId m_sourceElmtId = ElementId.InvalidElementId;


        /// <summary>
        /// Ids of elements the element batch did not edit, because their document was read-only or
        /// they belong to a group. The list is cleared when a new batch is listed.
        /// </summary>
        private static List<ElementId> ElementIds = new List<ElementId>();


        /// <summary>
        /// Work list of the element batch. Each entry holds a placed element and the parameters to
        /// fill, each paired with its default string from Data.FamilyParameters. As a stack, it
        /// hands out elements in reverse of the order they were collected.
        /// </summary>
        private static readonly Stack<Tuple<Element, List<Tuple<Parameter, string>>>> TupleList = new Stack<Tuple<Element, List<Tuple<Parameter, string>>>>();
        /// <summary>
        /// Full paths of the family files still to update, popped one per UpdateFamilyParameter
        /// call.
        /// </summary>
        private static readonly Stack<string> AllFamilyFiles = new Stack<string>();

        #region Getter & Setter

        /// <summary>
        /// Pending request slot: Execute reads it through Take and refills it through MakeXRequest
        /// to chain batch steps.
        /// </summary>
        public Request Request { get; } = new Request();

        #endregion Getter & Setter

        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(RequestHandler));
        /// <summary>
        /// Size of the current batch, set when either stack is filled. Progress shown to the user
        /// is this value minus the items still on the stack.
        /// </summary>
        private static int StackCount { get; set; }
        private static int Count { get; set; }


        /// <summary>
        /// Get Name
        /// </summary>
        public string GetName()
        {
            // Name Revit reports for this external event handler, taken from the resources.
            return TorraRia.Resources.VelvaTro.RequestHandlerName;
        }

        /// <summary>
        /// Get Instance
        /// </summary>
        public static RequestHandler Instance
        {
            get
            {
                // Created on first access and reused afterwards, so every caller shares one
                // handler and one Request.
                if (instance == null)
                    instance = new RequestHandler();

                return instance;
            }
        }

        /// <summary>
        ///     Das Event wird ausgeführt wenn der in RevitAPI erlaubt wird Änderungen an Daten vorzunehmen
        /// </summary>
        public void Execute(UIApplication uiapp)
        {
            try
            {
                // The id of the taken request selects the branch below; RequestId.None ends the
                // call without any work.
                var request = Request.Take();
                var requestId = request.ReqId;
                switch (requestId)
                {
                    case RequestId.None:
                        return;

                    case RequestId.SetDataValues:
                        SetDataValues(uiapp, request);
                        break;

                    case RequestId.GetDataValues:
                        getDataValues(uiapp, request);
                        break;

                    case RequestId.UpdateFamilyParameters:
                        // The family batch starts only when BoolValue is false; with true the
                        // request is dropped. StrValue[0] is the root folder searched for
                        // families, and StrValue[1] is passed to Utils.UpdateParameters for each
                        // family.
                        if (!request.BoolValue)
                        {
                            SetAllFamilyFiles(request.StrValue[0]);
                            StackCount = AllFamilyFiles.Count;

                            ResetFamilyProgress(request.Dialog, AllFamilyFiles.Count);
                            // Switching ReqId makes each following call run one family step
                            // instead of listing the files again.
                            request.ReqId = RequestId.UpdateFamilyParameter;
                            Request.MakeXRequest(request);
                            RaiseFamilyEvent();
                        }

                        break;

                    case RequestId.UpdateFamilyParameter:
                        var uiDoc = uiapp.ActiveUIDocument;
                        var newDoc = uiDoc.Document;
                        // Taken before the pop, so the catch below knows whether this call was a
                        // file step that must hand on to the next file, or the final cleanup call.
                        var fileStep = AllFamilyFiles.Any();

                        try
                        {
                            if (AllFamilyFiles.Any())
                            {
                                var familyfile = AllFamilyFiles.Pop();
                                if (File.Exists(familyfile))
                                {
                                    var originalFile = familyfile;
                                    // A .prb file is renamed to .rfa so Revit can open it as a
                                    // family; the finally below renames it back afterwards.
                                    if (Path.GetExtension(originalFile) == ".prb")
                                    {
                                        familyfile = originalFile.Replace(".prb", ".rfa");
                                        if (File.Exists(familyfile))
                                        {
                                            // When both names exist, the newer file wins. A newer
                                            // .rfa is kept and the .prb deleted; otherwise the
                                            // .prb replaces the .rfa. Either way, the kept content
                                            // ends up under the .prb name again after the update.
                                            if (File.GetLastWriteTime(familyfile) > File.GetLastWriteTime(originalFile))
                                            {
                                                //Projekt-Familie ist immer zu behalten, wenn in Projekt geändert.
                                                File.Delete(originalFile);
                                            }
                                            else
                                            {
                                                File.Delete(familyfile);
                                                File.Move(originalFile, familyfile);
                                            }
                                        }
                                        else
                                        {
                                            File.Move(originalFile, familyfile);
                                        }
                                    }

                                    try
                                    {
                                        var doc1 = newDoc.Application.OpenDocumentFile(
                                            familyfile); // must be an RFA or in this case a PRB
                                        // Save and Close run in finally, so the family is written and
                                        // closed even when the update throws; the error is only
                                        // traced. Close runs also when Save throws.
                                        if (doc1 != null)
                                            try
                                            {


                                                Utils.UpdateParameters(uiapp, doc1, request.StrValue[1]);
                                            }
                                            catch (Exception f)
                                            {
                                                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, f.Message));
                                                Trace.Indent();
                                                Trace.WriteLine(f.StackTrace);
                                                Trace.Unindent();
                                                Trace.Flush();
                                            }
                                            finally
                                            {
                                                try
                                                {
                                                    doc1.Save();
                                                }
                                                finally
                                                {
                                                    doc1.Close(false);
                                                }
                                            }
                                    }
                                    finally
                                    {
                                        // originalFile is never reassigned, so this restores the
                                        // .prb name of a file that came in as .prb, also when opening
                                        // or saving it throws.
                                        if (Path.GetExtension(originalFile) == ".prb")
                                        {
                                            File.Move(familyfile, originalFile);
                                            familyfile = originalFile;
                                        }
                                    }

                                    // The log shows the path relative to the root folder. For
                                    // example, root D:\Fam and file D:\Fam\Sub\A.rfa give
                                    // Sub\A.rfa.
                                    var RootFolder = request.StrValue[0] + "\\";
                                    var name = familyfile.Substring(RootFolder.Length);

                                    // A leading underscore is doubled, so _A.rfa is logged as
                                    // __A.rfa.
                                    if (name.Substring(0, 1) == "_")
                                        name = "_" + name;

                                        LogFamilyFile(request.Dialog, name);
                                        Thread.Sleep(200);

                                }

                                // For example, 10 files listed and 3 left after the pop give 7
                                // done. A path that no longer exists on disk is popped without
                                // being logged but still counts as done.
                                var doneCount = StackCount - AllFamilyFiles.Count;
                                ShowFamilyProgress(request.Dialog, doneCount);

                                // Queues the same request again and raises the event, so the next
                                // family is handled in a new Execute call rather than in a loop
                                // here.
                                Request.MakeXRequest(request);
                                RaiseFamilyEvent();
                            }
                            else
                            {
                                // Lösche alle anderen als die neuesten Familien, die in der Fomilie liegen
                                // Dateinamen von Familien nach der Änderung sind neu geschrieben
                                var Allfiles = Directory.EnumerateFiles(request.StrValue[0], "*.????.rfa",
                                    SearchOption.AllDirectories);
                                // Runs on the call that finds the stack empty, which may be the
                                // first call if no files were found. It deletes every file under
                                // the root whose name matches *.????.rfa, such as A.0001.rfa. No
                                // event is raised afterwards, so the batch ends here.
                                // SetAllFamilyFiles leaves out names with four digits in that
                                // place, so such files are never opened as families.
                                foreach (var f in Allfiles) File.Delete(f);
                            }
                        }
                        catch (Exception ex)
                        {
                            Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                            Trace.Indent();
                            Trace.WriteLine(ex.StackTrace);
                            Trace.Unindent();
                            Trace.Flush();
                            // A failure on one file goes on with the next file and the cleanup.
                            if (fileStep)
                            {
                                Request.MakeXRequest(request);
                                RaiseFamilyEvent();
                            }
                        }

                        break;

                    case RequestId.UpdateElementParameters:
                        var currentUiDoc = uiapp.ActiveUIDocument;
                        var currentApp = uiapp.Application;
                        var currentDoc =currentUiDoc.Document;

                        FilteredElementCollector collector = null;
                        // With no selection, every element of the document is considered;
                        // otherwise only the selected ones are.
                        if (currentUiDoc != null && currentUiDoc.Selection != null)
                        {
                            var elementSelectionIds =currentUiDoc.Selection.GetElementIds();
                            collector = elementSelectionIds.Count == 0
                                ? new FilteredElementCollector(currentDoc)
                                : new FilteredElementCollector(currentDoc, elementSelectionIds);
                        }


                        try
                        {
                            Data.ObtainData(currentDoc);

                            var allCategories = Util.GetAllCategories(currentDoc);
                            var familyCategoryFilter = new List<ElementFilter>();
                            // Data.FamilyParameters maps a category name to pairs of parameter
                            // name and default value string. Each key that names a category of the
                            // document adds one category filter; other keys add nothing.
                            foreach (var familyParam in Data.FamilyParameters)
                                if (allCategories.ContainsKey(familyParam.Key))
                                {
                                    // The category's integer id is cast to BuiltInCategory to
                                    // build the filter.
                                    var bicIntValue = allCategories[familyParam.Key].Id.IntegerValue;
                                    var categoryFilter = new ElementCategoryFilter((BuiltInCategory)bicIntValue);
                                    familyCategoryFilter.Add(categoryFilter);
                                }


                            // An element passes if it is in any of the listed categories.
                            // WhereElementIsNotElementType then keeps only placed instances, not
                            // types.
                            var elementFilters = new LogicalOrFilter(familyCategoryFilter);
                            collector.WherePasses(elementFilters).WhereElementIsNotElementType();

                            var elementIds = collector.ToElementIds();

                            // Both lists are reset, so a new batch carries no items or skipped ids
                            // from an earlier one.
                            TupleList.Clear();
                            ElementIds.Clear();
                            var checkoutIds = elementIds;

                            // In a workshared model, all user worksets are checked out first and
                            // then the collected elements. CheckoutElements returns the ids this
                            // user now owns, and only those are queued, so elements that could not
                            // be checked out are left out of the batch.
                            if (currentDoc.IsWorkshared)
                            {
                                FilteredWorksetCollector colWorkSets = new FilteredWorksetCollector(currentDoc);
                                colWorkSets.OfKind(WorksetKind.UserWorkset);
                                ICollection<WorksetId> worksetIds = colWorkSets.ToWorksetIds();
                                WorksharingUtils.CheckoutWorksets(currentDoc, worksetIds);


                                checkoutIds = WorksharingUtils.CheckoutElements(currentDoc, elementIds);
                            }


                            foreach (var e in checkoutIds)
                            {
                                var element = currentDoc.GetElement(e);
                                var elementTypeId = element.GetTypeId();
                                var elementType = currentDoc.GetElement(elementTypeId) as ElementType;

                                // Only elements that have a type are queued. Each one gets its own
                                // entry, even when none of its category's parameters exist on it.
                                if (elementType != null)
                                {
                                    TupleList.Push(new Tuple<Element, List<Tuple<Parameter, string>>>(element,
                                        new List<Tuple<Parameter, string>>()));
                                    // Categories are matched by display name, and the search stops
                                    // at the first matching key.
                                    foreach (var familyParam in Data.FamilyParameters)
                                        if (element.Category.Name.Equals(familyParam.Key))
                                        {
                                            // A parameter is queued only if the element has a
                                            // parameter of that name. It is stored with its
                                            // default value string for the fallback case below.
                                            foreach (var param in familyParam.Value)
                                                if (element.ParametersMap.Contains(param.Item1.ToString()))
                                                {
                                                    var parameter = element.ParametersMap[param.Item1.ToString()];
                                                    
                                                    TupleList.Peek().Item2.Add(new Tuple<Parameter, string>(parameter,param.Item2));
                                                }

                                            break;
                                        }

                                    StackCount = TupleList.Count;
                                    ResetElementProgress(TupleList.Count);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                            Trace.Indent();
                            Trace.WriteLine(ex.StackTrace);
                            Trace.Unindent();
                            Trace.Flush();
                            // If collecting fails, the error is traced and no step is raised, so
                            // the batch does not start.
                            return;
                        }

                        // The request becomes a per-element step and is handed on, so each element
                        // is updated in a separate Execute call with its own transaction.
                        request.ReqId = RequestId.UpdateElementParameter;
                        Request.MakeXRequest(request);
                        RaiseElementEvent();
                        break;

                    case RequestId.UpdateElementParameter:
                        try
                        {
                            // Each call pops one element. When the stack is empty, the dialog
                            // shows its closing text and no further event is raised.
                            if (TupleList.Any())
                            {
                                var tup = TupleList.Pop();

                                Element ele = tup.Item1;
                                Document doc = ele.Document;
                                List<Tuple<Parameter, string>> ParamToChangeList = tup.Item2;

                                var typeId = ele.GetTypeId();
                                var eleType = doc.GetElement(typeId);

                                // Elements in a read-only document or inside a group are not
                                // edited; their ids are collected in ElementIds instead.
                                if (!doc.IsReadOnly && ele.GroupId == ElementId.InvalidElementId)
                                {
                                    using (var t = new Transaction(doc, "Update parameter"))
                                    {
                                        // If the transaction cannot start, nothing is changed, but
                                        // the element still counts as done.
                                        if (t.Start() == TransactionStatus.Started)
                                        {
                                            // For an MEP curve, CAx_Trasse_Medium gets the medium
                                            // of its piping system type, or X when there is no
                                            // such type or the medium is empty. A duct, whose
                                            // system type is not a piping type, therefore gets X.
                                            // This runs apart from the queued parameters.
                                            var medium = string.Empty;
                                            var mepcurve = ele as MEPCurve;
                                            if (mepcurve != null)
                                            {
                                                var system = mepcurve.MEPSystem;
                                                if (system != null)
                                                {
                                                    var type = doc.GetElement(system.GetTypeId()) as PipingSystemType;
                                                    if (type != null)
                                                        medium = type.get_Parameter(BuiltInParameter
                                                            .RBS_SYSTEM_MEDIUM_PARAM).AsString();
                                                }

                                                var endMedium = mepcurve.LookupParameter("CAx_Trasse_Medium");
                                                if (endMedium != null && !endMedium.IsReadOnly)
                                                {
                                                    if (!string.IsNullOrEmpty(medium))
                                                        endMedium.Set(medium);
                                                    else
                                                        endMedium.Set("X");
                                                }
                                            }

                                            foreach (var tupleParam in ParamToChangeList)
                                            {
                                                var ParamterToEdit = tupleParam.Item1;
                                                var valueStr = tupleParam.Item2;

                                                // Chosen by parameter name. The named cases compute
                                                // a value from the model and ignore the default
                                                // string; their continue moves to the next queued
                                                // parameter.
                                                switch (ParamterToEdit.Definition.Name)
                                                {
                                                    case "CAx_Trassenbezugsebene":
                                                        // The level comes from the schedule-only level
                                                        // parameter when the element has one, and from its
                                                        // LevelId otherwise.
                                                        var e1 = ele.get_Parameter(BuiltInParameter.INSTANCE_SCHEDULE_ONLY_LEVEL_PARAM);
                                                        Level l1 = e1 == null ? doc.GetElement(ele.LevelId) as Level : doc.GetElement(e1.AsElementId()) as Level;
                                                        // If the level has CAx_Bezugshöhenwert, its text is
                                                        // used when it holds a value; otherwise the level
                                                        // name is used.
                                                        if (l1 != null && l1.LookupParameter("CAx_Bezugshöhenwert") != null)
                                                        {
                                                            var param = l1.LookupParameter("CAx_Bezugshöhenwert");
                                                            if (param.HasValue)
                                                                ParamterToEdit.Set(param.AsString());
                                                            else
                                                                ParamterToEdit.Set(l1.Name);
                                                        }
                                                        else if (l1 != null)
                                                        {
                                                            // An element without a level keeps its value, as
                                                            // for CAx_Ebenenhöhenwert.
                                                            ParamterToEdit.Set(l1.Name);
                                                        }

                                                        continue;

                                                    case "CAx_Ebenenhöhenwert":
                                                        var ElevationParam = ele.get_Parameter(BuiltInParameter.INSTANCE_SCHEDULE_ONLY_LEVEL_PARAM);
                                                        Level tmpLevel = ElevationParam == null ? doc.GetElement(ele.LevelId) as Level : doc.GetElement(ElevationParam.AsElementId()) as Level;

                                                        // Elevation is written in Revit's internal units
                                                        // (feet), without conversion.
                                                        if (tmpLevel != null)
                                                            ParamterToEdit.Set(tmpLevel.Elevation);
                                                        continue;

                                                    case "CAx_Versatzhöhe_Bauteil":

                                                        var param1 =
                                                            ele.get_Parameter(BuiltInParameter.SCHEDULE_BASE_LEVEL_OFFSET_PARAM);
                                                        // Writes the base level offset in internal units, or
                                                        // 0 when the element has no such parameter.
                                                        var val = param1 == null ? 0 : param1.AsDouble();

                                                        ParamterToEdit.Set(val);
                                                        continue;

                                                    case "CAx_KA-Fläche":

                                                        // Only straight ducts with connectors get a value:
                                                        // length times the perimeter of the first end
                                                        // connector's profile, which is the duct's outer
                                                        // surface area.
                                                        var duct = ele as Autodesk.Revit.DB.Mechanical.Duct;
                                                        if (duct == null)
                                                            continue;
                                                        var param2 = duct.LookupParameter("CAx_KA-Fläche");
                                                        if (param2 == null)
                                                            continue;
                                                        var conS = duct.ConnectorManager.Connectors;
                                                        if (conS.IsEmpty || conS.Size <= 0)
                                                            continue;
                                                        var Lcurve = duct.Location as LocationCurve;
                                                        if (!(Lcurve.Curve is Autodesk.Revit.DB.Line))
                                                            continue;
                                                        Connector con = conS.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList().First();
                                                        double Length = Lcurve.Curve.Length;

                                                        if (param2.StorageType != StorageType.Double)
                                                            continue;
                                                        // For example, length 10 and radius 0.5 give 10 × 1
                                                        // × π ≈ 31.4; width 1 and height 0.5 give 10 × 3 =
                                                        // 30. Both results are in square feet. Other profile
                                                        // shapes leave the parameter unchanged.
                                                        if (con.Shape == ConnectorProfileType.Round)
                                                            param2.Set((Length * con.Radius * 2 * Math.PI));
                                                        else if (con.Shape == ConnectorProfileType.Rectangular)
                                                            param2.Set((Length * (2 * con.Width + 2 * con.Height)));

                                                        continue;

                                                    default:

                                                        // The default string is parsed to the parameter's
                                                        // storage type and written only when the parameter
                                                        // has no value yet, so existing values are kept.
                                                        // ElementId parameters are not filled. Parsing uses
                                                        // the current culture. A string that does not parse
                                                        // throws, the uncommitted transaction is rolled back
                                                        // when it is disposed, and the catch below goes on
                                                        // with the next element.
                                                        if (ParamterToEdit.StorageType == StorageType.Double)
                                                        {
                                                            double pValue = ParamterToEdit.AsDouble();
                                                            if (!ParamterToEdit.HasValue)
                                                                ParamterToEdit.Set(Double.Parse(valueStr));
                                                        }
                                                        else if (ParamterToEdit.StorageType == StorageType.Integer)
                                                        {
                                                            if (!ParamterToEdit.HasValue)
                                                                ParamterToEdit.Set(Int32.Parse(valueStr));
                                                        }
                                                        else if (ParamterToEdit.StorageType == StorageType.String)
                                                        {
                                                            if (!ParamterToEdit.HasValue)
                                                                ParamterToEdit.Set(valueStr);
                                                        }

                                                        break;
                                                }
                                            }

                                            t.Commit();
                                        }
                                    }
                                }
                                else
                                {
                                    //list nur der Elemente zurückgeben die nicht geändert wurden
                                    ElementIds.Add(ele.Id);
                                }


                                // For example, 5 elements queued and 2 left give 3 done. Skipped
                                // elements count as done too.
                                var doneCount = StackCount - TupleList.Count;
                                ShowElementProgress(doneCount);

                                // One element is handled per Execute call; the raised event brings
                                // the next one.
                                Request.MakeXRequest(request);
                                RaiseElementEvent();
                            }
                            else
                            {
                                ShowElementsDone();
                            }
                        }
                        catch (Exception ex)
                        {
                            Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                            Trace.Indent();
                            Trace.WriteLine(ex.StackTrace);
                            Trace.Unindent();
                            Trace.Flush();
                            // A failure on one element goes on with the next one, or ends the batch.
                            if (TupleList.Any())
                            {
                                Request.MakeXRequest(request);
                                RaiseElementEvent();
                            }
                            else
                                ShowElementsDone();
                        }

                        break;
                }
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
            }
        }

        /// <summary>
        /// </summary>
        /// <param name="uiapp"></param>
        /// <param name="request"></param>
        private static void SetDataValues(UIApplication uiapp, ExchangeRequest request)
        {
            // Copies the values named in request.ParameterNames from the element saved by
            // getDataValues to each selected element that has a parameter of that name. Nothing
            // happens without a selection. getDataValues must run first; otherwise the source
            // lookup fails, and the failure is logged once per parameter.
            var uiDoc = uiapp.ActiveUIDocument;
            var newApp = uiapp.Application;
            var doc = uiDoc.Document;

            if (uiDoc != null && uiDoc.Selection != null)
            {
                var eleids = uiDoc.Selection.GetElementIds();
                //Falls nicht selektiert, gebe kein Rückgabe
                if (eleids.Count == 0)
                    return;

                // Each copied parameter gets its own transaction, and Assimilate merges them into
                // one undo step.
                using (var tg = new TransactionGroup(doc))
                {
                    tg.Start("transferParameter");

                    foreach (var id in eleids)
                    {
                        var currentEle = doc.GetElement(id);

                        if (currentEle != null)
                            foreach (var paraName in request.ParameterNames)
                            {
                                Parameter para = null;
                                if (currentEle.ParametersMap.Contains(paraName))
                                {
                                    para = currentEle.ParametersMap[paraName];

                                    if (para != null)
                                        try
                                        {
                                            var paraSource = doc.GetElement(m_sourceElmtId).ParametersMap[paraName];
                                            // Values are written only when BoolValue is true. The
                                            // source is read with the accessor that matches the
                                            // target's storage type.
                                            if (request.BoolValue)
                                                using (var t = new Transaction(doc))
                                                {
                                                    t.Start("StoreParameterValues");
                                                    if (para.StorageType == StorageType.Double)
                                                        para.Set(paraSource.AsDouble());
                                                    else if (para.StorageType == StorageType.ElementId)
                                                        para.Set(paraSource.AsElementId());
                                                    else if (para.StorageType == StorageType.Integer)
                                                        para.Set(paraSource.AsInteger());
                                                    else if (para.StorageType == StorageType.String)
                                                        para.Set(paraSource.AsString());

                                                    t.Commit();
                                                }
                                        }
                                        catch (Exception ex)
                                        {
                                            // A failing parameter is logged, and the remaining
                                            // parameters and elements are still processed.
                                            log.Error("Error: ", ex);
                                        }
                                }
                            }
                    }

                    tg.Assimilate();
                }
            }
        }

        /// <param name="uiapp"></param>
        /// <param name="request"></param>
        public static List<string> getDataValues(UIApplication uiapp, ExchangeRequest request = null)
        {
            // Makes the first id of the selection the copy source. Returns the sorted names of its
            // parameters that hold a value, leaving out strings that are empty or only whitespace;
            // the same list is handed to the main form. Returns null when nothing is selected or
            // the element cannot be found.
            var uiDoc = uiapp.ActiveUIDocument;
            var app = uiapp.Application;
            var doc = uiDoc.Document;

            if (uiDoc != null && uiDoc.Selection != null)
            {
                var eleids = uiDoc.Selection.GetElementIds();
                // Without a selection there is no source element.
                if (eleids.Count == 0)
                    return null;
                var currentEle = doc.GetElement(eleids.First());

                if (currentEle != null)
                {
                    m_sourceElmtId = currentEle.Id;
                    var results = new List<string>();
                    foreach (Parameter para in currentEle.ParametersMap)
                        if (para.HasValue)
                        {
                            if (para.StorageType == StorageType.String)
                            {
                                if (para.AsString() != string.Empty && !string.IsNullOrWhiteSpace(para.AsString()))
                                    results.Add(para.Definition.Name);
                            }
                            else
                            {
                                results.Add(para.Definition.Name);
                            }
                        }

                    results.Sort();
                    App.m_thisApp.MyForm.SetSourceParameter(results); 
                    return results;
                }
            }

            return null;
        }

        #region dialog
        // The dialogs (WPF) are reached only through these methods, and each step of a batch raises
        // the next one through its dialog's ExternalEvent (RaiseFamilyEvent, RaiseElementEvent).
        // Where WPF is missing (Mono) a step's first call here fails and is caught like any other
        // error of the step: the step ends there and its raise of the next step fails too, so the
        // batch stops after its first element or family. UpdateFamilyParameters lists the files and UpdateFamilyParameter
        // updates one family per request; UpdateElementParameters lists only the first element
        // (ResetElementProgress runs in its loop), which one UpdateElementParameter updates.

        private static void ResetFamilyProgress(object dialog, int count)
        {
            // The family progress bar counts files, from 0 up to the number listed.
            var dlg = dialog as DialogParameterUpdateFamily;
            dlg.ProgressBar_SelectedXmlFileName.Value = 0;
            dlg.ProgressBar_SelectedXmlFileName.Maximum = count;
        }

        private static void LogFamilyFile(object dialog, string name)
        {
            var dialogs = dialog as DialogParameterUpdateFamily;
            dialogs.TextBox_logData.Text += name + Environment.NewLine;
            dialogs.TextBox_logData.Refresh();
        }

        private static void ShowFamilyProgress(object dialog, int doneCount)
        {
            var dialogs = dialog as DialogParameterUpdateFamily;
            // The ratio assigned here is replaced on the next line, so the bar shows the count of
            // finished files out of StackCount.
            dialogs.ProgressBar_SelectedXmlFileName.Value =
                (1 - AllFamilyFiles.Count / StackCount) * 100;
            dialogs.ProgressBar_SelectedXmlFileName.Value = doneCount;
            dialogs.TextBox_InfoText.Text = string.Format(TorraRia.Resources.VelvaTro.MsgUpdate,
                doneCount, StackCount);
        }

        private static void RaiseFamilyEvent()
        {
            // Asks for the next family step through the family dialog's external event.
            DialogParameterUpdateFamily.MyExEvent.Raise();
        }

        private static void ResetElementProgress(int count)
        {
            App.DialogParameterUpdateForm.ProgressBar.Value = 0;
            App.DialogParameterUpdateForm.ProgressBar.Maximum = count;
        }

        private static void ShowElementProgress(int doneCount)
        {
            // As in ShowFamilyProgress, the bar ends at doneCount, and the text shows done out of
            // StackCount.
            App.DialogParameterUpdateForm.ProgressBar.Value =
                (1 - TupleList.Count / StackCount) * 100;
            App.DialogParameterUpdateForm.ProgressBar.Value = doneCount;
            App.DialogParameterUpdateForm.TextBox_InfoText.Text = string.Format(TorraRia.Resources.VelvaTro.MsgUpdate,
                doneCount, StackCount);
        }

        private static void ShowElementsDone()
        {
            // Switches the element dialog's exit text to the Close resource once the element batch
            // has no items left.
            App.DialogParameterUpdateForm.TextBlock_exit.Text = TorraRia.Resources.VelvaTro.Close;
        }

        private static void RaiseElementEvent()
        {
            DialogParameterUpdate.MyExEvent.Raise();
        }
        #endregion // dialog

        private void SetAllFamilyFiles(string family_folder)
        {
            // Lists all .prb and .rfa files under the folder and its subfolders into
            // AllFamilyFiles, replacing any earlier list. Union drops duplicate paths.
            AllFamilyFiles.Clear();

            var AllRfaFiles =
                Directory.EnumerateFiles(family_folder, "*.prb", SearchOption.AllDirectories)
                    .Union(Directory.EnumerateFiles(family_folder, "*.rfa", SearchOption.AllDirectories));
            foreach (var RfaFile in AllRfaFiles)
            {
                var strF = Path.GetFileNameWithoutExtension(RfaFile).Split('.');
                // Pipe.0001.rfa splits into Pipe and 0001; 0001 parses to 1 and formats back to
                // 0001, so the file is skipped. Pipe.+123 parses to 123 but formats as 0123, and
                // Pipe.12ab does not parse, so both of these are kept.
                if (strF.Count() > 1 && strF.Last().Length == 4)
                {
                    // eine kompilierte Datei, wird mi Skript gelöscht.
                    int number;
                    if (int.TryParse(strF.Last(), out number) && string.Format("{0:0000}", number).Equals(strF.Last()))
                        continue;
                }

                // Files are pushed onto a stack, so they are updated in reverse of listing order.
                AllFamilyFiles.Push(RfaFile);
            }
        }
    }
}
