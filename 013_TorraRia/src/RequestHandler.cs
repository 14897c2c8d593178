/*
 * Runs the add-in's document work inside Revit's external-event handler: Execute takes the pending
 * ExchangeRequest and dispatches it by RequestId. Copying parameter values between selected
 * elements (getDataValues, then SetDataValues) happens in one call. Folder-wide family updates and
 * element parameter updates run as chains instead. A start request gathers the work into a static
 * stack and switches the request to a single-step id. Each later Execute pops one item, updates
 * the dialog's progress, re-posts the request and raises the dialog's external event again, until
 * the stack is empty. The static fields carry the chain's state between these calls.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;

using log4net;

using VelvaTro_Utils;

namespace TorraRia {
    public class RequestHandler : IExternalEventHandler {
        /// <summary>
        /// Millimetres per foot, the factor between Revit's internal length unit and millimetres.
        /// </summary>
        private const double FT2MM = 304.8;
        private const double EPS = 1.0E-07;
        /// <summary>
        /// Full path of the assembly that contains App; the directory below is derived from it.
        /// </summary>
        private static string m_addInPath = typeof(App).Assembly.Location;
        private static string m_addinDirectory = Path.GetDirectoryName(m_addInPath);

        /// <summary>
        /// Element chosen as the copy source by getDataValues and read by SetDataValues, so
        /// getDataValues must run first. Until then it holds InvalidElementId, the source lookup in
        /// SetDataValues fails, and that failure is logged per parameter name.
        /// </summary>
        private static ElementId m_sourceElmtId = ElementId.InvalidElementId;
        /// <summary>
        /// Family document being updated during a folder run. UpdateParameters works on it.
        /// </summary>
        private static Document m_familyDoc = null;
        /// <summary>
        /// Ids of elements whose parameter could not be written (read-only document, grouped
        /// element or read-only parameter); cleared when a new element update run starts.
        /// </summary>
        private static List<ElementId> ElementIds = new List<ElementId>();
        /// <summary>
        /// Pending element parameter writes as (element, parameter, configured value), filled by
        /// UpdateElementParameters and drained one entry per Execute call by
        /// UpdateElementParameter.
        /// </summary>
        private static readonly Stack<Tuple<Element, Parameter, string>> TupleList = new Stack<Tuple<Element, Parameter, string>>();
        /// <summary>
        /// Family file paths still to process in a folder run; filled by SetAllFamilyFiles and
        /// popped one per Execute call.
        /// </summary>
        private static readonly Stack<string> AllFamilyFiles = new Stack<string>();

        /// <summary>
        /// Item total at the start of the current run, so progress can be shown as done =
        /// StackCount minus what is left on the stack.
        /// </summary>
        private static int StackCount { get; set; }
        private static int Count { get; set; }

        private static readonly ILog log = LogManager.GetLogger(typeof(RequestHandler));

        public string GetName() {
            return Resources.VelvaTro.RequestHandlerName;
        }

        private static RequestHandler instance = null;

        /// <summary>
        /// Constructor
        /// </summary>
        public RequestHandler() {
        }

        /// <summary>
        /// Exchange object that Execute takes the pending request from and that MakeXRequest posts
        /// the next step of a chain to.
        /// </summary>
        public Request Request { get; } = new Request();


        /// <summary>
        /// Gets the singleton RequestHandler instance.
        /// </summary>
        public static RequestHandler Instance {
            // Created lazily on first access and reused afterwards.
            get {
                if (instance == null)
                    instance = new RequestHandler();
                return instance;
            }
        }

        /// <summary>
        /// Called by Revit when an external event raised by one of the dialogs is handled.
        /// Exceptions not caught by a case are logged through log4net and the call returns
        /// normally.
        /// </summary>
        public void Execute(UIApplication uiapp) {

            try {
                ExchangeRequest request = this.Request.Take();

                RequestId requestId = request.ReqId;

                switch (requestId) {

                    case RequestId.None:
                        return;

                    // Copies the values of the requested parameter names from the stored source
                    // element onto every selected element.
                    case RequestId.SetDataValues:
                        SetDataValues(uiapp, request);
                        break;

                    // Makes the first selected element the copy source and sends its parameter
                    // names to the form.
                    case RequestId.GetDataValues:
                        getDataValues(uiapp, request);
                        break;

                    // Start of a folder run: StrValue[0] is the family folder and StrValue[1] the
                    // parameter XML file passed on to UpdateParameters. Nothing happens when
                    // BoolValue is true.
                    case RequestId.UpdateFamilyParameters:
                        if (!request.BoolValue) {
                            var dialog = request.Dialog as DialogParameterUpdateFamily;
                            SetAllFamilyFiles(request.StrValue[0]);
                            // The progress bar counts files, so its maximum is the number of files
                            // found.
                            StackCount = AllFamilyFiles.Count;
                            dialog.ProgressBar_SelectedXmlFileName.Value = 0;
                            dialog.ProgressBar_SelectedXmlFileName.Maximum = AllFamilyFiles.Count;
                            // Switches the request to the per-file step, so the event raised next
                            // processes the first file.
                            request.ReqId = RequestId.UpdateFamilyParameter;
                            this.Request.MakeXRequest(request);

                            DialogParameterUpdateFamily.MyExEvent.Raise();
                        }
                        break;

                    // One step of a folder run: processes a single file, then re-posts the
                    // request. When the stack is already empty, it deletes the leftover *.????.rfa
                    // files and ends the chain by not raising the event.
                    case RequestId.UpdateFamilyParameter:
                        Document doc = uiapp.ActiveUIDocument.Document;
                        var form = request.Dialog as DialogParameterUpdateFamily;
                        // Recorded before the pop, so the catch below knows whether this call was
                        // a file step, which must continue the chain, or the final cleanup, which
                        // must not.
                        bool fileStep = AllFamilyFiles.Any();
                        try {
                            if (AllFamilyFiles.Any()) {
                                string file = AllFamilyFiles.Pop();
                                string family_name = Path.GetFileNameWithoutExtension(file);
                                if (File.Exists(file)) {
                                    Element InProjectfamily = VelvaTro_Utils.Util.FindElementByName(doc, typeof(Family), family_name);
                                    string openFile = file;
                                    // A .prb file is renamed to .rfa so it can be opened as a
                                    // family document, and it gets its original name back after
                                    // saving, also when an exception is thrown in between.
                                    if (Path.GetExtension(openFile) == ".prb") {
                                        file = openFile.Replace(".prb", ".rfa");
                                        File.Move(openFile, file);
                                    }
                                    try {
                                        // Opens the family as a separate document next to the
                                        // active project.
                                        var familyDoc = doc.Application.OpenDocumentFile(file);
                                        if (familyDoc != null) {
                                            try {
                                                // UpdateParameters works on m_familyDoc when it is
                                                // set, so it is set only for this call and cleared
                                                // in the finally, even if the update throws.
                                                m_familyDoc = familyDoc;
                                                UpdateParameters(uiapp, request.StrValue[1]);
                                                familyDoc.Save();
                                            } finally {
                                                m_familyDoc = null;
                                                // The changes were saved just above, so the document
                                                // is closed without saving again.
                                                familyDoc.Close(false);
                                            }
                                        }
                                    } finally {
                                        //reopen the prb file
                                        if (Path.GetExtension(openFile) == ".prb") {
                                            // Moves the .rfa back to the .prb name. Restoring file
                                            // as well keeps the log path below showing the .prb
                                            // name.
                                            File.Move(file, openFile);
                                            file = openFile;
                                        }
                                    }
                                    // Richtigen relativen Pfad bestimmen
                                    string dirtyPathToRemove = $@"{request.StrValue[0]}\";
                                    // Cuts the folder prefix from the path for the log, e.g.
                                    // folder C:\Fam and file C:\Fam\Sub\Pipe.prb give
                                    // Sub\Pipe.prb.
                                    string remainning = file.Substring(dirtyPathToRemove.Length);

                                    // Update Log
                                    form.TextBox_logData.Text += $@"{remainning}{Environment.NewLine}";
                                }

                                form.ProgressBar_SelectedXmlFileName.Value = (1 - (AllFamilyFiles.Count / StackCount)) * 100;
                                // Files finished so far. With 10 files found and 3 left on the
                                // stack, count is 7, shown as 7 of 10 against the maximum set at
                                // the start.
                                var count = (StackCount - AllFamilyFiles.Count);
                                form.ProgressBar_SelectedXmlFileName.Value = count;
                                form.TextBox_InfoText.Text = string.Format(Resources.VelvaTro.MsgUpdate, count, StackCount);

                                this.Request.MakeXRequest(request);
                                DialogParameterUpdateFamily.MyExEvent.Raise();
                            } else {
                                // Removes every file under the folder whose name has a
                                // four-character segment before .rfa, such as Pipe.0001.rfa.
                                foreach (string dFile in Directory.EnumerateFiles(request.StrValue[0], "*.????.rfa", SearchOption.AllDirectories)) {
                                    File.Delete(dFile);
                                }
                            }
                        } catch (System.Exception e) {
                            // The error goes to the trace listeners with a timestamp and an
                            // indented stack trace.
                            Trace.WriteLine($"[{System.DateTime.Now}]:{e.Message}");
                            Trace.Indent();
                            Trace.WriteLine(e.StackTrace);
                            Trace.Unindent();
                            Trace.Flush();
                            // A failure on a file raises the event again, so the run goes on with
                            // the remaining files and the cleanup.
                            if (fileStep) {
                                this.Request.MakeXRequest(request);
                                DialogParameterUpdateFamily.MyExEvent.Raise();
                            }
                            return;
                        }

                        break;

                    // Start of an element update run: collects every (element, parameter, value)
                    // write from the configured data, then switches to the single-step request.
                    case RequestId.UpdateElementParameters: {
                        UIDocument uidocument = uiapp.ActiveUIDocument;
                        Autodesk.Revit.ApplicationServices.Application applevit = uiapp.Application;
                        Document revit_doc = uidocument.Document;

                        FilteredElementCollector collector = null;
                        // With nothing selected the whole document is searched; otherwise only the
                        // selected elements are.
                        if(uidocument != null && uidocument.Selection != null) { 
                                var selection = uidocument.Selection.GetElementIds();
                            if(selection.Count == 0)
                                collector = new FilteredElementCollector(revit_doc);
                            else
                                collector = new FilteredElementCollector(revit_doc, selection);
                        }
                        try { 
                            // Loads Data.FamilyParameters, which maps category names to (parameter
                            // name, value) pairs used below.
                            Data.ObtainData(revit_doc);
                            Dictionary<string, Category> allCats = VelvaTro_Utils.Util.GetAllCategories(revit_doc);
                            List<ElementFilter> catFilters = new List<ElementFilter>();
                            // One category filter for each configured category name found in the
                            // document; names the document does not have are ignored.
                            foreach(var fp in Data.FamilyParameters) { 
                                if(allCats.ContainsKey(fp.Key)) { 
                                    ElementCategoryFilter catFilter = new ElementCategoryFilter((BuiltInCategory)allCats[fp.Key].Id.IntegerValue);
                                    catFilters.Add(catFilter);
                                }
                            }
                            LogicalOrFilter catFilter2 = new LogicalOrFilter(catFilters);
                            // Only instances of those categories are kept, not their types.
                            collector.WherePasses(catFilter2).WhereElementIsNotElementType();
                            var families = collector.ToElementIds();

                            TupleList.Clear();
                            ElementIds.Clear();
                            var elementsFetch = families;
                            // In a workshared model the user worksets and the elements are checked
                            // out first. Only the ids returned by CheckoutElements are processed,
                            // so elements that could not be checked out are left out.
                            if (revit_doc.IsWorkshared) { 
                                var worksets = new FilteredWorksetCollector(revit_doc);
                                worksets.OfKind(WorksetKind.UserWorkset);
                                var userWorksetIds = worksets.ToWorksetIds();
                                WorksharingUtils.CheckoutWorksets(revit_doc, userWorksetIds);
                                elementsFetch = WorksharingUtils.CheckoutElements(revit_doc, families);
                            }

                            foreach (ElementId elementId in elementsFetch) {
                                Element elmtCatElmt = revit_doc.GetElement(elementId);
                                ElementId typeId = elmtCatElmt.GetTypeId();
                                // Only elements that have a type element are processed.
                                if (revit_doc.GetElement(typeId) is ElementType elmtTypeElmt) { 
                                    // Hole für die Elemente der CatNames die Parameter
                                    foreach (var parameter in Data.FamilyParameters) {
                                        // Matches the element's category name with a configured
                                        // category; the break stops at the first match, so each
                                        // element gets the pairs of one category only.
                                        if (elmtCatElmt.Category.Name.Equals(parameter.Key)) {
                                            foreach(var param in parameter.Value) { 
                                                // Only parameters present on the element are queued;
                                                // configured names the element lacks are skipped.
                                                if(elmtCatElmt.ParametersMap.Contains(param.Item1.ToString())) {
                                                    Parameter elmtParamtrElmt = elmtCatElmt.ParametersMap[param.Item1.ToString()];
                                                    TupleList.Push(new Tuple<Element, Parameter, string>(elmtCatElmt, elmtParamtrElmt, param.Item2.ToString()));
                                                }
                                            }
                                            break;
                                        }
                                    }
                                    // Reassigned after each element, so after the loop it holds
                                    // the total number of queued writes, which also becomes the
                                    // progress bar maximum.
                                    StackCount = TupleList.Count;
                                    App.DialogParameterUpdateForm.ProgressBar.Value = 0d;
                                    App.DialogParameterUpdateForm.ProgressBar.Maximum = TupleList.Count;
                                }
                            }
                        } catch (System.Exception e) {
                            Trace.WriteLine($"[{System.DateTime.Now}]:{e.Message}");
                            Trace.Indent();
                            Trace.WriteLine(e.StackTrace);
                            Trace.Unindent();
                            Trace.Flush();
                            return;
                        }
                        // The next Execute call pops and writes the first queued parameter.
                        request.ReqId = RequestId.UpdateElementParameter;
                        this.Request.MakeXRequest(request);
                        DialogParameterUpdate.MyExEvent.Raise();
                        break;
                    }

                    // One step of an element update run: pops one queued write, applies it in its
                    // own transaction, updates progress and re-posts the request. When the stack
                    // is empty it shows the close text instead.
                    case RequestId.UpdateElementParameter:
                        try {
                            if (TupleList.Any()) {
                                Tuple<Element, Parameter, string> t = TupleList.Pop();
                                Document revit_doc = uiapp.ActiveUIDocument.Document;
                                Element element = t.Item1;
                                Parameter param = t.Item2;
                                ElementId typeId = element.GetTypeId();
                                ElementType type = revit_doc.GetElement(typeId) as ElementType;
                                // Writes only when the document is editable, the element is not in
                                // a group and the parameter is writable; otherwise the element id
                                // is recorded in ElementIds.
                                if (!revit_doc.IsReadOnly && element.GroupId == ElementId.InvalidElementId && !param.IsReadOnly) {

                                    using (Transaction transaction = new Transaction(revit_doc, "Update parameter")) {
                                        // Nothing is written when the transaction does not start.
                                        if (transaction.Start() == TransactionStatus.Started) {

                                            string medium = string.Empty;
                                            // For MEP curves, CAx_Trasse_Medium is set on every
                                            // write for that element. It takes the Comments type
                                            // parameter of the curve's piping system type, or "X"
                                            // when that is empty or the system is not a piping
                                            // system.
                                            if (element is MEPCurve mepCurve) {
                                                if (mepCurve.MEPSystem is MEPSystem mepSystem) {
                                                    if (revit_doc.GetElement(mepSystem.GetTypeId()) is PipingSystemType systemType) {
                                                        medium = systemType.get_Parameter(BuiltInParameter.ALL_MODEL_TYPE_COMMENTS).AsString();
                                                    }
                                                }
                                                Parameter mediumParam = mepCurve.LookupParameter("CAx_Trasse_Medium");
                                                if (mediumParam != null && !mediumParam.IsReadOnly) {
                                                    if (!string.IsNullOrEmpty(medium)) {
                                                        mediumParam.Set(medium);
                                                    } else {
                                                        mediumParam.Set("X");
                                                    }
                                                }
                                            }

                                            string strData = t.Item3; //data
                                            string strParam = param.Definition.Name;                    // parameter

                                            // Three parameter names are computed from the element.
                                            // All others are filled from the configured value.
                                            switch (strParam) {

                                                case "CAx_Trassenbezugsebene": // Parameter Name
                                                                               // Get the elements level element
                                                    {

                                                        // The element's level reference: the level's
                                                        // CAx_Bezugshöhenwert when it has a value, otherwise
                                                        // the display text of the element's level parameter.
                                                        // With no level parameter, nothing is written.
                                                        var elementLevel = element.get_Parameter(BuiltInParameter.SCHEDULE_LEVEL_PARAM);
                                                        var level = elementLevel == null ? null : revit_doc.GetElement(elementLevel.AsElementId()) as Level;
                                                        if (level != null && level.LookupParameter("CAx_Bezugshöhenwert") != null) {
                                                            var value = level.LookupParameter("CAx_Bezugshöhenwert");
                                                            if (value.HasValue) {
                                                                param.Set(value.AsString());
                                                            } else {
                                                                param.Set(elementLevel.AsValueString());
                                                            }
                                                        } else if (elementLevel != null) {
                                                            param.Set(elementLevel.AsValueString());
                                                        }
                                                    }
                                                    break;
                                                case "CAx_Ebenenhöhenwert":
                                                    {
                                                        // The level comes from the schedule level parameter,
                                                        // or from LevelId when the element has none. Its
                                                        // elevation is written in Revit's internal units
                                                        // (feet).
                                                        Parameter elemNameParam = element.get_Parameter(BuiltInParameter.SCHEDULE_LEVEL_PARAM);
                                                        var elemLevel = elemNameParam != null
                                                            ? revit_doc.GetElement(elemNameParam.AsElementId()) as Level
                                                            : revit_doc.GetElement(element.LevelId) as Level;
                                                        if (elemLevel != null) {
                                                            param.Set(elemLevel.Elevation);
                                                        }
                                                    }
                                                    break;
                                                case "CAx_Versatzhöhe_Bauteil":
                                                    {
                                                        // The element's elevation offset in internal units.
                                                        // Elements without that parameter get 0.
                                                        var elemOffset = element.get_Parameter(BuiltInParameter.INSTANCE_ELEVATION_PARAM);
                                                        double offset = elemOffset != null ? elemOffset.AsDouble() : 0;
                                                        param.Set(offset);
                                                    }
                                                    break;
                                                default:
                                                    // Other parameters are filled from the configured
                                                    // value only while they have no value, so existing
                                                    // values are never overwritten. Parsing uses the
                                                    // current culture, and text that does not parse
                                                    // throws, and the catch below skips this write.
                                                    switch (param.StorageType) {
                                                        case StorageType.Double:        //DataValue
                                                            param.AsDouble();
                                                            if (!param.HasValue) {
                                                                param.Set(double.Parse(strData));
                                                            }
                                                            break;
                                                        case StorageType.Integer:
                                                            if (!param.HasValue) {
                                                                param.Set(int.Parse(strData));
                                                            }
                                                            break;
                                                        case StorageType.String:
                                                            if (!param.HasValue) {
                                                                param.Set(strData);
                                                            }
                                                            break;
                                                        default:
                                                            break;
                                                    }
                                                    break;
                                            }
                                            transaction.Commit();
                                        }
                                    }
                                } else {
                                    // Skipped writes are collected here.
                                    ElementIds.Add(element.Id);
                                }

                                App.DialogParameterUpdateForm.ProgressBar.Value = (1 - (TupleList.Count / StackCount)) * 100;
                                // Same progress rule as for files. With 40 writes queued and 15
                                // left, 25 of 40 is shown.
                                var count = (StackCount - TupleList.Count);
                                App.DialogParameterUpdateForm.ProgressBar.Value = count;
                                App.DialogParameterUpdateForm.TextBox_InfoText.Text = string.Format(Resources.VelvaTro.MsgUpdate, count, StackCount);

                                this.Request.MakeXRequest(request);
                                DialogParameterUpdate.MyExEvent.Raise();
                            } else {
                                // Stack is empty: the run is over and the dialog shows the close
                                // text.
                                App.DialogParameterUpdateForm.TextBlock_exit.Text = Resources.VelvaTro.Close;
                            }

                        } catch (System.Exception e) {
                            Trace.WriteLine($"[{System.DateTime.Now}]:{e.Message}");
                            Trace.Indent();
                            Trace.WriteLine(e.StackTrace);
                            Trace.Unindent();
                            Trace.Flush();
                            // A failed write does not stop the run; the chain goes on while
                            // entries remain.
                            if (TupleList.Any()) {
                                this.Request.MakeXRequest(request);
                                DialogParameterUpdate.MyExEvent.Raise();
                            } else {
                                App.DialogParameterUpdateForm.TextBlock_exit.Text = Resources.VelvaTro.Close;
                            }
                        }
                        break;
                }
            }
            catch (System.Exception e) {
                //Log the error
                log.Error("Error: ", e);
            }
            return;
        }

        /// <summary>
        /// Copies each parameter named in request.ParameterNames from the source element onto every
        /// selected element that has a parameter of that name, choosing the getter and setter by
        /// storage type. Nothing is written unless BoolValue is true. Nothing happens when the
        /// selection is empty.
        /// </summary>
        private static void SetDataValues(UIApplication uiapp, ExchangeRequest request) {
            UIDocument uidocument = uiapp.ActiveUIDocument;
            Autodesk.Revit.ApplicationServices.Application applevit = uiapp.Application;
            Document doc = uidocument.Document;
            if (uidocument != null && uidocument.Selection != null) {
                ICollection<ElementId> selection = uidocument.Selection.GetElementIds();
                if (selection.Count == 0)
                    return;

                // The transactions of all writes are grouped, and Assimilate merges them into one
                // undo step.
                using (TransactionGroup tg = new TransactionGroup(doc)) {
                    tg.Start("transferParameter");
                    foreach (ElementId elementId in selection) {
                        Element elmtLvlElmt = doc.GetElement(elementId);
                        if (elmtLvlElmt != null) {    // Check weiteres Element gefunden
                                                    // Parameter der ausgewählte Konstruktionsebenen
                            foreach (string paramName in request.ParameterNames) {
                                Parameter pLevel = null;
                                if (elmtLvlElmt.ParametersMap.Contains(paramName)) {
                                    pLevel = elmtLvlElmt.ParametersMap[paramName];
                                    if (pLevel != null) { // Check Element hat Parameter
                                        try {
                                            // The source parameter is looked up by the same name.
                                            // A failure here or in the write is logged, and the
                                            // loop goes on with the next name.
                                            Parameter prmSource = doc.GetElement(m_sourceElmtId).ParametersMap[paramName];
                                            if (request.BoolValue) {
                                                using (Transaction t = new Transaction(doc,
                                                        "StoreParameterValues")) {
                                                    t.Start();

                                                    // Storage types other than the four handled here are
                                                    // left unchanged.
                                                    if (pLevel.StorageType == StorageType.Double)
                                                        pLevel.Set(prmSource.AsDouble());
                                                    else if (pLevel.StorageType == StorageType.ElementId)
                                                        pLevel.Set(prmSource.AsElementId());
                                                    else if (pLevel.StorageType == StorageType.Integer)
                                                        pLevel.Set(prmSource.AsInteger());
                                                    else if (pLevel.StorageType == StorageType.String)
                                                        pLevel.Set(prmSource.AsString());

                                                    t.Commit();
                                                }
                                            }
                                        } catch (System.Exception e) {
                                            //Log the error
                                            log.Error("Error: ", e);
                                        }
}
}
}
}
}

                    tg.Assimilate();
                }
            }
        }

        /// <summary>
        /// Makes the first selected element the copy source and returns the sorted names of its
        /// parameters that hold a value. It also passes them to the form. Returns null when nothing
        /// is selected or the element is not found.
        /// </summary>
        public static List<string> getDataValues(UIApplication uiapp, ExchangeRequest request = null) {
            UIDocument uidocument = uiapp.ActiveUIDocument;
            Autodesk.Revit.ApplicationServices.Application applevit = uiapp.Application;
            Document doc = uidocument.Document;
            if (uidocument != null && uidocument.Selection != null) {
                ICollection<ElementId> selection = uidocument.Selection.GetElementIds();
                if (selection.Count == 0)
                    return null;
                Element elmtLvlElmt = doc.GetElement(selection.First());
                if (elmtLvlElmt != null) {    // Check weiteres Element gefunden
                    m_sourceElmtId = elmtLvlElmt.Id;
                    List<string> parameterNames = new List<string>();

                    // Parameter der ausgewählte Konstruktionsebenen
                    foreach (Parameter param in elmtLvlElmt.ParametersMap) {
                        // Non-string parameters count when they have a value. String parameters
                        // count only when the text is not empty or whitespace, e.g. "  " is left
                        // out.
                        if (param.HasValue) {
                            if (param.StorageType == StorageType.String) {
                                if (param.AsString() != string.Empty &&
                                    !string.IsNullOrWhiteSpace(param.AsString())) {
                                    parameterNames.Add(param.Definition.Name);
                                }
                            }
                            else {
                                parameterNames.Add(param.Definition.Name);
                            }
                        }
                    }
                    parameterNames.Sort();
                    App.m_thisApp.MyForm.SetSourceParameter(parameterNames);

                    return parameterNames;
                }
            }
            return null;
        }

        

        /// <summary>
        /// Refills AllFamilyFiles with every .prb file under the folder and its subfolders, except
        /// names ending in a dot and exactly four digits. For example Pipe.0001.prb is skipped,
        /// while Pipe.prb and Pipe.12a4.prb are kept.
        /// </summary>
        private void SetAllFamilyFiles(string family_folder) {
            AllFamilyFiles.Clear();
            foreach (string file in Directory.EnumerateFiles(family_folder, "*.prb", SearchOption.AllDirectories)) {
                string[] segments = Path.GetFileNameWithoutExtension(file).Split('.');
                int number;
                if ((segments.Count() > 1 && segments.Last().Length == 4) && 
                    int.TryParse(segments.Last(), out number) &&
                    (String.Format("{0:0000}", number)).Equals(segments.Last())) {
                    continue;
                }
                AllFamilyFiles.Push(file);
            }
        }

        /// <summary>
        /// Adds the parameters listed in the XML file to a family document, each in its own
        /// transaction. Parameters the family already has are left alone. Returns false only when
        /// the document is not a family. An exception is logged and ends processing of the
        /// remaining entries, but the method still returns true.
        /// </summary>
        private bool UpdateParameters(UIApplication uiapp, string parameterXmlFile) {
            Document doc = m_familyDoc ?? uiapp.ActiveUIDocument.Document;
            if (!doc.IsFamilyDocument) {
                return false;
            }
            // The application's shared parameter file is changed for shared entries and restored
            // in the finally block.
            var prevSharedParametersFile = uiapp.Application.SharedParametersFilename;
            try {
                // Maps the display label of each parameter group to its enum value; when two
                // values share a label, the first one is kept.
                Dictionary<string, BuiltInParameterGroup> buildInParameterGroups = new Dictionary<string, BuiltInParameterGroup>();
                foreach (BuiltInParameterGroup value in Enum.GetValues(typeof(BuiltInParameterGroup))) {
                    string label = LabelUtils.GetLabelFor(value);
                    if (!buildInParameterGroups.ContainsKey(label)) {
                        buildInParameterGroups.Add(label, value);
                    }
                }
                // Maps enum names such as "Length" to ParameterType, so the XML type attribute
                // must use those names.
                Dictionary<string, ParameterType> paramTypesParameters = new Dictionary<string, ParameterType>();
                foreach (ParameterType value in Enum.GetValues(typeof(ParameterType))) {
                    if (!paramTypesParameters.ContainsKey(value.ToString())) {
                        paramTypesParameters.Add(value.ToString(), value);
                    }
                }

                FamilyManager familyManager = doc.FamilyManager;

                // Every FamilyParameterList element anywhere in the file. Its child nodes are the
                // parameter entries; comment or text nodes are skipped below.
                IEnumerable<XElement> doc2 = from item in XDocument.Load(parameterXmlFile).Descendants("FamilyParameterList")
                                             select item;

                IEnumerable<XNode> parameters = from item in doc2.Nodes()
                                                select item;

                foreach (XNode parameter in parameters) {
                    XElement element = parameter as XElement;
                    if (element != null) {
                        // Each entry needs the attributes type, groupName, value, name,
                        // isTypeParameter, isSharedParameter and isFormula. A missing one throws,
                        // and the catch at the end stops the rest of the file.
                        string paramType = element.Attribute("type").Value.ToString();
                        // Entries with an unknown type or group label are skipped without a
                        // message.
                        if (paramTypesParameters.ContainsKey(paramType)) {
                            ParameterType type = paramTypesParameters[paramType];
                            string groupName = element.Attribute("groupName").Value.ToString();
                            if (buildInParameterGroups.ContainsKey(groupName)) {
                                BuiltInParameterGroup group = buildInParameterGroups[groupName];
                                string paramData = element.Attribute("value").Value.ToString();
                                using (Transaction t = new Transaction(doc)) {
                                    t.Start("Transaction Name");
                                    string paramName = element.Attribute("name").Value.ToString();
                                    FamilyParameter param = familyManager.get_Parameter(paramName);
                                    // A name the family already has is skipped. Leaving the using
                                    // block disposes the transaction uncommitted, so nothing
                                    // changes.
                                    if (param != null) {
                                        continue;
                                    }
                                    // Only the exact text "false" makes an instance parameter;
                                    // "true", "False" or any other text gives a type parameter.
                                    bool isInstanceParam = element.Attribute("isTypeParameter").Value.ToString() == "false" ? true : false;
                                    bool isShared = element.Attribute("isSharedParameter").Value.ToString() == "true" ? true : false;
                                    if (isShared == true) {

                                        string file = element.Attribute("sharedParameterFile").Value.ToString();
                                        // When the listed file does not exist, a message is shown
                                        // and the shared parameter file currently set stays in
                                        // use.
                                        if (File.Exists(file)) {
                                            uiapp.Application.SharedParametersFilename = file;
                                        } else {
                                            VelvaTro_Utils.Util.ErrorMsg($"Datei existiert nicht: {file}");
                                        }
                                        // Without a readable shared parameter file the entry
                                        // throws, which ends processing of the file.
                                        DefinitionFile file2 = uiapp.Application.OpenSharedParameterFile();
                                        if (file2 == null) {
                                            throw new Exception("No SharedParameter File!");
                                        }

                                        // Get or create a parameter group
                                        DefinitionGroup paramGroup = null;

                                        // Find appropriate parameter group, if existing
                                        foreach (DefinitionGroup group2 in file2.Groups) {
                                            foreach (Definition def in group2.Definitions) {
                                                if (def.Name == paramName) {
                                                    paramGroup = group2;
                                                }
                                            }
                                        }

                                        // Create a new parameter group, if not exists yet
                                        if (paramGroup == null) {
                                            // Otherwise a group named after the groupName
                                            // attribute is created in the shared file.
                                            paramGroup = file2.Groups.Create(groupName);
                                        }

                                        // The definition is obtained from that group through the
                                        // helper and added to the family as a shared parameter.
                                        ExternalDefinition definition = VelvaTro.HelperParams.GetOrCreateSharedParamDefinition(paramGroup, type, paramName, true, Guid.Empty, true) as ExternalDefinition;
                                        param = doc.FamilyManager.AddParameter(
                                            definition,
                                            group,
                                            isInstanceParam);
                                    } else {
                                        param = doc.FamilyManager.AddParameter(
                                            paramName,
                                            group,
                                            type,
                                            isInstanceParam);
                                    }
                                    // With isFormula "true" the value is set as the parameter's
                                    // formula instead of a fixed value.
                                    if (element.Attribute("isFormula").Value.ToString() == "true") {
                                        familyManager.SetFormula(param, paramData);
                                    } else {
                                        switch (param.StorageType) {
                                            case StorageType.Double:
                                                // Doubles are parsed with the invariant culture, so
                                                // "0.5" works, and the number is stored in internal
                                                // units, e.g. 0.5 for a length means half a foot.
                                                // Integers are parsed with the current culture.
                                                familyManager.Set(param, double.Parse(paramData, System.Globalization.CultureInfo.InvariantCulture));
                                                break;
                                            case StorageType.Integer:
                                                familyManager.Set(param, int.Parse(paramData));
                                                break;
                                            case StorageType.String:
                                                familyManager.Set(param, paramData);
                                                break;
                                            default:
                                                break;
                                        }
                                    }
                                    t.Commit();
                                }
                            }
                        }
                    }
                }
            } catch (System.Exception e) {
                Trace.WriteLine($"[{System.DateTime.Now}]:{e.Message}");
                Trace.Indent();
                Trace.WriteLine(e.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            } finally {
                // Restores the shared parameter file that was set before, also after an error.
                uiapp.Application.SharedParametersFilename = prevSharedParametersFile;
            }
            //function end
            return true;
        }
    }
}
