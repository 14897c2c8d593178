/*
 * Keeps parameters on family instances and the openings linked to them in step with model changes,
 * as a Revit dynamic updater. Execute first loads the configuration through Data and reads the
 * project GUID, which selects this project's element-to-opening map in App.IdReference. It then
 * walks the change set in a fixed order: added, deleted, modified. Added and untracked modified
 * instances get the per-category parameter mapping from Data.FamilyParameters. Deleted and tracked
 * modified elements, when Data.Autoupdate is on, cause their linked openings to be updated,
 * recalculated through App.RecalcOpening, or deleted.
 */
using Autodesk.Revit.DB;
using DalroMex;
using VelvaTro_Utils;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Autodesk.Revit.UI;
using System.IO;
using log4net;
using log4net.Config;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace Openings
{
    /// <summary>
    /// Implements Revit's IUpdater. Both id fields are static, so constructing a second instance
    /// replaces the id that GetUpdaterId returns for every instance.
    /// </summary>
    public class FamilyInstanceUpdater : IUpdater
    {
        /// <summary>
        /// Used only for the debug messages written when an opening is recalculated or deleted in
        /// the deleted-element branch.
        /// </summary>
        private static readonly ILog logger = LogManager.GetLogger(typeof(FamilyInstanceUpdater));
        static AddInId m_appId;
        static UpdaterId m_updaterId;
        public FamilyInstanceUpdater(AddInId id)
        {
            m_appId = id;
            // Combines the add-in id with a fixed GUID, so each construction for the same add-in
            // yields the same UpdaterId that Revit registration and triggers are keyed by.
            m_updaterId = new UpdaterId(m_appId, new Guid("14608D9B-BB5F-4874-ACF3-8EB14E83EE7C"));
        }

        /// <summary>
        /// Called by Revit with one change set; it runs inside the triggering transaction, which is
        /// why the parameter writes, Delete and RecalcOpening below can change the document
        /// directly.
        /// </summary>
        public void Execute(UpdaterData uData)
        {
            Document document = uData.GetDocument();
            // When the configuration cannot be obtained, nothing in the change set is touched, not
            // even the added elements.
            if (!Data.ObtainData(document))
            {
                return;
            }

            Guid projectGuid = Guid.Empty;
            string storageName = "GUID_project_identifier";
            // The GUID read here is the key into App.IdReference in both the deleted and the
            // modified loops, so every opening lookup below is scoped to this project.
            NamedGuidStorage.Get(document, storageName, ref projectGuid, true);
            // Re-reads the log4net configuration file on every Execute call, before any logging in
            // the branches below.
            XmlConfigurator.Configure(new FileInfo(App.LogConfigFilePath));

            // The three id sets are read once and handled strictly in the order added, deleted,
            // modified.
            ICollection<ElementId> addedIds = uData.GetAddedElementIds();
            ICollection<ElementId> deletedIds = uData.GetDeletedElementIds();
            ICollection<ElementId> modifiedIds = uData.GetModifiedElementIds();

            // Any exception here skips only the rest of that added element; later added, deleted
            // and modified elements in the same change set are still processed.
            foreach (ElementId addedId in addedIds)
            {
                try
                {
                    // update parameter values 
                    FamilyInstance addedFamInst = document.GetElement(addedId) as FamilyInstance;

                    if (addedFamInst != null)
                    {
                        // The mapping is chosen by category display name; a category with no entry
                        // or a null list gets no writes. A null Category throws and is caught
                        // below.
                        if (Data.FamilyParameters.ContainsKey(addedFamInst.Category.Name)
                            && Data.FamilyParameters[addedFamInst.Category.Name] != null)
                        {
                            // Item1 names the parameter to look up on the instance; Item2 is the
                            // text written by the fallback path after the switch for names without
                            // a special case.
                            foreach (Tuple<string, string> TargetParameterName_SourceParameterId in Data.FamilyParameters[addedFamInst.Category.Name])
                            {
                                Parameter targetParameter = addedFamInst.LookupParameter(TargetParameterName_SourceParameterId.Item1);
                                if (targetParameter != null)
                                {
                                    // These three names get values computed from the model instead
                                    // of from Item2; each of their paths ends in continue, so they
                                    // never reach the literal write after the switch.
                                    switch (targetParameter.Definition.Name)
                                    {
                                        case "CAx_Trassenbezugsebene":
                                            // The schedule-level parameter holds the id of the
                                            // level the instance is reported on.
                                            Parameter revitBuiltInRefLvl = addedFamInst.get_Parameter(BuiltInParameter.INSTANCE_SCHEDULE_ONLY_LEVEL_PARAM);
                                            // Skipped when the schedule-level parameter is absent,
                                            // as in the modified-element branch.
                                            if (revitBuiltInRefLvl == null)
                                            {
                                                continue;
                                            }
                                            Level sourceFamilyInstance = document.GetElement(revitBuiltInRefLvl.AsElementId()) as Level;

                                            // Priority for the value: the level's
                                            // CAx_Bezugshöhenwert when set, otherwise the level's
                                            // display text from the schedule-level parameter. For
                                            // example a double 3.0 on the level and 2.5 on the
                                            // instance sets 3.0; with 3.0 on both nothing is
                                            // written.
                                            if (sourceFamilyInstance != null && sourceFamilyInstance.LookupParameter("CAx_Bezugshöhenwert") != null)
                                            {
                                                Parameter sourceElementRefLvl = sourceFamilyInstance.LookupParameter("CAx_Bezugshöhenwert");
                                                if (sourceElementRefLvl.HasValue)
                                                {
                                                    // A double is written only when it differs by
                                                    // Util.IsEqual's test; a source of any other storage
                                                    // type, such as integer, writes nothing and falls to
                                                    // the final continue.
                                                    if (sourceElementRefLvl.StorageType == StorageType.Double && !Util.IsEqual(targetParameter.AsDouble(), sourceElementRefLvl.AsDouble()))
                                                    {
                                                        targetParameter.Set(sourceElementRefLvl.AsDouble());
                                                        continue;
                                                       
                                                    }
                                                    else if (sourceElementRefLvl.StorageType == StorageType.String)
                                                    {
                                                        targetParameter.Set(sourceElementRefLvl.AsString());
                                                        continue;
                                                    }
                                                }
                                                else
                                                {
                                                    // The level exists but its reference value is empty,
                                                    // so the level's name as shown by the schedule-level
                                                    // parameter is written.
                                                    targetParameter.Set(revitBuiltInRefLvl.AsValueString());
                                                    continue;
                                                }

                                            }
                                            else
                                            {
                                                targetParameter.Set(revitBuiltInRefLvl.AsValueString());
                                                continue;
                                            }

                                            continue;

                                        case "CAx_Ebenenhöhenwert":
                                            Parameter revitBuiltInElementLvl = addedFamInst.get_Parameter(BuiltInParameter.INSTANCE_SCHEDULE_ONLY_LEVEL_PARAM);
                                            // Uses the schedule level when that parameter exists
                                            // and falls back to the instance's LevelId otherwise;
                                            // either way the value written is that Level's
                                            // Elevation.
                                            Level elementLevel = revitBuiltInElementLvl == null ? document.GetElement(addedFamInst.LevelId) as Level : document.GetElement(revitBuiltInElementLvl.AsElementId()) as Level;
                                            double levelElevation = targetParameter.AsDouble();
                                            if (elementLevel != null)
                                            {
                                                // An empty target is always written, even when the
                                                // elevation is 0.0, because HasValue is checked
                                                // before the comparison.
                                                if (!targetParameter.HasValue || !Util.IsEqual(levelElevation, elementLevel.Elevation))
                                                {
                                                    targetParameter.Set(elementLevel.Elevation);
                                                    continue;
                                                }
                                            }

                                            continue;

                                        case "CAx_Versatzhöhe_Bauteil":
                                            // INSTANCE_ELEVATION_PARAM is the offset from the
                                            // level; when the instance has no such parameter the
                                            // offset counts as 0.0.
                                            Parameter offsetFromLvl = addedFamInst.get_Parameter(BuiltInParameter.INSTANCE_ELEVATION_PARAM);
                                            double offset = offsetFromLvl == null ? 0.0 : offsetFromLvl.AsDouble();
                                            double targetParamValue = targetParameter.AsDouble();
                                            // Writing is skipped only when the target already
                                            // holds a value equal to the offset; an empty target
                                            // is written, even with 0.0.
                                            if (targetParameter.HasValue && Util.IsEqual(targetParameter.AsDouble(), offset))
                                            {
                                                continue;
                                            }
                                            else

                                                targetParameter.Set(offset);
                                            continue;

                                        default:
                                            // Any other configured name falls through to the
                                            // literal write below.
                                            break;
                                    }
                           
                                    // Non-special parameters get the mapping's literal string
                                    // parsed by storage type; a non-numeric string for a double or
                                    // integer parameter throws and skips the rest of this element.
                                    if (targetParameter.StorageType == StorageType.Double)
                                    {
                                        // double.Parse without a culture reads the configured text
                                        // with the current culture's decimal separator.
                                        targetParameter.Set(double.Parse(TargetParameterName_SourceParameterId.Item2));
                                    }
                                    else if (targetParameter.StorageType == StorageType.Integer)
                                    {
                                        targetParameter.Set(int.Parse(TargetParameterName_SourceParameterId.Item2));
                                    }
                                    else if (targetParameter.StorageType == StorageType.String)
                                    {
                                        targetParameter.Set(TargetParameterName_SourceParameterId.Item2);
                                    }

                                }
                            }
                        }
                    }
                }

                catch (Exception ex)
                {
                    // The failure goes to Trace only; the continue moves on to the next added
                    // element.
                    System.Diagnostics.Trace.WriteLine(ex.Message);
                    System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                    System.Diagnostics.Trace.Flush();
                    continue;
                }

            }

            #region OpeningsRecalc

            // All opening maintenance for deleted elements is skipped unless Data.Autoupdate is
            // on.
            if (Data.Autoupdate)
            {
                foreach (ElementId deletedId in deletedIds)
                {
                    try
                    {
                        // A deleted id that is a key in the map is a host with linked openings;
                        // any other deleted id may be an opening itself and is removed from every
                        // host's opening list in the else branch.
                        if (App.IdReference[projectGuid].ContainsKey(deletedId.IntegerValue))
                        {
                            // OpeningIds holds the integer element ids of the openings linked to
                            // this host.
                            var openings = App.IdReference[projectGuid][deletedId.IntegerValue].OpeningIds;

                            if (openings.Any())
                            {
                                foreach (int opId in openings)
                                {
                                    ElementId opElId = new ElementId(opId);
                                    FamilyInstance op = document.GetElement(opElId) as FamilyInstance;

                                    // Openings no longer present in the document are skipped.
                                    if (op != null)
                                    {
                                        IList<ElementId> wallIdList = new List<ElementId>();

                                        var schema = ElementSchemaHelper.GetElementSchema();
                                        // Reads the opening's extensible-storage entity; a null
                                        // entity.Schema means nothing is stored on this opening,
                                        // so wallIdList stays empty.
                                        var entity = op.GetEntity(schema);

                                        if (entity.Schema != null)
                                        {
                                            // ElementIdList holds the element ids the opening
                                            // refers to; invalid ids are dropped, and the count
                                            // left decides between recalculating and deleting the
                                            // opening.
                                            var deletedIdList = entity.Get<IList<ElementId>>("ElementIdList");

                                            foreach (var unlinkedId in deletedIdList)
                                            {
                                                if (unlinkedId != ElementId.InvalidElementId)
                                                {
                                                    wallIdList.Add(unlinkedId);
                                                }
                                            }

                                            // set gewerke
                                            HashSet<string> set = OpeningUtil.GetOpeningUseSet(document, op);

                                            // A null set leaves both use parameters unchanged.
                                            if (set != null)
                                            {
                                                var useParameter = op.LookupParameter("CAx Nutzung");
                                                var usecontent = useParameter != null ? useParameter.AsString() : null;
                                                if (useParameter != null)
                                                {
                                                    // CAx Nutzung is overwritten only when it is empty,
                                                    // blank or "X", so a value the user entered stays;
                                                    // CAx_Gewerk below is always overwritten. A set of
                                                    // {"A","B"} is written as "A,B" in the set's
                                                    // enumeration order.
                                                    if (!useParameter.HasValue || usecontent == String.Empty || usecontent.Equals("X"))
                                                    {
                                                        op.LookupParameter("CAx Nutzung").Set(String.Join(",", set.ToArray()));
                                                    }
                                                }

                                                useParameter = op.LookupParameter("CAx_Gewerk");
                                                if (useParameter != null)
                                                {
                                                    useParameter.Set(String.Join(",", set.ToArray()));
                                                }
                                            }
                                        }

                                        // The host's map entry is removed inside the loop over its
                                        // openings; the openings list was read before, so the
                                        // remaining openings are still visited.
                                        App.IdReference[projectGuid].Remove(deletedId.IntegerValue);

                                        // check autoupdate
                                        if (op.ParametersMap.Contains("CAx Autoupdate"))
                                        {
                                            var autoUpdateParameter = op.ParametersMap["CAx Autoupdate"];

                                            if (!autoUpdateParameter.HasValue || autoUpdateParameter.AsInteger() == 0)
                                            {
                                                continue;
                                            }
                                        }


                                        // An opening that still refers to other elements is
                                        // recalculated; one that refers to none, including one
                                        // without stored data, is deleted.
                                        if (wallIdList.Count > 0)
                                        {
                                            List<ElementId> recalcIds = new List<ElementId>
                                            {
                                                opElId,
                                            };

                                            // Only this one opening is passed for recalculation.
                                            App.RecalcOpening(document, recalcIds, null);
                                            logger.DebugFormat("recalc opening");
                                        }
                                        else
                                        {

                                            // The opening is removed inside the updater's
                                            // transaction, and the deletion is logged with its
                                            // integer id.
                                            document.Delete(opElId);
                                            logger.DebugFormat("deleted: {0}", opElId.IntegerValue.ToString());

                                        }
                                    }
                                }
                            }
                        }
                        else
                        {
                            // entferne den deletedId-Zielelementindex aus der Liste
                            foreach (int elId in App.IdReference[projectGuid].Keys)
                            {
                                // Only the opening lists held as values change, not the set of
                                // keys being enumerated.
                                if (App.IdReference[projectGuid][elId].OpeningIds.Contains(deletedId.IntegerValue))
                                {
                                    App.IdReference[projectGuid][elId].OpeningIds.Remove(deletedId.IntegerValue);
                                }
                            }
                        }

                    }
                    catch (Exception ex)
                    {
                        System.Diagnostics.Trace.WriteLine(ex.Message);
                        System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                        System.Diagnostics.Trace.Flush();
                        // This return ends Execute, so the remaining deleted elements and the
                        // whole modified loop are skipped.
                        return;
                    }
                }
            }
            #endregion

            foreach (ElementId modifiedId in modifiedIds)
            {
                try
                {
                    // Any exception stops the whole remaining modified list, as in the
                    // deleted-element loop above.
                    FamilyInstance modelElement = uData.GetDocument().GetElement(modifiedId) as FamilyInstance;
                    if (modelElement != null)
                    {
                        // The category id is cast to BuiltInCategory. This step runs on every
                        // modified instance of these three categories, before the tracked check
                        // and regardless of Autoupdate.
                        BuiltInCategory categoryBuiltIn = (BuiltInCategory)modelElement.Category.Id.IntegerValue;
                        if ((categoryBuiltIn == BuiltInCategory.OST_DuctAccessory) || (categoryBuiltIn == BuiltInCategory.OST_PipeAccessory) || (categoryBuiltIn == BuiltInCategory.OST_MechanicalEquipment))
                        {
                        Parameter auct = modelElement.LookupParameter("CAx_Dämmung_Aussen");
                            if (auct != null)
                            {
                            // CAx_Dämmung_Aussen mirrors the insulation thickness and is set to
                            // 0.0 when no insulation is found.
                            InsulationLiningBase InlBs = VelvaTro_Utils.Util.GetInsulationLiningBaseFromElement(modelElement);
                            if (InlBs == null)
                                auct.Set(0.0);
                            else
                                auct.Set(InlBs.Thickness);
                            }
                        }

                        // Elements that are not hosts in the map only get the parameter mapping
                        // and then leave through the continue below; tracked hosts skip the
                        // mapping and go to the opening recalculation.
                        if (!App.IdReference[projectGuid].ContainsKey(modifiedId.IntegerValue))
                        {
                            if (Data.FamilyParameters.ContainsKey(modelElement.Category.Name)
                                && Data.FamilyParameters[modelElement.Category.Name] != null)
                            {
                                // This is the same mapping as for added elements, with these
                                // differences: the elevation and offset cases do not check
                                // HasValue, and the default case keeps existing values.
                                foreach (Tuple<string, string> TargetParameterName_SourceParameterId in Data.FamilyParameters[modelElement.Category.Name])
                                {
                                    Parameter targetParameter = modelElement.LookupParameter(TargetParameterName_SourceParameterId.Item1);
                                    if (targetParameter != null)
                                    {
                                        switch (targetParameter.Definition.Name)
                                        {
                                            case "CAx_Trassenbezugsebene":
                                                Parameter revitBuiltInRefLvl = modelElement.get_Parameter(BuiltInParameter.INSTANCE_SCHEDULE_ONLY_LEVEL_PARAM);
                                                if (revitBuiltInRefLvl == null)
                                                {
                                                    continue;
                                                }
                                                Level sourceFamilyInstance = document.GetElement(revitBuiltInRefLvl.AsElementId()) as Level;

                                                if (sourceFamilyInstance != null && sourceFamilyInstance.LookupParameter("CAx_Bezugshöhenwert") != null)
                                                {
                                                    Parameter sourceElementRefLvl = sourceFamilyInstance.LookupParameter("CAx_Bezugshöhenwert");
                                                    if (sourceElementRefLvl.HasValue)
                                                    {
                                                        if (sourceElementRefLvl.StorageType == StorageType.Double && !Util.IsEqual(targetParameter.AsDouble(), sourceElementRefLvl.AsDouble()))
                                                        {
                                                            targetParameter.Set(sourceElementRefLvl.AsDouble());
                                                            continue;

                                                        }
                                                        else if (sourceElementRefLvl.StorageType == StorageType.String)
                                                        {
                                                            targetParameter.Set(sourceElementRefLvl.AsString());
                                                            continue;
                                                        }
                                                    }
                                                    else
                                                    {
                                                        targetParameter.Set(revitBuiltInRefLvl.AsValueString());
                                                        continue;

                                                    }

                                                }
                                                else
                                                {
                                                    targetParameter.Set(revitBuiltInRefLvl.AsValueString());
                                                    continue;
                                                }

                                                continue;

                                            case "CAx_Ebenenhöhenwert":
                                                Parameter revitBuiltInElementLvl = modelElement.get_Parameter(BuiltInParameter.INSTANCE_SCHEDULE_ONLY_LEVEL_PARAM);
                                                Level elementLevel = revitBuiltInElementLvl == null ? document.GetElement(modelElement.LevelId) as Level : document.GetElement(revitBuiltInElementLvl.AsElementId()) as Level;
                                                double levelElevation = targetParameter.AsDouble();
                                                if (elementLevel != null)
                                                {
                                                    // Unlike the added branch, HasValue is not checked
                                                    // here; a write happens only when the read value
                                                    // differs from the level elevation.
                                                    if (!Util.IsEqual(levelElevation, elementLevel.Elevation))
                                                    {
                                                        targetParameter.Set(elementLevel.Elevation);
                                                        continue;
                                                    }
                                                }

                                                continue;

                                            case "CAx_Versatzhöhe_Bauteil":
                                                Parameter offsetFromLvl = modelElement.get_Parameter(BuiltInParameter.INSTANCE_ELEVATION_PARAM);
                                                double offset = offsetFromLvl == null ? 0.0 : offsetFromLvl.AsDouble();
                                                // Only a value differing from the offset is written;
                                                // there is no HasValue check here.
                                                if (Util.IsEqual(targetParameter.AsDouble(), offset))
                                                {
                                                    continue;
                                                }
                                                else

                                                    targetParameter.Set(offset);
                                                continue;

                                            default:
                                                // The configured value is a default: it fills only a
                                                // parameter still empty, so a value the user set stays.
                                                if (targetParameter.HasValue && (targetParameter.StorageType != StorageType.String || !string.IsNullOrEmpty(targetParameter.AsString())))
                                                    continue;
                                                break;
                                        }

                                        if (targetParameter.StorageType == StorageType.Double)
                                        {
                                            targetParameter.Set(double.Parse(TargetParameterName_SourceParameterId.Item2));
                                        }
                                        else if (targetParameter.StorageType == StorageType.Integer)
                                        {
                                            targetParameter.Set(int.Parse(TargetParameterName_SourceParameterId.Item2));
                                        }
                                        else if (targetParameter.StorageType == StorageType.String)
                                        {
                                            targetParameter.Set(TargetParameterName_SourceParameterId.Item2);
                                        }

                                    }
                                }
                            }

                            // Untracked elements stop here, so the opening recalculation below
                            // runs only for hosts in the map.
                            continue;
                        }

                        // modiefied auflistung - check openings to update
                        if (Data.Autoupdate)
                        {
                            // Collects the opening ids, not wall ids, that are passed to
                            // RecalcOpening in one call at the end.
                            IList<ElementId> wallIdList = new List<ElementId>();
                            // A geometry change on a host queues all of its linked openings.
                            if (uData.IsChangeTriggered(modifiedId, Element.GetChangeTypeGeometry()))
                            {
                                foreach (int openingId in App.IdReference[projectGuid][modifiedId.IntegerValue].OpeningIds)
                                {
                                    wallIdList.Add(new ElementId(openingId));
                                }
                            }
                            else
                            {
                                using (var schema = ElementSchemaHelper.GetElementSchema())
                                {
                                    var entity = modelElement.GetEntity(schema);

                                    if (entity.Schema != null)
                                    {
                                        var deletedIdList = entity.Get<IList<ElementId>>("ElementIdList");
                                    }
                                }
                            }

                            #region check for opening

                            if (modelElement != null)
                            {
                                BuiltInCategory cat = (BuiltInCategory)modelElement.Category.Id.IntegerValue;
                                // Duct and pipe accessories queue their linked openings for any
                                // change type, not only for geometry changes.
                                if ((cat == BuiltInCategory.OST_DuctAccessory) || (cat == BuiltInCategory.OST_PipeAccessory))
                                {
                                    foreach (int openingId in App.IdReference[projectGuid][modifiedId.IntegerValue].OpeningIds)
                                    {
                                        wallIdList.Add(new ElementId(openingId));
                                    }
                                }
                            }
                            #endregion

                            // When nothing was queued, RecalcOpening is not called.
                            if (wallIdList.Any())
                            {
                                App.RecalcOpening(document, wallIdList, null);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    System.Diagnostics.Trace.WriteLine(ex.Message);
                    System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                    System.Diagnostics.Trace.Flush();
                    return;
                }
            }
        }

        public string GetAdditionalInformation()
        {
            return "Family Instance updater";
        }

        public ChangePriority GetChangePriority()
        {
            // The priority decides where this updater runs among the other updaters Revit executes
            // in the same transaction.
            return ChangePriority.Views;
        }

        public UpdaterId GetUpdaterId()
        {
            return m_updaterId;
        }

        public string GetUpdaterName()
        {
            // The name Revit shows for this updater, for example in its warnings about the
            // updater.
            return "Wall Thickness Check";
        }
    }
}
