/*
 * Keeps opening family instances and their stored records in step with the MEP curves they were
 * placed for, whenever Revit reports added, deleted or modified elements. Execute loads the
 * document's settings through Data, then makes three passes in a fixed order: added elements, then
 * deleted, then modified. All passes share App.IdReference, which is keyed by the project GUID and
 * then by a curve's integer id and holds OpeningIdReference records (opening id, axis start point
 * and direction), together with the "ElementIdList" kept in extensible storage on each opening.
 * The added pass must come first: it links split pieces to the openings of the deleted curve
 * before the deleted pass drops that curve's entry and decides whether each opening is
 * recalculated or deleted. Each element is handled in its own try/catch, so one failure is written
 * to Trace and the remaining elements are still processed.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using VelvaTro_Utils;
using System.Linq;
using System.IO;
using System.Diagnostics;

namespace MivaRia
{
    /// <summary>
    /// Revit updater implementation whose Execute is called with the element changes collected in a
    /// transaction, so every write made here becomes part of that same change.
    /// </summary>
    public class MEPCurveUpdater : IUpdater
    {
        #region fields
        /// <summary>
        /// Logger named after this type; its appenders come from the configuration loaded at the
        /// start of each Execute.
        /// </summary>
        static readonly log4net.ILog logger = log4net.LogManager.GetLogger(typeof(MEPCurveUpdater));
        const double PRECISION = 0.000001;
        const double METERS_IN_FEET = .3048;
        /// <summary>
        /// Millimetres per foot, derived as 0.3048 × 1000 = 304.8.
        /// </summary>
        const double MM_IN_FEET = METERS_IN_FEET * 1000;

        /// <summary>
        /// Static, so every constructor call overwrites it; GetUpdaterId returns the value set by
        /// the last instance created.
        /// </summary>
        static AddInId m_appId;
        static UpdaterId m_updaterId;
        #endregion

        #region constructor

        /// <summary>
        /// Builds the updater id from the add-in id and a fixed GUID; Revit identifies this updater
        /// by that pair, so the GUID has to stay the same.
        /// </summary>
        public MEPCurveUpdater(AddInId id)
        {
            m_appId = id;
            m_updaterId = new UpdaterId(m_appId, new Guid("C95976B7-12D7-4AE6-AE93-92F3F7F12ACC"));
        }
        #endregion

        #region Execute

        /// <summary>
        /// Reads the change sets from uData and adjusts openings, parameters and stored id lists
        /// inside the current transaction; any opening whose geometry may change is handed to
        /// App.RecalcOpening.
        /// </summary>
        public void Execute(UpdaterData uData)
        {
            Document doc = uData.GetDocument();
            // The GUID stored under this name selects which project's slice of App.IdReference
            // every later lookup in this method uses.
            string projectGuidKey = "GUID_project_identifier";
            Guid project_guid = Guid.Empty;
            DalroMex.NamedGuidStorage.Get(doc, projectGuidKey, out project_guid, true);
            // The log configuration is read again on every run, before the deleted pass writes its
            // debug messages.
            log4net.Config.XmlConfigurator.Configure(new System.IO.FileInfo(App.LogConfigFilePath));

            // get the configuration settings for this document:
            if (!Data.ObtainData(doc))
            {
                // Without configuration for this document nothing is changed at all.
                return;
            }

            // All three collections come from the same UpdaterData, so a split that deletes one
            // curve and adds two shows up here in a single call.
            ICollection<ElementId> addedIds = uData.GetAddedElementIds();
            ICollection<ElementId> deletedIds = uData.GetDeletedElementIds();
            ICollection<ElementId> modifiedIds = uData.GetModifiedElementIds();

            // nothing added or nothing deleted
            if (addedIds.Count * deletedIds.Count == 0 && !Data.Autoupdate)
            {
                // Example: one pipe added and nothing deleted gives 1 × 0 = 0, so with Autoupdate
                // off the run ends here, modified elements included; only a change with both added
                // and deleted ids, such as a split, gets past this check without Autoupdate.
                return;
            }

            // get all added elements:
            foreach (ElementId elementId in addedIds)
            {
                // Any exception for this element, such as a missing location, a failed cast or an
                // unparsable value, is caught below, and the loop moves on to the next added id.
                try
                {
                    Element mc = doc.GetElement(elementId);
                    // Only MEP curves are handled; insulation and lining are tested for next
                    // because they are MEP curves too.
                    MEPCurve mepCurve = mc as MEPCurve;
                    if (mepCurve == null)
                    {
                        continue;
                    }

                    // Collects the openings that must be recalculated for this element.
                    IList<ElementId> openingElementIds = new List<ElementId>();

                    // ------------------------------------------------------------------------
                    // insulation is created
                    // insulation belongs to host, this parameter can´t be set
                    if (mepCurve is InsulationLiningBase insulationLining)
                    {
                        // A null host makes host.Id throw, and the outer catch then skips this
                        // insulation.
                        Element host = doc.GetElement(insulationLining.HostElementId);
                        // Insulation on a host that has no opening reference is left alone.
                        if (!App.IdReference[project_guid].ContainsKey(host.Id.IntegerValue))
                        {
                            continue;
                        }

                        foreach (var openingIdReference in App.IdReference[project_guid][host.Id.IntegerValue])
                        {
                            if (doc.GetElement(insulationLining.HostElementId) is MEPCurve)
                            {
                                // The host's axis is written back into each shared reference, so
                                // that later split tests against these references use the host's
                                // current position; a host that is not a straight line makes the
                                // cast fail and throws.
                                openingIdReference.StartPoint = ((host.Location as LocationCurve).Curve as Line).Origin;
                                openingIdReference.Direction = ((host.Location as LocationCurve).Curve as Line).Direction;
                            }

                            // get all ids of openings free and wall openings and insert them into the list openingElementIds
                            openingElementIds.Add(new ElementId(openingIdReference.OpeningId));
                        }

                        // The ContainsKey guard lets the insulation be registered only once, even
                        // when the host has several openings, because adding a key a second time
                        // would fail.
                        foreach (var openingId in openingElementIds)
                        {
                            if (doc.GetElement(openingId) is FamilyInstance &&
                                !App.IdReference[project_guid].ContainsKey(mc.Id.IntegerValue))
                            {
                                // The insulation is keyed to the host's references, so that its
                                // own later modification or deletion reaches the same openings.
                                App.IdReference[project_guid].Add(mc.Id.IntegerValue,
                                    App.IdReference[project_guid][host.Id.IntegerValue]);
                            }
                        }

                        // The insulation's openings are recalculated, and the general parameter
                        // and split handling below is skipped for it.
                        App.RecalcOpening(doc, openingElementIds);
                        continue;
                    }
                    // end insulation check
                    // ------------------------------------------------------------------------

                    if (Data.FamilyParameters.ContainsKey(mepCurve.Category.Name))
                    {
                        if (Data.FamilyParameters[mepCurve.Category.Name] != null)
                        {
                            // Item1 is the parameter name to look up on the curve, and Item2 is
                            // the configured value, used only by the default case.
                            foreach (Tuple<string, string> parameter in Data.FamilyParameters[mepCurve.Category.Name])
                            {
                                Parameter p = mepCurve.LookupParameter(parameter.Item1);
                                if (p != null)
                                {
                                    
                                        string name = p.Definition.Name;
                                        
                                            switch (name)
                                            {
                                                // Takes the reference-height text or value from the
                                                // curve's start level: a double
                                                // "CAx_Bezugshöhenwert" on the level wins, and
                                                // otherwise the start level parameter's display text
                                                // is used.
                                                case "CAx_Trassenbezugsebene":
                                                    Parameter p2 =
                                                        mepCurve.get_Parameter(
                                                            BuiltInParameter.RBS_START_LEVEL_PARAM);

                                                    // If the curve has no start level parameter, p2 is
                                                    // null and this line throws.
                                                    Level level = doc.GetElement(p2.AsElementId()) as Level;
                                                    if (level != null && level.LookupParameter("CAx_Bezugshöhenwert") != null)
                                                    {
                                                        var param = level.LookupParameter("CAx_Bezugshöhenwert");
                                                        if (param.HasValue && param.StorageType == StorageType.Double)
                                                        {
                                                            if (
                                                                !Util.IsEqual(p.AsDouble(),
                                                                    param.AsDouble()))
                                                            {
                                                                // The value is written only when it differs within
                                                                // Util.IsEqual's tolerance, so an unchanged curve
                                                                // gets no extra parameter change.
                                                                p.Set(param.AsDouble());
                                                            }
                                                        }
                                                        else if (!param.HasValue)
                                                        {
                                                            // The level has the parameter but it is empty, so
                                                            // the display text of the start level is stored
                                                            // instead.
                                                            p.Set(p2.AsValueString());
                                                        }
                                                        else if (param.StorageType == StorageType.String)
                                                        {
                                                            p.Set(param.AsString());
                                                        }
                                                    }
                                                    else
                                                    {
                                                        p.Set(p2.AsValueString());
                                                    }

                                                    break;
                                                // Copies the start level's elevation; a curve
                                                // without a start level parameter falls back to its
                                                // LevelId.
                                                case "CAx_Ebenenhöhenwert":
                                                    Parameter p4 =
                                            mepCurve.get_Parameter(
                                                BuiltInParameter.RBS_START_LEVEL_PARAM);

                                                    Level level1 = p4 != null
                                                        ? doc.GetElement(p4.AsElementId()) as Level
                                                        : doc.GetElement(mepCurve.LevelId) as Level;
                                                    // The value is written when the parameter is empty
                                                    // or when it differs from the elevation.
                                                    if (level1 != null && (!p.HasValue || !Util.IsEqual(p.AsDouble(), level1.Elevation)))
                                                    {
                                                        p.Set(level1.Elevation);
                                                    }
                                                    break;
                                                case "CAx_Versatzhöhe_Bauteil":
                                                    Parameter p3 = mepCurve.get_Parameter(BuiltInParameter.RBS_OFFSET_PARAM);
                                                    // A curve without an offset parameter gets 0.
                                                    var newValue = p3?.AsDouble() ?? 0;
                                                    if (!p.HasValue || !Util.IsEqual(p.AsDouble(), newValue))
                                                    {
                                                        p.Set(newValue);
                                                    }
                                                    break;
                                                default:
                                                    // On an added element the configured value
                                                    // overwrites whatever the parameter holds; the
                                                    // modified pass below only fills empty parameters.
                                                    if (p.StorageType == StorageType.Double)
                                                    {
                                                        // Text that does not parse throws, and the outer
                                                        // catch then skips the split handling below for this
                                                        // element.
                                                        p.Set(double.Parse(parameter.Item2));
                                                    }
                                                    else if (p.StorageType == StorageType.Integer)
                                                    {
                                                        p.Set(int.Parse(parameter.Item2));
                                                    }
                                                    else if (p.StorageType == StorageType.String)
                                                    {
                                                        p.Set(parameter.Item2);
                                                    }

                                                    break;
                                            }
                                        
                                    
                                }
                            }
                        }
                    }

                    // Only straight curves take part in split matching; a curve without a
                    // LocationCurve throws here.
                    LocationCurve lCurve = mepCurve.Location as LocationCurve;
                    if (lCurve.Curve is Line)
                    {
                        // Each deleted id from the same transaction is tried as the curve this
                        // element was split from.
                        foreach (
                            int mepCurveIdInt in
                            deletedIds.ToList().Select(x => x.IntegerValue))
                        {
                            // every opening described by its id
                            if (App.IdReference[project_guid].ContainsKey(mepCurveIdInt))
                            {
                                foreach (var openingIdReference in App.IdReference[project_guid][mepCurveIdInt])
                                {
                                    IntersectionResultArray intersectionResultArray;


                                    // check if this added mep curve lies on the axis of the deleted one (a piece of a split)
                                    SetComparisonResult comparison =
                                        Line.CreateUnbound(openingIdReference.StartPoint, openingIdReference.Direction)
                                            .Intersect(lCurve.Curve, out intersectionResultArray);
                                    // Example: a 10 m duct split into two 5 m pieces; each piece
                                    // lies on the old unbound axis, so the comparison gives one of
                                    // these three results, while a piece off that axis does not
                                    // match and is skipped.
                                    if (comparison == SetComparisonResult.Superset ||
                                        comparison == SetComparisonResult.Subset ||
                                        comparison == SetComparisonResult.Equal)
                                    {
                                        ElementId openingId = new ElementId(openingIdReference.OpeningId);
                                        if (doc.GetElement(openingId) is FamilyInstance opening)
                                        {
                                            // IsValid is false when the opening holds no entity of
                                            // this schema; such an opening is not linked to the
                                            // new piece.
                                            Schema schema = ElementSchemaHelper.GetElementSchema();
                                            Entity entity = opening.GetEntity(schema);
                                            if (entity.IsValid())
                                            {
                                                try
                                                {
                                                    // The stored ids are copied without InvalidElementId
                                                    // entries, and the added piece is then appended to
                                                    // them.
                                                    List<ElementId> idList = new List<ElementId>();
                                                    IList<ElementId> openingIds =
                                                        entity.Get<IList<ElementId>>("ElementIdList");
                                                    if (openingIds != null)
                                                    {
                                                        foreach (ElementId oId in openingIds)
                                                        {
                                                            if (oId != ElementId.InvalidElementId)
                                                            {
                                                                idList.Add(oId);
                                                            }
                                                        }
                                                    }

                                                    idList.Add(elementId);

                                                    // A new entity replaces the stored one, so the
                                                    // opening's list now names the new piece as well as
                                                    // its earlier curves.
                                                    entity = new Entity(schema);
                                                    entity.Set<IList<ElementId>>("ElementIdList", idList);
                                                    opening.DeleteEntity(schema);
                                                    opening.SetEntity(entity);

                                                    // The piece takes over the deleted curve's
                                                    // references, so these openings stay reachable after
                                                    // the deleted pass removes the old key.
                                                    if (!App.IdReference[project_guid].ContainsKey(elementId.IntegerValue))
                                                    {
                                                        App.IdReference[project_guid].Add(elementId.IntegerValue,
                                                            App.IdReference[project_guid][mepCurveIdInt]);
                                                    }
                                                }
                                                catch (Exception ex)
                                                {
                                                    // A failure on one opening is traced, and the
                                                    // remaining references and deleted ids are still
                                                    // checked.
                                                    Trace.WriteLine(ex.Message);
                                                    Trace.WriteLine(ex.StackTrace);
                                                    Trace.Flush();
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }

                    App.RecalcOpening(doc, openingElementIds);
                }
                catch (Exception ex)
                {
                    // Per-element failures are only traced; no changes are rolled back here.
                    Trace.WriteLine(ex.Message);
                    Trace.WriteLine(ex.StackTrace);
                    Trace.Flush();
                }
            } // end foreach (ElementId elementId in addedIds)

            // ****************************************************************************
            foreach (ElementId elementId in deletedIds)
            {
                try
                {
                    // Deleted elements without opening references, including every non-curve
                    // element, are skipped.
                    if (!App.IdReference[project_guid].ContainsKey(elementId.IntegerValue))
                    {
                        continue;
                    }
                    foreach (var openingIdReference in App.IdReference[project_guid][elementId.IntegerValue])
                    {

                        ElementId openingElementId = new ElementId(openingIdReference.OpeningId);
                        // Openings that no longer exist in the document are skipped.
                        if (doc.GetElement(openingElementId) is FamilyInstance opening)
                        {
                            // An opening whose "CAx Autoupdate" is empty or 0 is neither
                            // recalculated nor deleted, but the reference key is still removed
                            // below.
                            if (opening.ParametersMap.Contains("CAx Autoupdate"))
                            {
                                Parameter autoupdate = opening.ParametersMap["CAx Autoupdate"];
                                if (!autoupdate.HasValue || autoupdate.AsInteger() == 0)
                                {
                                    continue;
                                }
                            }


                            Schema schema = ElementSchemaHelper.GetElementSchema();
                            Entity entity = opening.GetEntity(schema);
                            var idList = new List<ElementId>();
                            // Schema is null when the opening has no entity; the id list then
                            // stays empty and the opening is deleted below.
                            if (entity.Schema != null)
                            {
                                IList<ElementId> openingElementIds =
                                    entity.Get<IList<ElementId>>("ElementIdList");
                                foreach (ElementId oId in openingElementIds)
                                {
                                    if (oId != ElementId.InvalidElementId)
                                    {
                                        idList.Add(oId);
                                    }
                                }
                            }

                            // The use set from OpeningUtil drives both text parameters; when it is
                            // null, both are left unchanged.
                            HashSet<string> USE = OpeningUtil.GetOpeningUseSet(doc, opening);
                            if (USE != null)
                            {
                                Parameter p = opening.LookupParameter("CAx Nutzung");
                                if (p != null)
                                {
                                    string s = p.AsString();
                                    // "CAx Nutzung" is filled only when it is empty or holds "X";
                                    // for a use set {A, B} it becomes "A,B", in the set's
                                    // enumeration order.
                                    if (!p.HasValue || s == string.Empty || s.Equals("X"))
                                        p.Set(string.Join(",", USE.ToArray()));
                                }
                                // "CAx_Gewerk" is always overwritten with the joined use set.
                                p = opening.LookupParameter("CAx_Gewerk");
                                if (p != null)
                                    p.Set(string.Join(",", USE.ToArray()));
                            }

                            // if there are associated pipes, update them
                            if (idList.Count > 0)
                            {
                                // A list that still names any curve, such as a split piece
                                // appended by the added pass, keeps the opening, which is then
                                // recalculated on its own; an empty list means the opening is
                                // deleted.
                                List<ElementId> list = new List<ElementId>()
                                {
                                    openingElementId
                                };
                                // update
                                App.RecalcOpening(doc, list);
                                logger.DebugFormat("recalc opening");

                            }
                            else //occurs when only openings are removed               
                            {
                                // don't forget to delete the opening itself
                                doc.Delete(openingElementId);
                                logger.DebugFormat("deleted: {0}", openingElementId.IntegerValue.ToString());
                            }
                        }
                    }

                    // Reached only when every reference was handled without an exception; after a
                    // failure the key stays in App.IdReference.
                    App.IdReference[project_guid].Remove(elementId.IntegerValue); //remove references
                }
                catch (Exception ex)
                {
                    Trace.WriteLine(ex.Message);
                    Trace.WriteLine(ex.StackTrace);
                    Trace.Flush();
                }
            }

            // ******************************************************************************************
            // modified elements are: changed by move, orientation change, offset change etc.
            foreach (ElementId elementId in modifiedIds)
            {
                try
                {
                    // Modified elements that are not MEP curves are ignored.
                    Element mc = doc.GetElement(elementId);
                    MEPCurve mepCurve = mc as MEPCurve;
                    if (mepCurve != null)
                    {
                        // ******************************************************************
                        // MEP Curve is modified but not yet connected to an opening (i.e. open with parameter openings)
                        if (!App.IdReference[project_guid].ContainsKey(elementId.IntegerValue))
                        {

                            // A curve that has no opening yet only gets its configured parameters
                            // refreshed, following the same rules as the added pass except where
                            // noted.
                            if (Data.FamilyParameters.ContainsKey(mepCurve.Category.Name))
                            {
                                if (Data.FamilyParameters[mepCurve.Category.Name] != null)
                                {
                                    foreach (
                                        Tuple<string, string> parameter in
                                        Data.FamilyParameters[mepCurve.Category.Name])
                                    {
                                        Parameter p = mepCurve.LookupParameter(parameter.Item1);
                                        if (p != null)
                                        {
                                            string name = p.Definition.Name;
                                            switch (name)
                                            {
                                                case "CAx_Trassenbezugsebene":
                                                    Parameter p2 =
                                                        mepCurve.get_Parameter(
                                                            BuiltInParameter.RBS_START_LEVEL_PARAM);
                                                    Level level = doc.GetElement(p2.AsElementId()) as Level;

                                                    if (level != null && level.LookupParameter("CAx_Bezugshöhenwert") != null)
                                                    {
                                                        Parameter param = level.LookupParameter("CAx_Bezugshöhenwert");
                                                        if (param.HasValue && param.StorageType == StorageType.Double)
                                                        {
                                                            if (
                                                                !Util.IsEqual(p.AsDouble(),
                                                                    param.AsDouble()))
                                                            {
                                                                p.Set(param.AsDouble());
                                                                // This continue moves on to the next configured
                                                                // parameter, which has the same effect as break
                                                                // because nothing follows the switch; equal values
                                                                // fall through to the break below.
                                                                continue;
                                                            }
                                                            
                                                        }
                                                        else if (!param.HasValue)
                                                        {
                                                            p.Set(p2.AsValueString());
                                                            continue;
                                                        }
                                                        else if (param.StorageType == StorageType.String)
                                                        {
                                                            p.Set(param.AsString());
                                                            continue;
                                                        }
                                                    }
                                                    else
                                                    {
                                                        p.Set(p2.AsValueString());
                                                        continue;
                                                    }

                                                    break;
                                                case "CAx_Ebenenhöhenwert":
                                                    Parameter p4 =
                                                        mepCurve.get_Parameter(
                                                            BuiltInParameter.RBS_START_LEVEL_PARAM);
                                                    Level lvl =
                                                        p4 != null
                                                            ? doc.GetElement(p4.AsElementId()) as Level
                                                            : doc.GetElement(
                                                                mepCurve.LevelId) as Level;

                                                    // Unlike the added pass, an empty parameter is
                                                    // compared as it reads and is not filled for that
                                                    // reason alone.
                                                    if (lvl != null && !Util.IsEqual(p.AsDouble(), lvl.Elevation))
                                                    {
                                                        p.Set(lvl.Elevation);
                                                    }

                                                    break;
                                                case "CAx_Versatzhöhe_Bauteil":
                                                    Parameter p3 = mepCurve.get_Parameter(
                                                        BuiltInParameter.RBS_OFFSET_PARAM);
                                                    // A curve without an offset parameter is treated as
                                                    // having offset 0.
                                                    double newValue = p3?.AsDouble() ?? 0;
                                                    if (!Util.IsEqual(p.AsDouble(), newValue))
                                                    {
                                                        p.Set(newValue);
                                                    }
                                                    break;
                                                default:
                                                    // The configured value is a default: it fills only a
                                                    // parameter still empty, so a value the user set stays.
                                                    if (p.HasValue && (p.StorageType != StorageType.String || !string.IsNullOrEmpty(p.AsString())))
                                                        break;
                                                    if (p.StorageType == StorageType.Double)
                                                    {
                                                        p.Set(double.Parse(parameter.Item2));
                                                    }
                                                    else if (p.StorageType == StorageType.Integer)
                                                    {
                                                        p.Set(int.Parse(parameter.Item2));
                                                    }
                                                    else if (p.StorageType == StorageType.String)
                                                    {
                                                        p.Set(parameter.Item2);
                                                    }

                                                    break;
                                            }
                                        }
                                    }
                                }
                            }

                            // An unlinked curve gets no opening recalculation.
                            continue;
                        }
                        // ******************************************************************

                        // update the placement points of the opening to conform the changed location of the connector`s
                        IList<ElementId> openingElementIds = new List<ElementId>();
                        // The start point and direction are refreshed here, so later split tests
                        // use the run's current axis. The cast to Line throws for a curved
                        // element, and the catch then skips it.
                        foreach (OpeningIdReference reference in App.IdReference[project_guid][elementId.IntegerValue])
                        {
                            reference.StartPoint = ((mepCurve.Location as LocationCurve).Curve as Line).Origin;
                            reference.Direction = ((mepCurve.Location as LocationCurve).Curve as Line).Direction;
                            openingElementIds.Add(new ElementId(reference.OpeningId));
                        }

                        // Use parameters are refreshed only when the curve's length changed; the
                        // recalculation after this block runs on every modification of a linked
                        // curve, and it is also given the modified curve's id.
                        if (uData.IsChangeTriggered(elementId, Element.GetChangeTypeParameter(new ElementId(BuiltInParameter.RBS_ELEM_LENGTH_PARAM))))
                        {
                            // modify opening dimensions
                            Schema schema = ElementSchemaHelper.GetElementSchema();
                            foreach (ElementId openingElementId in openingElementIds)
                            {
                                Element opElement = doc.GetElement(openingElementId);
                                if (opElement is FamilyInstance opening)
                                {
                                    Entity entity = opening.GetEntity(schema);
                                    if (entity.Schema != null)
                                    {
                                        IList<ElementId> openingIds =
                                            entity.Get<IList<ElementId>>("ElementIdList");
                                        IList<ElementId> newOpeningIds = new List<ElementId>();

                                        foreach (ElementId oId in openingIds)
                                        {
                                            if (oId != ElementId.InvalidElementId)
                                            {
                                                newOpeningIds.Add(oId);
                                            }
                                        }

                                        // A null use set makes Any() throw, and the outer catch
                                        // then skips the recalculation for this curve.
                                        var USE = OpeningUtil.GetOpeningUseSet(doc, opening);
                                        if (USE.Any())
                                        {
                                            Parameter p = opening.LookupParameter("CAx Nutzung");
                                            if (p != null)
                                            {
                                                string s1 = p.AsString();
                                                // "CAx Nutzung" follows the same
                                                // fill-only-if-empty-or-"X" rule as in the deleted
                                                // pass.
                                                if (!p.HasValue || s1 == string.Empty || s1.Equals("X"))
                                                    opening.LookupParameter("CAx Nutzung").Set(string.Join(",", USE.ToArray()));
                                            }

                                            p = opening.LookupParameter("CAx_Gewerk");
                                            if (p != null)
                                                p.Set(string.Join(",", USE.ToArray()));
                                            // The set is cleared once its values have been written
                                            // to the opening.
                                            USE.Clear();
                                        }
                                    }
                                }
                            }
                        }
                        // update the offset
                        App.RecalcOpening(doc, openingElementIds, elementId);
                    }
                }
                catch (Exception ex)
                {
                    // A failure for one modified element is traced, and the remaining ids are
                    // still processed.
                    Trace.WriteLine(ex.Message);
                    Trace.WriteLine(ex.StackTrace);
                    Trace.Flush();
                }
            }
        }
        #endregion
        public string GetAdditionalInformation()
        {
            // Description text that Revit shows for this updater.
            return "MEPCurve updater: updates all modified MEPCurves";
        }

        public ChangePriority GetChangePriority()
        {
            // The change priority group Revit uses to order this updater among the others.
            return ChangePriority.FloorsRoofsStructuralWalls;
        }

        public UpdaterId GetUpdaterId()
        {
            // Returns the id built in the constructor; it is null until an instance has been
            // created.
            return m_updaterId;
        }

        public string GetUpdaterName()
        {
            return "MEPCurve Updater";
        }
    }
}
