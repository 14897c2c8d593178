/*
 * Builds in-memory indexes of the model's position numbers and opens the position-number dialog
 * for the current selection. Execute checks the license and hands over to Run. Run first calls
 * UpdateMainDict, which binds the plant and position-number shared parameters and rebuilds the
 * static dictionaries from the elements those parameters apply to. If that rebuild marks the plant
 * structure invalid, Run stops with Failed. Otherwise it fills App's two selection lists, shows
 * the form and enables a set of controls chosen from how many selected elements carry a position
 * number. The static dictionaries are shared state that every UpdateMainDict call clears before
 * refilling.
 */
namespace PositionNumbers
{
    using System;
    using System.Collections.Generic;
    using System.Configuration;
    using System.Diagnostics;
    using System.Linq;
    using Autodesk.Revit.Attributes;
    using Autodesk.Revit.DB;
    using Autodesk.Revit.UI;
    using VelvaTro;
    using PositionNumbers.Resources;
    using log4net;

    /// <summary>
    /// main CommandClass
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    public partial class ManagePosNumbers : IExternalCommand
    {
        #region logger

        private static readonly ILog log = LogManager.GetLogger(typeof(ManagePosNumbers));

        #endregion

        #region structs and types

        /// <summary>
        /// One record per element that has the position-number parameter, built in UpdateMainDict.
        /// The same instance goes into ReverseElementIdDict and into ElementIdsMainDict. Because
        /// this is a class, a change to PosNumber through one dictionary is seen through the other.
        /// All other properties are fixed at construction.
        /// </summary>
        public class ElementIdItem
        {
            public ElementIdItem(ElementId elId, string posNr, string plantName, string systemAbbrev, string systemName)
            {
                ElId = elId;
                PosNumber = posNr;
                PlantName = plantName;
                SystemAbbrev = systemAbbrev;
                SystemName = systemName;
            }

            public ElementId ElId { get; }

            public string PosNumber { get; set; }

            public string PlantName { get; }

            public string SystemAbbrev { get; }

            public string SystemName { get; }

        }

        /// <summary>
        /// Value type holding the three strings that identify a plant and its system. Copies made
        /// by assignment are independent of each other.
        /// </summary>
        public struct PlantData
        {
            /// a unique name for a plant (example: "ABCD")
            public string PlantName { get; set; }

            /// a four letter abbreviation (example: "STEM")
            public string SystemAbbrev { get; set; }

            /// the long name (example: "Steinzeugmanifold")
            public string SystemName { get; set; }
        }

        /// <summary>
        /// A main dictionary, containing position numbers and element ids  
        /// </summary>
        public static Dictionary<string, Dictionary<string, Dictionary<string, HashSet<ElementId>>>> PosNumbersDict { get; } = new Dictionary<string, Dictionary<string, Dictionary<string, HashSet<ElementId>>>>();

        /// <summary>
        /// A main dictionary, containing position numbers and element ids  
        /// </summary>
        public static Dictionary<string, Dictionary<string, Dictionary<string, HashSet<ElementIdItem>>>> ElementIdsMainDict { get; } = new Dictionary<string, Dictionary<string, Dictionary<string, HashSet<ElementIdItem>>>>();

        /// <summary>
        /// Maps every element that has the position-number parameter to its ElementIdItem, whether
        /// or not the element has a plant name. The nested dictionaries hold only elements that
        /// have a plant name.
        /// </summary>
        public static Dictionary<ElementId, ElementIdItem> ReverseElementIdDict { get; } = new Dictionary<ElementId, ElementIdItem>();

        /// <summary>
        /// Maps a system name to the set of plant names whose elements use it. For example, if
        /// "Supply 1" is used in plants "A1" and "B2", then ["Supply 1"] holds both names.
        /// </summary>
        public static Dictionary<string, HashSet<string>> ReverseSystemNameDict { get; } = new Dictionary<string, HashSet<string>>();

        public static List<IGrouping<string, Element>> PlantNameList { get; }
        /// <summary>
        /// This is a field, not a property, so callers can set single members in place, as in
        /// actPlantData.PlantName = value. With a property, that statement would only change a
        /// copy.
        /// </summary>
        public static PlantData actPlantData = new PlantData();
        /// <summary>
        /// The private setter restricts writes to this class. UpdateMainDict sets it, and Run reads
        /// it right after the rebuild to decide whether to go on.
        /// </summary>
        public static bool PlantStructureIsValid { get; private set; }

        #endregion

        #region methods

        /// <summary>
        /// Command starts here!
        /// </summary>
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            // The check runs before any model access. Without a valid license the command ends as
            // Cancelled, and no dictionaries are rebuilt and no dialog is shown.
            if (!DalroMex.Manager.Instance.IsValidLicense(false))
            {
                return Result.Cancelled;
            }

            // Run is kept separate so it can be reached within the assembly without passing
            // through the license check.
            return Run(commandData);
        }

        /// <summary>
        /// The command after the licence check.
        /// </summary>
        internal Result Run(ExternalCommandData commandData)
        {
            UIApplication uiapp = commandData.Application;
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;

            // Any exception from the rebuild, the selection scan or the form setup is written to
            // Trace and turns the result into Cancelled instead of reaching Revit.
            try
            {
                // initialize the main dictionary
                UpdateMainDict(uiapp);

                // Returns before the selection lists are cleared and before the form is shown, so
                // an invalid plant structure leaves App's lists as they were.
                if (!PlantStructureIsValid)
                {
                    return Result.Failed;
                }

                // clear elements in the two selection dictionaries
                App.SelectedPosElements.Clear();
                App.SelectedPlantElements.Clear();

                // The ids of the user's current selection. They are scanned twice: once for plant
                // data and once for position numbers.
                ICollection<ElementId> elIds = uidoc.Selection.GetElementIds();

                foreach (ElementId elId in elIds)
                {
                    Element element = doc.GetElement(elId);
                    // The null-conditional operator yields null when the element has no
                    // system-abbreviation parameter, so sysAbbrev may be null here.
                    string sysAbbrev = element.get_Parameter(BuiltInParameter.RBS_DUCT_PIPE_SYSTEM_ABBREVIATION_PARAM)?.AsString();
                    // Elements without the plant parameter are not recorded. An element that has
                    // the parameter but no value is recorded with an empty plant name.
                    Parameter plantPa = element.LookupParameter(VelvaTro.PlantParamName);
                    if (plantPa != null)
                    {
                        App.SelectedPlantElements.Add(new App.SelectedElement(plantPa.HasValue ? plantPa.AsString() : string.Empty, sysAbbrev, elId));
                    }
                }

                // show the dialog-form
                App.MyApp.ShowForm(commandData.Application);

                // in other views than 3D it is not useful to activate the tooltip-function in the dialog
                View3D view3d = doc.ActiveView as View3D;
                // The form already exists at this point because ShowForm ran just before, so its
                // controls can be changed. In a 3D view the tooltip box starts unchecked but stays
                // usable; in any other view it is disabled.
                if (view3d != null)
                {
                    App.MyForm.CheckBox_showTooltip.IsChecked = false;
                }
                else
                {
                    App.MyForm.CheckBox_showTooltip.IsEnabled = false;
                }

                // always disable all buttons first
                App.MyForm.disableFormControls();

                // set the available form-control elements depending on selected element-ids
                List<PosNumberDlgControls> aList = new List<PosNumberDlgControls>();
                // Selects one of three control sets. With nothing selected, the set includes
                // deleting position numbers. If exactly one selected duct or MEP-curve element
                // carries a position number, the same set is used. In every other case the set
                // offers creating position numbers in place of deleting them.
                int selNufEl = elIds.Count;    // the number of selected elements in current doc

                // no element selected
                if (selNufEl == 0)
                {
                    aList.Add(PosNumberDlgControls.Button_close);
                    aList.Add(PosNumberDlgControls.Button_changePlant);
                    aList.Add(PosNumberDlgControls.Button_deletePlant);
                    aList.Add(PosNumberDlgControls.Button_selectPlant);
                    aList.Add(PosNumberDlgControls.ComboBox_selectPlant);
                    aList.Add(PosNumberDlgControls.Button_posNrUpdate);
                    aList.Add(PosNumberDlgControls.Button_deletePosNumbers);
                    aList.Add(PosNumberDlgControls.DataGrid_posNumbers);
                }

                // one or more elements selected
                else
                {
                    // check if at least one of the selected elements contains a valid position number
                    ElementId posElId = null;
                    foreach (ElementId elId in elIds)
                    {
                        Element element = doc.GetElement(elId);
                        // Only MEP curves (ducts and pipes alike) and elements in the duct-system,
                        // duct, accessory, fitting or terminal categories are checked for a
                        // position number. Other selected elements cannot add to
                        // SelectedPosElements.
                        if (element is MEPCurve
                            || element.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctSystem
                            || element.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctCurves
                            || element.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctAccessory
                            || element.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctFitting
                            || element.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctTerminal)
                        {
                            Parameter paramPosNr = element.LookupParameter(VelvaTro.PosNrParamName);
                            // A parameter that exists but is empty counts as having no position
                            // number. For example, "" is skipped and "001" is kept.
                            if (paramPosNr != null && paramPosNr.HasValue && paramPosNr.AsString() != string.Empty)
                            {
                                string plNr = paramPosNr.AsString();
                                Parameter systemPa = element.LookupParameter(VelvaTro.ElementSystemName);
                                // Builds the text shown for the element: the position number, two
                                // spaces and the system name in brackets. For example, "001" in
                                // system "Supply 1" becomes "001  [Supply 1]".
                                plNr += "  [" + systemPa.AsString() + "]";
                                // Holds the id of the last element that matched. When the count
                                // below is exactly one, this is the only match.
                                posElId = elId;
                                // The system abbreviation slot is left null for these entries.
                                // Only SelectedPlantElements carries it.
                                App.SelectedPosElements.Add(new App.SelectedElement(plNr, null, elId));
                            }
                        }
                    }

                    // if one element has a valid position number
                    if (App.SelectedPosElements.Count == 1)
                    {
                        // posElId is set here because exactly one selected element holds a
                        // position number.
                        Element element = doc.GetElement(posElId);
                        // Sets the plant combo box to the element's plant, so the dialog opens on
                        // that plant. An empty or missing plant leaves the combo box unchanged.
                        Parameter ppa = element.LookupParameter(VelvaTro.PlantParamName);
                        if (ppa != null && ppa.HasValue && ppa.AsString() != string.Empty)
                        {
                            App.MyForm.ComboBox_selectPlant.SelectedValue = ppa.AsString();
                        }
                        // The parameter variable is reused to read the position number, which
                        // decides between the delete and create control sets.
                        ppa = element.LookupParameter(VelvaTro.PosNrParamName);
                        if (ppa != null && ppa.HasValue && ppa.AsString() != string.Empty)
                        {
                            // show position numbers
                            aList.Add(PosNumberDlgControls.Button_close);
                            aList.Add(PosNumberDlgControls.Button_changePlant);
                            aList.Add(PosNumberDlgControls.Button_deletePlant);
                            aList.Add(PosNumberDlgControls.Button_selectPlant);
                            aList.Add(PosNumberDlgControls.ComboBox_selectPlant);
                            aList.Add(PosNumberDlgControls.Button_posNrUpdate);
                            aList.Add(PosNumberDlgControls.Button_deletePosNumbers);
                            aList.Add(PosNumberDlgControls.DataGrid_posNumbers);
                        }
                        else
                        {
                            // allow UPDATE
                            aList.Add(PosNumberDlgControls.Button_close);
                            aList.Add(PosNumberDlgControls.Button_changePlant);
                            aList.Add(PosNumberDlgControls.Button_deletePlant);
                            aList.Add(PosNumberDlgControls.Button_selectPlant);
                            aList.Add(PosNumberDlgControls.ComboBox_selectPlant);
                            aList.Add(PosNumberDlgControls.Button_posNrUpdate);
                            aList.Add(PosNumberDlgControls.Button_createPosNumbers);
                            aList.Add(PosNumberDlgControls.DataGrid_posNumbers);
                        }
                    }
                    else
                    {
                        // allow UPDATE
                        aList.Add(PosNumberDlgControls.Button_close);
                        aList.Add(PosNumberDlgControls.Button_changePlant);
                        aList.Add(PosNumberDlgControls.Button_deletePlant);
                        aList.Add(PosNumberDlgControls.Button_selectPlant);
                        aList.Add(PosNumberDlgControls.ComboBox_selectPlant);
                        aList.Add(PosNumberDlgControls.Button_posNrUpdate);
                        aList.Add(PosNumberDlgControls.Button_createPosNumbers);
                        aList.Add(PosNumberDlgControls.DataGrid_posNumbers);
                    }
                }

                // Called after disableFormControls, so only the controls in aList end up enabled.
                App.MyForm.EnableFormControls(aList);
            }
            catch (Exception e)
            {
                System.Diagnostics.Trace.WriteLine(e.Message);
                System.Diagnostics.Trace.WriteLine(e.StackTrace);
                Trace.Flush();
                return Result.Cancelled;
            }

            return Result.Succeeded;
        }

        /// <summary>
        /// Initializes all dictionaries
        /// </summary>
        /// <param name="uiapp">The u i app.</param>
        public static void UpdateMainDict(UIApplication uiapp)
        {
            // Each rebuild uses the active document at the time of the call, so the dictionaries
            // describe the document that was active at the last call.
            Document doc = uiapp.ActiveUIDocument.Document;
            try
            {
                // reset all dictionaries
                PosNumbersDict.Clear();
                ReverseSystemNameDict.Clear();
                ElementIdsMainDict.Clear();
                ReverseElementIdDict.Clear();
                // Starts as valid and is set to false when no matching elements are found or building
                // the dictionaries fails; a failed parameter binding shows a message but leaves it true.
                PlantStructureIsValid = true;

                // Starts as eFailed, so a binding that never runs does not count as success.
                HelperParams.BindSharedParamResult bindResult =
                        HelperParams.BindSharedParamResult.eFailed;

                // initialize shared params
                using (TransactionGroup groupTrans = new TransactionGroup(doc))
                {
                    // The group wraps the binding transaction. Assimilate below merges it into a
                    // single undo entry named after the group.
                    groupTrans.Start("set shared parameter");

                    // The shared parameters are bound to these four duct categories. Binding
                    // decides which elements the applicability filter further down will return.
                    CategorySet categories = uiapp.Application.Create.NewCategorySet();
                    categories.Insert(Autodesk.Revit.DB.Category.GetCategory(doc, BuiltInCategory.OST_DuctCurves));
                    categories.Insert(Autodesk.Revit.DB.Category.GetCategory(doc, BuiltInCategory.OST_DuctAccessory));
                    categories.Insert(Autodesk.Revit.DB.Category.GetCategory(doc, BuiltInCategory.OST_DuctFitting));
                    categories.Insert(Autodesk.Revit.DB.Category.GetCategory(doc, BuiltInCategory.OST_DuctTerminal));

                    using (Transaction trans = new Transaction(doc))
                    {
                        // One transaction covers all bindings: four categories times two parameter
                        // names, so eight BindSharedParam calls.
                        trans.Start("setParameter");
                        // iterate over all categories
                        foreach (Category cat in categories)
                        {
                            // PostionNumber shared parameter must be available
                            List<string> sharedPaList = new List<string>();
                            sharedPaList.Add(VelvaTro.PlantParamName);
                            sharedPaList.Add(VelvaTro.PosNrParamName);
                            foreach (string paName in sharedPaList)
                            {
                                // The configuration file sits next to the assembly and is named
                                // after it with ".config" appended, for example
                                // "PositionNumbers.dll.config". It is opened again on each of the
                                // eight passes.
                                ExeConfigurationFileMap configMap = new ExeConfigurationFileMap() { ExeConfigFilename = typeof(App).Assembly.Location + ".config" };
                                // The "ProjectBoxParams" section is read as key/value settings,
                                // and "SharedParameterFile" gives the shared-parameter file to
                                // bind from.
                                AppSettingsSection paramSection = ConfigurationManager.OpenMappedExeConfiguration(configMap, ConfigurationUserLevel.None).GetSection("ProjectBoxParams") as AppSettingsSection;
                                string spFileName = paramSection.Settings["SharedParameterFile"].Value.ToString();
                                bindResult = HelperParams.BindSharedParam(doc, cat, paName, "Trassen",
                                    BuiltInParameterGroup.PG_GENERAL, ParameterType.Text, spFileName, true, true, true);
                                // Both "already bound" and "newly bound" count as success. Any
                                // other result shows a message but does not change
                                // PlantStructureIsValid, so the rebuild goes on.
                                if (bindResult != HelperParams.BindSharedParamResult.eAlreadyBound &&
                                    bindResult != HelperParams.BindSharedParamResult.eSuccessfullyBound)
                                {
                                    VelvaTro_Utils.Util.ErrorMsg("Revit ProjectBOX PositionNumbers", "beim Anlegen der Parameter ist ein Fehler aufgetreten");
                                }
                            }
                        }
                        trans.Commit();
                    }
                    // Assimilate merges the group's committed transaction into one undo entry.
                    groupTrans.Assimilate();
                }

                // Passes only elements to which the plant shared parameter applies, meaning
                // elements of categories bound to it. Because of this filter, the plant lookup in
                // the loop below finds the parameter.
                ElementParameterFilter paramFilter = new ElementParameterFilter(new SharedParameterApplicableRule(VelvaTro.PlantParamName));

                // get all elements which can contain position-numbers
                using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                {
                    // Element types are excluded, so only placed instances are indexed.
                    IEnumerable<Element> elements = collector?.WhereElementIsNotElementType().WherePasses(paramFilter);

                    // the project does not contain any mep-elements
                    if (elements == null || !elements.Any())
                    {
                        // An empty result leaves all four dictionaries empty and marks the
                        // structure invalid, so Run returns Failed.
                        VelvaTro_Utils.Util.ErrorMsg("Revit ProjectBOX PositionNumbers", "Das Projekt enthält keine MEP-Elemente.");
                        PlantStructureIsValid = false;
                        return;
                    }

                    // create an abbreviation, if mep element does not contain one
                    using (TransactionGroup groupTrans = new TransactionGroup(doc))
                    {
                        // Any transactions started by createAbbreviationFromName inside the loop
                        // are merged by Assimilate into one undo entry.
                        groupTrans.Start("set DUCT_PIPE_SYSTEM_ABBREVIATION");
                        foreach (Element element in elements)
                        {
                            // An exception from any of these reads ends the rebuild through the
                            // catch below, which marks the structure invalid and leaves the
                            // dictionaries partly filled.
                            string elPlantName = element.LookupParameter(VelvaTro.PlantParamName).AsString();
                            string elSysAbbrev = element.get_Parameter(BuiltInParameter.RBS_DUCT_PIPE_SYSTEM_ABBREVIATION_PARAM).AsString();
                            string elSysName = element.get_Parameter(BuiltInParameter.RBS_SYSTEM_NAME_PARAM).AsString();

                            // Elements without a system name are skipped completely: they appear
                            // in no dictionary, not even the reverse element lookup.
                            if (elSysName == null || elSysName == string.Empty)
                            {
                                continue;
                            }

                            if (elSysAbbrev == null || elSysAbbrev == string.Empty)
                            {
                                // The abbreviation is created on the element and read back, so
                                // the keys built below for this element use it, or an empty
                                // abbreviation if none was set.
                                createAbbreviationFromName(doc, element, elSysName);
                                // The coalescing keeps the abbreviation from being null. Null
                                // cannot be a Dictionary key, so null would make the nested
                                // lookups below throw.
                                elSysAbbrev = element.get_Parameter(BuiltInParameter.RBS_DUCT_PIPE_SYSTEM_ABBREVIATION_PARAM).AsString() ?? string.Empty;
                            }

                            ElementIdItem ediRev = null;
                            Parameter paramPosNr = element.LookupParameter(VelvaTro.PosNrParamName);
                            if (paramPosNr != null)
                            {
                                if (paramPosNr.HasValue)
                                {
                                    ediRev = new ElementIdItem(element.Id, paramPosNr.AsString(), elPlantName, elSysAbbrev, elSysName);
                                }
                                else
                                {
                                    ediRev = new ElementIdItem(element.Id, paramPosNr.AsString(), elPlantName, elSysAbbrev, elSysName);
                                }
                                // Add throws on a duplicate key. The dictionary is cleared at the
                                // start of each rebuild and each element id is visited once, so no
                                // key repeats.
                                ReverseElementIdDict.Add(element.Id, ediRev);
                            }

                            // Nested entries need both a plant name and the position-number
                            // parameter. An element that has the parameter but no plant is found
                            // only through ReverseElementIdDict.
                            if (elPlantName != null && elPlantName != string.Empty && paramPosNr != null)
                            {
                                // create as much as needed objects in dictionary beforehand 
                                if (!PosNumbersDict.ContainsKey(elPlantName))
                                {
                                    // The outer levels are created on first use, so later indexing
                                    // by plant and abbreviation never finds a missing key.
                                    PosNumbersDict.Add(elPlantName, new Dictionary<string, Dictionary<string, HashSet<ElementId>>>());
                                }
                                if (!ElementIdsMainDict.ContainsKey(elPlantName))
                                {
                                    ElementIdsMainDict.Add(elPlantName, new Dictionary<string, Dictionary<string, HashSet<ElementIdItem>>>());
                                }
                                if (!PosNumbersDict[elPlantName].ContainsKey(elSysAbbrev))
                                {
                                    PosNumbersDict[elPlantName].Add(elSysAbbrev, new Dictionary<string, HashSet<ElementId>>());
                                }
                                if (!ElementIdsMainDict[elPlantName].ContainsKey(elSysAbbrev))
                                {
                                    ElementIdsMainDict[elPlantName].Add(elSysAbbrev, new Dictionary<string, HashSet<ElementIdItem>>());
                                }


                                if (elSysName != null && elSysName != string.Empty)
                                {
                                    // Elements are grouped per plant, abbreviation and system
                                    // name. For example, plant "A1", abbreviation "SUP" and system
                                    // "Supply 1" give ElementIdsMainDict["A1"]["SUP"]["Supply 1"].
                                    if (!ElementIdsMainDict[elPlantName][elSysAbbrev].ContainsKey(elSysName))
                                    {
                                        ElementIdsMainDict[elPlantName][elSysAbbrev].Add(elSysName, new HashSet<ElementIdItem>());
                                    }
                                    ElementIdsMainDict[elPlantName][elSysAbbrev][elSysName].Add(ediRev);

                                    if (!ReverseSystemNameDict.ContainsKey(elSysName))
                                    {
                                        ReverseSystemNameDict.Add(elSysName, new HashSet<string>());
                                    }

                                    // HashSet.Add ignores duplicates, so a plant is listed once
                                    // per system name however many of its elements share that
                                    // system.
                                    ReverseSystemNameDict[elSysName].Add(elPlantName);
                                    // Only elements whose position number has a value enter
                                    // PosNumbersDict. Elements without a value still appear in
                                    // ElementIdsMainDict, so the two can differ for the same plant
                                    // and abbreviation.
                                    if (paramPosNr.HasValue)
                                    {
                                        if (!PosNumbersDict[elPlantName][elSysAbbrev].ContainsKey(paramPosNr.AsString()))
                                        {
                                            PosNumbersDict[elPlantName][elSysAbbrev].Add(paramPosNr.AsString(), new HashSet<ElementId>());
                                        }

                                        // Elements sharing a position number collect in one set.
                                        // For example, two elements of plant "A1", abbreviation
                                        // "SUP" and number "001" both end up in
                                        // PosNumbersDict["A1"]["SUP"]["001"].
                                        PosNumbersDict[elPlantName][elSysAbbrev][paramPosNr.AsString()].Add(element.Id);
                                    }
                                }
                            }
                        }
                        groupTrans.Assimilate();
                    }
                }
            }
            catch (Exception e)
            {
                System.Diagnostics.Trace.WriteLine(e.Message);
                System.Diagnostics.Trace.WriteLine(e.StackTrace);
                Trace.Flush();
                // Any exception during binding or indexing marks the structure invalid, so Run
                // stops with Failed instead of showing the dialog.
                PlantStructureIsValid = false;
            }
        }

        #endregion
    }

}
