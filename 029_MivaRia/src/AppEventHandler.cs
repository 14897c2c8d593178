/*
 * Handles Revit application events to keep the add-in's opening settings in step with the active
 * project. When a view is activated, the project's GUID is read from the document and used to load
 * that project's saved opening parameters from a configuration database into the shared static
 * Data settings. When a project file is opened, instances in three categories get their stored
 * element id lists moved from deprecated extensible-storage schemas to the current one, and then
 * an id reference list is created for the project GUID; a newly created project only gets the
 * reference list. When a project closes, its GUID entry is removed from App.IdReference and the
 * current Data settings are written to the current user's registry.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using log4net;
using Microsoft.Win32;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;


namespace MivaRia
{
    /// <summary>
    /// event handler.
    /// </summary>
    public class AppEventHandler
    {
        // define logger
        private static readonly ILog logger = LogManager.GetLogger(typeof(AppEventHandler));

        /// <summary>
        /// 0.3048 is the number of meters in one foot, so a length in feet times this value gives
        /// meters, e.g. 10 ft × 0.3048 = 3.048 m.
        /// </summary>
        private const double METERS_IN_FEET = 0.3048;


        /*********** AppEvent_ViewActivated_Handler *******************/

        /// <summary>
        /// The function to handle the postViewActivated event
        /// to load All Data after the document is opened.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public static void AppEvent_ViewActivated_Handler(object sender, EventArgs args)
        {
            // Any failure is caught and written to trace output, including the null reference
            // raised when args is not a ViewActivatedEventArgs, so the event does not throw back
            // into Revit.
            try
            {
                // document that send this Event
                Document doc = (args as ViewActivatedEventArgs).Document;
                // All four handlers use this same storage name, so each of them reads the same
                // per-project GUID.
                var docGuidString = "GUID_project_identifier";
                var docGuid = Guid.Empty;
                // get Guid for the referencing the valid data
                DalroMex.NamedGuidStorage.Get(doc, docGuidString, out docGuid, true);
                // when document from te current Revit opens then view opening data
                Data.ObtainData(doc);

                // A new helper is created on each view activation, from the App instance and the
                // configuration database path.
                var db = new VelvaTro.DatabaseHelper(App.thisApp, App.ConfigDBFilePath);
                // Rows are matched on the project GUID in its default hyphenated string form,
                // placed inside the quotes.
                var magicOpening = db.GetItemData("SELECT * FROM MagicOpeningParameter WHERE projectGuid = '"+ docGuid + "'");
                // When no row is stored for this project, Data keeps the values it already holds.
                if (magicOpening != null && magicOpening.Any()) 
                { 
                    // If several rows share the GUID, only the first one is used; its properties
                    // are resolved at runtime because the row is dynamic.
                    dynamic item = magicOpening.First();
                    // Each family name is assigned and then handed to its Choose method; the
                    // straight-wall, curved-wall and DD variants follow the same pair pattern.
                    Data.OpeningsFamilyName_WD_straightWall = item.OpeningsFamilyName_WD_straightWall;
                    Data.ChooseOpeningFamily_WD_straightWall(Data.OpeningsFamilyName_WD_straightWall);
                    Data.OpeningsFamilyName_WD_curvedWall = item.OpeningsFamilyName_WD_curvedWall;
                    Data.ChooseOpeningFamily_WD_curvedWall(Data.OpeningsFamilyName_WD_curvedWall);
                    Data.OpeningsFamilyName_DD = item.OpeningsFamilyName_DD;
                    Data.ChooseOpeningFamily_DD(Data.OpeningsFamilyName_DD);

                    // Symbol names are applied only after all three family names, in the same
                    // assign-then-choose pattern.
                    Data.OpeningsFamilySymbolName_WD_straightWall = item.OpeningsFamilySymbolName_WD_straightWall;
                    Data.ChooseOpeningFamilySymbol_WD_straightWall(Data.OpeningsFamilySymbolName_WD_straightWall);
                    Data.OpeningsFamilySymbolName_WD_curvedWall = item.OpeningsFamilySymbolName_WD_curvedWall;
                    Data.ChooseOpeningFamilySymbol_WD_curvedWall(Data.OpeningsFamilySymbolName_WD_curvedWall);
                    Data.OpeningsFamilySymbolName_DD = item.OpeningsFamilySymbolName_DD;
                    Data.ChooseOpeningFamilySymbol_DD(Data.OpeningsFamilySymbolName_DD);

                    Data.OpeningCommonType = item.OpeningCommonType;
                    // The stored value is cast to the Data.OpeningType enum.
                    Data.OpeningSelectionType = (Data.OpeningType)item.OpeningSelectionType;
                    Data.Autoupdate = item.Autoupdate;

                    // Offsets, level names and height are copied from the row as they are, with no
                    // unit conversion.
                    Data.OpeningOffsetX_WD = item.OpeningOffsetX_WD;
                    Data.OpeningOffsetY_WD = item.OpeningOffsetY_WD;

                    Data.OpeningOffsetX_DD = item.OpeningOffsetX_DD;
                    Data.OpeningOffsetY_DD = item.OpeningOffsetY_DD;

                    Data.LinkedWalls = item.LinkedWalls;
                    Data.GroundPlanWall = item.GroundPlanWall;

                    Data.Between2Levels = item.Between2Levels;

                    Data.StartLevelNameWD = item.StartLevelNameWD;
                    Data.StopLevelNameWD = item.StopLevelNameWD;

                    Data.StartLevelNameDD = item.StartLevelNameDD;
                    Data.StopLevelNameDD = item.StopLevelNameDD;

                    Data.LevelAndHeight = item.LevelAndHeight;
                    Data.OpeningHeight = item.OpeningHeight;
                }
            }

            catch (System.Exception ex)
            {
                // Only the message and stack trace are kept; the handler then returns with Data
                // left as far as it got.
                System.Diagnostics.Trace.WriteLine(ex.Message);
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
        }


        /*********** AppEvent_DocumentOpened_Handler *******************/

        /// <summary>
        /// The function to handle the DocumentOpened event
        /// to load All Data after the document is opened.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public static void AppEvent_DocumentOpened_Handler(object sender, EventArgs args)
        {
            // The direct cast gives null only when args itself is null, a case the check below
            // handles.
            var eventArgs = (RevitAPIPostDocEventArgs)args;

            // log4net is configured from the add-in's log configuration file each time a document
            // opens, before any other work.
            log4net.Config.XmlConfigurator.Configure((new FileInfo(App.LogConfigFilePath)));

            if (eventArgs != null)
            {
                try
                {
                    Document doc = eventArgs.Document;

                    // Path.GetExtension returns an empty string for a path without an extension,
                    // such as the empty path of an unsaved document, so those documents return
                    // here along with family files.
                    string extention = System.IO.Path.GetExtension(doc.PathName);
                    // ckeck that this is a revit project and not a revit family
                    if (!extention.Equals(".rvt", StringComparison.OrdinalIgnoreCase))
                    {
                        return;
                    }

                    var docGuidString = "GUID_project_identifier";
                    var docGuid = Guid.Empty;
                    // get Guid for the referencing the valid data
                    DalroMex.NamedGuidStorage.Get(doc, docGuidString, out docGuid, true);
                    // when document from te current Revit opens then view opening data
                    Data.ObtainData(doc);

                    // Collects element instances, not types, in the curtain system, generic model
                    // and plumbing fixture categories; these are the elements checked for stored
                    // id lists.
                    FilteredElementCollector collector = new FilteredElementCollector(doc);
                    collector.WhereElementIsNotElementType();

                    LogicalOrFilter filter1 = new LogicalOrFilter(new List<ElementFilter>()
                    {
                        new ElementCategoryFilter(BuiltInCategory.OST_CurtaSystem),
                        new ElementCategoryFilter(BuiltInCategory.OST_GenericModel),
                        new ElementCategoryFilter(BuiltInCategory.OST_PlumbingFixtures)
                    });
                    collector.WherePasses(filter1);

                    // ToElements builds the list of matches before the filter and collector are
                    // disposed, so the loop below reads only that list.
                    var schema = ElementSchemaHelper.GetElementSchema();
                    var el = collector.ToElements();
                    filter1.Dispose();
                    collector.Dispose();

                    // find elementIdList with new SchemaGuid
                    // find elementIdList with deprecated SchemaGuids
                    // replace elementIdList with new SchemaGuid

                    foreach (var e in el)
                    {
                        var entity = e.GetEntity(schema);
                        // No entity under the current schema means the element was never migrated.
                        // Each deprecated schema id is then tried in order, and the loop stops at
                        // the first one registered in this session under which the element holds
                        // data.
                        if (entity.SchemaGUID == Guid.Empty || !entity.IsValid())
                        {
                            // previousSchema ends as the last schema looked up. For example, with
                            // old ids A and B, where A is not registered and B holds data, it ends
                            // as B, and B's entity is the one deleted below.
                            Schema previousSchema = schema;
                            foreach (Guid schemaGuid in ElementSchemaHelper.OldSchemaIds)
                            {
                                previousSchema = Schema.Lookup(schemaGuid);
                                if (previousSchema != null)
                                {
                                    entity = e.GetEntity(previousSchema);
                                    if (entity.SchemaGUID != Guid.Empty && entity.IsValid())
                                        break;
                                }
                            }

                            // Skips elements that have no data under the current schema or under
                            // any registered old schema.
                            if (entity.SchemaGUID == Guid.Empty || !entity.IsValid())
                                continue;

                            // The list is read by field name from the old entity and then written,
                            // under the same field name, into a new entity of the current schema.
                            IList<ElementId> elementIdList = entity.Get<IList<ElementId>>("ElementIdList");
                            if (elementIdList == null)
                                continue;

                            // Both the new entity and the write below belong to the branch for
                            // elements with no valid entity under the current schema, so elements
                            // that already have one are left untouched.
                            entity = new Entity(schema);
                            entity.Set<IList<ElementId>>("ElementIdList", elementIdList);

                            // Each element gets its own transaction, so elements migrated before a
                            // failure stay committed; the exception then goes to the outer catch,
                            // which ends the loop and skips the reference list.
                            using (Transaction trans = new Transaction(doc, "Set Entity"))
                            {
                                trans.Start();
                                // The old entity is deleted before the new one is set, so the
                                // element ends up holding data only under the current schema.
                                e.DeleteEntity(previousSchema);
                                e.SetEntity(entity);
                                trans.Commit();
                            }
                        }
                    }
                    // Runs once every collected element has been checked, using the project GUID
                    // read above.
                    OpeningUtil.CreateIdReferenceList(doc, docGuid);
                }
                catch (System.Exception ex)
                {
                    System.Diagnostics.Trace.WriteLine(ex.Message);
                    System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                    System.Diagnostics.Trace.Flush();
                }
            }
        }

        /*********** AppEvent_DocumentCreated_Handler *******************/

        /// <summary>
        /// Only for new projects
        /// The function to handle the DocumentCreated event
        /// to load All Data after the document is created.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public static void AppEvent_DocumentCreated_Handler(object sender, EventArgs args)
        {
            // As in the opened handler, a null args is the only case in which this cast yields
            // null.
            var eventArgs = (RevitAPIPostDocEventArgs)args;

            log4net.Config.XmlConfigurator.Configure((new FileInfo(App.LogConfigFilePath)));

            if (eventArgs != null)
            {
                try
                {
                    Document doc = eventArgs.Document;  // project document

                    // Family documents are skipped. Unlike the opened handler, this one makes no
                    // file extension check.
                    if (!doc.IsFamilyDocument)
                    {
                        var docGuid = Guid.Empty;
                        // Speicherung der Project Id für die spätere Zuordung der projektspezifischen Openings Parameter
                        DalroMex.NamedGuidStorage.Get(doc, "GUID_project_identifier", out docGuid, true);

                        // Builds the same category collector as the opened handler.
                        FilteredElementCollector collector = new FilteredElementCollector(doc);
                        collector.WhereElementIsNotElementType();
                        LogicalOrFilter filter1 = new LogicalOrFilter(new List<ElementFilter>()
                        {
                            new ElementCategoryFilter(BuiltInCategory.OST_CurtaSystem),
                            new ElementCategoryFilter(BuiltInCategory.OST_GenericModel),
                            new ElementCategoryFilter(BuiltInCategory.OST_PlumbingFixtures)
                        });
                        collector.WherePasses(filter1);

                        var schema = ElementSchemaHelper.GetElementSchema();
                        var el = collector.ToElements();

                        filter1.Dispose();
                        collector.Dispose();

                        // No schema migration runs before this call, unlike in the opened handler.
                        OpeningUtil.CreateIdReferenceList(doc, docGuid);
                        
                    }
                }
                catch (System.Exception ex)
                {
                    System.Diagnostics.Trace.WriteLine(ex.Message);
                    System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                    System.Diagnostics.Trace.Flush();
                }
            }
        }



        /*********** AppEvent_DocumentClosing_Handler *******************/

        /// <summary>
        /// The function to handle the DocumentClosing event
        /// to store All Data before Revit started new only if no document is open then save the global data
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public static void AppEvent_DocumentClosing_Handler(object sender, EventArgs args)
        {
            // get access to event args
            try
            {
                // If args is some other event type, the cast throws and the outer catch traces the
                // exception.
                DocumentClosingEventArgs eventArgs = (DocumentClosingEventArgs)args;
                if (eventArgs != null)
                {
                    // get document
                    Document doc = (eventArgs as DocumentClosingEventArgs).Document;

                    // check to ensure saving a project
                    if (doc.PathName == string.Empty) return;

                    // Only project documents update the registry; family documents are skipped.
                    if (!doc.IsFamilyDocument)
                    {
                        var docGuidString = "GUID_project_identifier";
                        var docGuid = Guid.Empty;
                        // Speicherung der Project Id für die spätere Zuordung der projektspezifischen Openings Parameter
                        DalroMex.NamedGuidStorage.Get(doc, docGuidString, out docGuid, true);
                        // The GUID entry is removed before the registry write starts, so a failure
                        // there cannot leave the entry in place.
                        App.IdReference.Remove(docGuid);
                        
                        try
                        {
                            // The read-only OpenSubKey is only an existence test. The key is
                            // reopened for writing with CreateSubKey only if it already exists;
                            // otherwise subkey is null and nothing is written.
                            using (RegistryKey parameterKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\" + "RALDERIO\\REVIT\\2019\\Openings" + "\\Parameter"))
                            using (RegistryKey subkey = parameterKey != null ? Registry.CurrentUser.CreateSubKey("SOFTWARE\\" + "RALDERIO\\REVIT\\2019\\Openings" + "\\Parameter") : null)
                            if (subkey != null)
                            {

                                // The decimal symbol is written only when Data holds a document.
                                if (Data.Doc != null)
                                {
                                    subkey.SetValue("decimalSymbolType", Data.Doc.GetUnits().DecimalSymbol.ToString());
                                }

                                // The selection type is stored as a DWORD: 0 for RevitOpening and
                                // 1 for any other value.
                                subkey.SetValue("openingSelectionType", Data.OpeningSelectionType.Equals(Data.OpeningType.RevitOpening) ? 0 : 1, RegistryValueKind.DWord);
                                subkey.SetValue("openingCommonType", Data.OpeningCommonType, RegistryValueKind.DWord);
                                // Each boolean setting is stored as a DWORD, 1 for true and 0 for
                                // false.
                                subkey.SetValue("autoupdate", Data.Autoupdate ? 1 : 0, RegistryValueKind.DWord);

                                // Names are read from the chosen family and symbol objects. If one
                                // of them is null, the exception ends the remaining writes and the
                                // values already written are kept.
                                subkey.SetValue("openingsFamilyName_WD_straightWall", Data.OpeningsFamily_WD_straightWall.Name.ToString());
                                subkey.SetValue("openingsFamilySymbolName_WD_straightWall", Data.OpeningsFamilySymbol_WD_straightWall.Name.ToString());

                                subkey.SetValue("openingsFamilyName_WD_curvedWall", Data.OpeningsFamily_WD_curvedWall.Name.ToString());
                                subkey.SetValue("openingsFamilySymbolName_WD_curvedWall", Data.OpeningsFamilySymbol_WD_curvedWall.Name.ToString());

                                // Offsets and level names are stored as strings through ToString.
                                subkey.SetValue("openingOffsetX_WD", Data.OpeningOffsetX_WD.ToString());
                                subkey.SetValue("openingOffsetY_WD", Data.OpeningOffsetY_WD.ToString());

                                subkey.SetValue("startLevelNameWD", Data.StartLevelNameWD.ToString());
                                subkey.SetValue("stopLevelNameWD", Data.StopLevelNameWD.ToString());

                                subkey.SetValue("openingsFamilyName_DD", Data.OpeningsFamily_DD.Name.ToString());
                                subkey.SetValue("openingsFamilySymbolName_DD", Data.OpeningsFamilySymbol_DD.Name.ToString());

                                subkey.SetValue("openingOffsetX_DD", Data.OpeningOffsetX_DD.ToString());
                                subkey.SetValue("openingOffsetY_DD", Data.OpeningOffsetY_DD.ToString());

                                subkey.SetValue("startLevelNameDD", Data.StartLevelNameDD.ToString());
                                subkey.SetValue("stopLevelNameDD", Data.StopLevelNameDD.ToString());

                                subkey.SetValue("linkedWalls", Data.LinkedWalls ? 1 : 0, RegistryValueKind.DWord);
                                subkey.SetValue("groundPlanWall", Data.GroundPlanWall ? 1 : 0, RegistryValueKind.DWord);
                                subkey.SetValue("between2Levels", Data.Between2Levels ? 1 : 0, RegistryValueKind.DWord);
                                // No value kind is given here, so the registry type follows the
                                // runtime type of the value: an Int32 becomes a DWORD, and most
                                // other types are written as strings.
                                subkey.SetValue("groundPlanSelectionType", Data.GroundPlanSelectionType);

                                subkey.SetValue("levelAndHeight", Data.LevelAndHeight ? 1 : 0, RegistryValueKind.DWord);
                                // The height is stored as a string, the same way the offsets are.
                                subkey.SetValue("openingHeight", Data.OpeningHeight.ToString());
                                
                            }
                        }
                        catch (System.Exception)
                        {
                            
                        }


                    }
                }
            }
            catch (System.Exception ex)
            {
                // Catches failures outside the registry block, such as the cast or the GUID
                // lookup.
                System.Diagnostics.Trace.WriteLine(ex.Message);
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
        }
    }
}
