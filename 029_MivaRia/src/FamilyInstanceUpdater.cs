/*
 * Keeps configured parameters of Revit family instances in step with their level and offset, and
 * keeps openings in step with the elements listed for them in the shared App.IdReference table.
 * Execute first loads settings through Data.ObtainData and stops if that fails. It then reads the
 * project GUID that selects this project's table and handles added, deleted and modified ids in
 * that order. Added instances, and modified instances not keyed in the table, get their category's
 * parameters from Data.FamilyParameters, either derived or filled with a value. With
 * Data.Autoupdate set, deletions prune the table or rebuild the affected openings, and
 * modifications recalculate openings through App.RecalcOpening.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

using log4net;
using log4net.Config;

using Autodesk.Revit.DB;

using VelvaTro_Utils;
using DalroMex;

using System.Diagnostics;
using Autodesk.Revit.DB.ExtensibleStorage;

using BuiltInCategory = Autodesk.Revit.DB.BuiltInCategory;

namespace MivaRia
{
    /// <summary>
    /// Revit calls Execute inside the transaction that made the change, so every parameter set and
    /// deletion here becomes part of that same change.
    /// </summary>
    public class FamilyInstanceUpdater : IUpdater
    {
        /// <summary>
        /// One logger serves the whole type; its output settings are reloaded from
        /// App.LogConfigFilePath on each Execute that gets past the settings check.
        /// </summary>
        private static readonly ILog logger = LogManager.GetLogger(typeof(FamilyInstanceUpdater));

        /// <summary>
        /// Static, so each new FamilyInstanceUpdater replaces the ids that every instance reports.
        /// </summary>
        private static AddInId m_appId;
        private static UpdaterId m_updaterId;

        public FamilyInstanceUpdater(AddInId id)
        {
            m_appId = id;
            // Revit identifies the updater by this add-in id and GUID pair, so a different GUID
            // makes it a different updater.
            m_updaterId = new UpdaterId(m_appId, new Guid("14608D9B-BB5F-4874-ACF3-8EB14E83EE7C"));
        }

        // Updater execution
        public void Execute(UpdaterData uData)
        {
            // Every element lookup and deletion below goes through this document.
            Document document = uData.GetDocument();

            // When Data.ObtainData fails nothing is done, and log4net is not reconfigured either.
            if (!Data.ObtainData(document)) return;

            // Starts as Guid.Empty and becomes whatever NamedGuidStorage.Get writes to the out
            // parameter; it selects this project's table in App.IdReference for the deleted and
            // modified passes.
            Guid projectGuid = Guid.Empty;
            const string projectGuidKey = "GUID_project_identifier";
            NamedGuidStorage.Get(document, projectGuidKey, out projectGuid, false);

            // Create a file info object pointing to the log config file
            XmlConfigurator.Configure(new FileInfo(App.LogConfigFilePath));

            // The three id sets are fetched once up front and handled in the order added, deleted,
            // modified.
            ICollection<ElementId> addedElementIds = uData.GetAddedElementIds();
            ICollection<ElementId> deletedElementIds = uData.GetDeletedElementIds();
            ICollection<ElementId> modifiedElementIds = uData.GetModifiedElementIds();

            // Process parameter transmission
            foreach (ElementId addedElemId in addedElementIds)
            {
                // Any exception skips only the rest of this element; the remaining added, deleted
                // and modified ids are still processed.
                try
                {
                    // Ids of elements that are not family instances give null and are skipped.
                    FamilyInstance updatedElement = document.GetElement(addedElemId) as FamilyInstance;
                    if (updatedElement != null)
                    {
                        // ReSharper disable once CanBeReplacedWithTryCastAndCheckForNull
                        if (Data.FamilyParameters.ContainsKey(updatedElement.Category.Name)
                            && Data.FamilyParameters[updatedElement.Category.Name] != null)
                        {
                            // Data.FamilyParameters maps a category name to entries whose Item1
                            // names an instance parameter and Item2 holds a value as text; an
                            // instance whose category has no entry, or a null entry, is left
                            // unchanged.
                            foreach (var itemPara in Data.FamilyParameters[updatedElement.Category.Name])
                            {
                                // Lookup is by name, so an entry naming a parameter the family
                                // lacks gives null and is passed over.
                                Parameter targetPara = updatedElement.LookupParameter(itemPara.Item1);

                                string parameterName;
                                if (targetPara != null)
                                {
                                    parameterName = targetPara.Definition.Name;
                                    // The three named cases derive their value from the instance's
                                    // level or offset; any other parameter takes the configured
                                    // Item2 text.
                                    switch (parameterName)
                                    {
                                        // The value comes from the instance's level: the level's
                                        // CAx_Bezugshöhenwert when that parameter exists,
                                        // otherwise the level parameter's display string.
                                        case "CAx_Trassenbezugsebene":
                                        {
                                            // Skipped when the instance has no family level
                                            // parameter.
                                            Parameter currentLevelPara =
                                                updatedElement.get_Parameter(BuiltInParameter.FAMILY_LEVEL_PARAM);
                                            if (currentLevelPara == null)
                                                break;
                                            // If the family level parameter does not point to a
                                            // Level, the display-string branch below is used.
                                            Level level = document.GetElement(currentLevelPara.AsElementId())
                                                as Level;
                                            if (level != null
                                                && level.LookupParameter("CAx_Bezugshöhenwert") != null)
                                            {
                                                Parameter levelHeightPara =
                                                    level.LookupParameter("CAx_Bezugshöhenwert");
                                                // A Double value is copied only when Util.IsEqual
                                                // reports a difference, and a String value is always
                                                // copied; any other storage type writes nothing. An
                                                // empty level parameter makes the display string be
                                                // written instead.
                                                if (levelHeightPara.HasValue)
                                                {
                                                    if (levelHeightPara.StorageType == StorageType.Double &&
                                                        !Util.IsEqual(targetPara.AsDouble(),
                                                            levelHeightPara.AsDouble()))
                                                        targetPara.Set(levelHeightPara.AsDouble());
                                                    else if (levelHeightPara.StorageType == StorageType.String)
                                                        targetPara.Set(levelHeightPara.AsString());
                                                }
                                                else
                                                    targetPara.Set(currentLevelPara.AsValueString());
                                            }
                                            else
                                                targetPara.Set(currentLevelPara.AsValueString());
                                            break;
                                        }
                                        case "CAx_Ebenenhöhenwert":
                                        {
                                            Parameter currentLevelPara = updatedElement.get_Parameter(BuiltInParameter.FAMILY_LEVEL_PARAM);
                                            // Prefers the family level parameter and falls back to
                                            // the instance's LevelId when that parameter is
                                            // absent.
                                            Level level = currentLevelPara != null
                                                ? document.GetElement(currentLevelPara.AsElementId()) as Level
                                                : document.GetElement(updatedElement.LevelId) as Level;
                                            double currentLevelHeight = targetPara.AsDouble();

                                            // Writes Level.Elevation, in Revit internal units,
                                            // when the target is empty or differs; e.g. a level at
                                            // 10.0 with a target holding 9.5 sets 10.0.
                                            if (level != null
                                                && (!targetPara.HasValue ||
                                                    !Util.IsEqual(currentLevelHeight, level.Elevation)))
                                                targetPara.Set(level.Elevation);
                                            break;
                                        }
                                        case "CAx_Versatzhöhe_Bauteil":
                                        {
                                            Parameter currentOffsetPara = updatedElement.get_Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM);
                                            // An instance without a base level offset parameter
                                            // counts as offset 0.0, so its target is then set to
                                            // zero.
                                            double currentOffset = currentOffsetPara != null
                                                ? currentOffsetPara.AsDouble()
                                                : 0.0;
                                            
                                            double currentValue = targetPara.AsDouble();

                                            // A write happens only when the value is missing or
                                            // differs, so a parameter that already matches is not
                                            // set again.
                                            if (!targetPara.HasValue || !Util.IsEqual(targetPara.AsDouble(), currentOffset))
                                                targetPara.Set(currentOffset);
                                            break;
                                        }
                                        default:
                                        {
                                            // Item2 is parsed with the current culture, so a value
                                            // like "1.5" can fail or misparse under a
                                            // comma-decimal locale; the exception skips the rest
                                            // of this element.
                                            if (targetPara.StorageType == StorageType.Double)
                                                targetPara.Set(Double.Parse(itemPara.Item2));
                                            else if (targetPara.StorageType == StorageType.Integer)
                                                targetPara.Set(int.Parse(itemPara.Item2));
                                            else if (targetPara.StorageType == StorageType.String)
                                                targetPara.Set(itemPara.Item2);
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    // Errors go to System.Diagnostics.Trace, not to the log4net logger.
                    Trace.WriteLine(e.Message);
                    Trace.WriteLine(e.StackTrace);
                    Trace.Flush();
                    continue;
                }
            }

            // Deletions are handled only when Data.Autoupdate is set; the modified pass below runs
            // either way.
            if (Data.Autoupdate)
            {
                foreach (ElementId deletedElemId in deletedElementIds)
                {
                    try
                    {
                        List<ElementId> channelElemIds = new List<ElementId>();
                        
                        // ReSharper disable once CanBeReplacedWithTryCastAndCheckForNull
                        if (App.IdReference[projectGuid].ContainsKey(deletedElemId.IntegerValue))
                        {
                            // A deleted id found as a key has a list of OpeningIdReference
                            // entries, and each one names an opening to revisit.
                            foreach (OpeningIdReference popeningIdRef in App.IdReference[projectGuid][deletedElemId.IntegerValue])
                            {
                                ElementId openingId = new ElementId(popeningIdRef.OpeningId);

                                // References whose opening is gone from the document, or is not a
                                // family instance, are skipped and leave the table untouched.
                                if (document.GetElement(openingId) is FamilyInstance updatedElement)
                                {
                                    IList<ElementId> channelElemIds1 = new List<ElementId>();
                                    // The opening's extensible-storage entity carries an
                                    // ElementIdList field; an entity whose Schema is null holds no
                                    // data under this schema, so the list and use-set steps are
                                    // skipped.
                                    Schema schema = ElementSchemaHelper.GetElementSchema();
                                    Entity schemaEntity = updatedElement.GetEntity(schema);
                                    if (schemaEntity.Schema != null)
                                    {
                                        IList<ElementId> channelElps =
                                            schemaEntity.Get<IList<ElementId>>("ElementIdList");

                                        if (updatedElement.LookupParameter("CAx Nutzung") != null)
                                            updatedElement.LookupParameter("CAx Nutzung").AsString();

                                        // Only valid ids are collected, and their count later
                                        // decides between recalculating and deleting the opening.
                                        foreach (ElementId elemId in channelElps)
                                        {
                                            if (elemId != ElementId.InvalidElementId)
                                            {
                                                channelElemIds1.Add(elemId);
                                                document.GetElement(elemId);
                                            }
                                        }

                                        // With a use set from OpeningUtil, CAx Nutzung is filled
                                        // only when it is empty, blank or "X", while CAx_Gewerk is
                                        // overwritten whenever it exists; both get the entries
                                        // joined by commas, e.g. {"A","B"} becomes "A,B".
                                        var useSet = OpeningUtil.GetOpeningUseSet(document, updatedElement);
                                        if (useSet != null)
                                        {
                                            var para = updatedElement.LookupParameter("CAx Nutzung");
                                            var strParaVal = para?.AsString();
                                            if (para != null && (!para.HasValue || strParaVal == string.Empty || strParaVal.Equals("X")))
                                                updatedElement.LookupParameter("CAx Nutzung")
                                                    .Set(string.Join(",", useSet.ToArray()));
                                            para = updatedElement.LookupParameter("CAx_Gewerk");
                                            para?.Set(string.Join(",", useSet.ToArray()));
                                        }
                                    }

                                    // The deleted element's key is removed before the Autoupdate
                                    // check, so it is dropped even when this opening is then
                                    // skipped; later iterations repeat the same removal.
                                    App.IdReference[projectGuid].Remove(deletedElemId.IntegerValue);

                                    // An opening without CAx Autoupdate counts as enabled; an
                                    // empty or 0 value makes continue move to the next reference,
                                    // leaving this opening neither recalculated nor deleted.
                                    if (updatedElement.ParametersMap.Contains("CAx Autoupdate"))
                                    {
                                        Parameter para = updatedElement.ParametersMap["CAx Autoupdate"];

                                        if (!para.HasValue || para.AsInteger() == 0) continue;
                                    }

                                    // If ElementIdList still held a valid id, the opening is
                                    // recalculated; if it held none (e.g. every entry was
                                    // InvalidElementId), the opening is deleted from the document.
                                    if (channelElemIds1.Count > 0)
                                    {
                                        var channelIds = new List<ElementId>() {openingId};
                                        App.RecalcOpening(document, channelIds);
                                        logger.DebugFormat("recalc opening");
                                    }
                                    else
                                    {
                                        document.Delete(openingId);
                                        logger.DebugFormat("deleted: {0}", openingId.IntegerValue.ToString());
                                    }
                                }
                            }
                        }
                        else
                        {
                            // ReSharper disable once PossibleMultipleEnumeration
                            foreach (int key in App.IdReference[projectGuid].Keys)
                            {
                                // A deleted id that is not a key may be an opening itself, so each
                                // key's list is searched for a reference with that OpeningId.
                                // Where is lazy, so Any and First each re-run the filter. Only the
                                // first match per list is removed, e.g. a list with two references
                                // to the same opening keeps one.
                                var deletedOpeningRefs = App.IdReference[projectGuid][key].Where(p => p.OpeningId == deletedElemId.IntegerValue);
                                if (deletedOpeningRefs.Any())
                                {
                                    // IndexOf finds the same object that First returned; the key
                                    // stays in the table even if its list becomes empty.
                                    int idx = App.IdReference[projectGuid][key].IndexOf(deletedOpeningRefs.First());
                                    App.IdReference[projectGuid][key].RemoveAt(idx);
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // Unlike the added pass, an exception here returns from Execute, so the
                        // remaining deleted ids and the whole modified pass are not processed.
                        Trace.WriteLine(e.Message);
                        Trace.WriteLine(e.StackTrace);
                        Trace.Flush();
                        return;
                    }
                }
            }

            // ReSharper disable once PossibleMultipleEnumeration
            foreach (ElementId modifiedElemId in modifiedElementIds)
            {
                try
                {
                    ICollection<Element> modifiedElements =
                        uData.GetDocument().GetElement(modifiedElemId) as ICollection<Element>;
                    // ReSharper disable once CanBeReplacedWithTryCastAndCheckForNull
                    if (document.GetElement(modifiedElemId) is FamilyInstance updatedElement)
                    {
                        // Instances not keyed in the project table get the same parameter sync as
                        // added ones and then continue; keyed instances skip the sync and go to
                        // the opening recalculation below.
                        if (!App.IdReference[projectGuid].ContainsKey(modifiedElemId.IntegerValue))
                        {
                            if (Data.FamilyParameters.ContainsKey(updatedElement.Category.Name)
                                && Data.FamilyParameters[updatedElement.Category.Name] != null)
                            {
                                foreach (var itemPara in Data.FamilyParameters[updatedElement.Category.Name])
                                {
                                    // ReSharper disable once PossibleMultipleEnumeration
                                    Parameter targetPara = updatedElement.LookupParameter(itemPara.Item1);

                                    string parameterName;
                                    if (targetPara != null)
                                    {
                                        parameterName = targetPara.Definition.Name;
                                        switch (parameterName)
                                        {
                                            // The same level-derived rules apply as in the added
                                            // pass.
                                            case "CAx_Trassenbezugsebene":
                                            {
                                                // Skipped when the instance has no family level
                                                // parameter.
                                                Parameter currentLevelPara =
                                                    updatedElement.get_Parameter(BuiltInParameter.FAMILY_LEVEL_PARAM);
                                                if (currentLevelPara == null)
                                                    break;
                                                Level level = document.GetElement(currentLevelPara.AsElementId()) as Level;
                                                if (level != null
                                                    && level.LookupParameter("CAx_Bezugshöhenwert") !=
                                                    null)
                                                {
                                                    Parameter levelHeightPara = level.LookupParameter("CAx_Bezugshöhenwert");
                                                    if (levelHeightPara.HasValue)
                                                    {
                                                        if (levelHeightPara.StorageType == StorageType.Double &&
                                                            !Util.IsEqual(targetPara.AsDouble(),
                                                                levelHeightPara.AsDouble()))
                                                            targetPara.Set(levelHeightPara.AsDouble());
                                                        else if (levelHeightPara.StorageType == StorageType.String)
                                                            targetPara.Set(levelHeightPara.AsString());
                                                    }
                                                    else
                                                        targetPara.Set(currentLevelPara.AsValueString());
                                                }
                                                else
                                                    targetPara.Set(currentLevelPara.AsValueString());
                                                break;
                                            }
                                            case "CAx_Ebenenhöhenwert":
                                            {
                                                Parameter currentLevelPara = updatedElement.get_Parameter(BuiltInParameter.FAMILY_LEVEL_PARAM);
                                                Level level = currentLevelPara != null
                                                    ? document.GetElement(currentLevelPara.AsElementId()) as Level
                                                    : document.GetElement(updatedElement.LevelId) as Level;
                                                double currentLevelHeight = targetPara.AsDouble();
                                                
                                                // HasValue is not checked here, so the write depends
                                                // only on Util.IsEqual between the target's double
                                                // and the level elevation.
                                                if (level != null
                                                    && !Util.IsEqual(currentLevelHeight, level.Elevation))
                                                    targetPara.Set(level.Elevation);
                                                break;
                                            }
                                            case "CAx_Versatzhöhe_Bauteil":
                                            {
                                                Parameter currentOffsetPara = updatedElement.get_Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM);
                                                double currentOffset =
                                                    currentOffsetPara != null
                                                        ? currentOffsetPara.AsDouble()
                                                        : 0.0;

                                                // Written when the target differs from the base
                                                // offset, or from 0.0 when that parameter is
                                                // missing; HasValue is not consulted.
                                                if (!Util.IsEqual(targetPara.AsDouble(), currentOffset))
                                                    targetPara.Set(currentOffset);
                                                break;
                                            }
                                            default:
                                            {
                                                // The configured value is a default: it fills only a
                                                // parameter still empty, so a value the user set stays.
                                                if (targetPara.HasValue && (targetPara.StorageType != StorageType.String || !string.IsNullOrEmpty(targetPara.AsString())))
                                                    break;
                                                // Item2 is parsed as in the added pass; e.g. "3" on
                                                // an Integer parameter sets 3.
                                                if (targetPara.StorageType == StorageType.Double)
                                                    targetPara.Set(Double.Parse(itemPara.Item2));
                                                else if (targetPara.StorageType == StorageType.Integer)
                                                    targetPara.Set(int.Parse(itemPara.Item2));
                                                else if (targetPara.StorageType == StorageType.String)
                                                    targetPara.Set(itemPara.Item2);
                                                break;
                                            }
                                        }
                                    }
                                }
                            }
                            // Reached for every unkeyed instance, whether or not its category had
                            // entries.
                            continue;
                        }

                        // Keyed instances are recalculated only when Data.Autoupdate is set.
                        if (Data.Autoupdate)
                        {
                            // A geometry change recalculates every opening listed under this
                            // instance's key in one App.RecalcOpening call.
                            if (uData.IsChangeTriggered(modifiedElemId, Element.GetChangeTypeGeometry()))
                            {
                                IList<ElementId> channelElemIds = new List<ElementId>();
                                // The indexer is reached only after the ContainsKey check above
                                // found this key.
                                foreach (OpeningIdReference pOpeningIdRef in
                                    App.IdReference[projectGuid][modifiedElemId.IntegerValue])
                                {
                                    channelElemIds.Add(new ElementId(pOpeningIdRef.OpeningId));
                                }

                                App.RecalcOpening(document, channelElemIds);
                            }
                            else
                            {
                                Schema schema = ElementSchemaHelper.GetElementSchema();
                                Entity schemaEntity = updatedElement.GetEntity(schema);

                                if (schemaEntity.Schema != null)
                                {
                                    IList<ElementId> channelElemIds =
                                        schemaEntity.Get<IList<ElementId>>("ElementIdList");
                                }
                            }

                            // Built-in category ids equal their BuiltInCategory values, so the
                            // cast selects duct and pipe accessories; other categories match no
                            // case.
                            BuiltInCategory cat =
                                (BuiltInCategory)updatedElement.Category.Id.IntegerValue;
                            switch (cat)
                            {
                                // Accessories also recalculate the ids in their own ElementIdList,
                                // passed as stored. An accessory whose geometry changed therefore
                                // triggers two RecalcOpening calls.
                                case BuiltInCategory.OST_DuctAccessory:
                                case BuiltInCategory.OST_PipeAccessory:
                                {
                                    Schema schema = ElementSchemaHelper.GetElementSchema();
                                    Entity schemaEntity = updatedElement.GetEntity(schema);

                                    if (schemaEntity.Schema != null)
                                    {
                                        IList<ElementId> channelElemIds =
                                            schemaEntity.Get<IList<ElementId>>("ElementIdList");
                                        App.RecalcOpening(document, channelElemIds);
                                    }

                                    break;
                                }
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    // As in the deletion pass, an exception ends Execute and skips the remaining
                    // modified ids.
                    Trace.WriteLine(e.Message);
                    Trace.WriteLine(e.StackTrace);
                    Trace.Flush();
                    return;
                }
            }
        }

        // Updater needs to have name, unique identifier, and description
        public string GetAdditionalInformation()
        {
            // Additional text that Revit can show about this updater.
            return "Family Instance updater";
        }

        public ChangePriority GetChangePriority()
        {
            // Tells Revit where this updater runs relative to other updaters triggered by the same
            // change.
            return ChangePriority.FloorsRoofsStructuralWalls;
        }

        public UpdaterId GetUpdaterId()
        {
            // Returns the static id, so it reflects the most recent construction.
            return m_updaterId;
        }

        public string GetUpdaterName()
        {
            // Name that Revit shows for this updater.
            return "Wall Thickness Check";
        }
    }
}
