/*
 * Keeps opening family instances in step with MEP curves as Revit reports added, deleted and
 * modified elements to this updater. Execute handles the three id sets in that order against
 * App.IdReference[myGUID], a map from a curve's integer id to an OpeningIdReference that holds the
 * curve's opening ids, its axis origin and direction, and an insulation flag. Added curves get
 * their configured parameters; a straight one lying on the axis of a curve deleted in the same
 * change joins that curve's openings, which is how a split run keeps its openings. Deleted curves
 * detach from their openings, and each opening is then recalculated or deleted. Modified curves
 * get their parameters refreshed or, if they carry openings, the openings recalculated.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using VelvaTro_Utils;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Application = Autodesk.Revit.ApplicationServices.Application;
using Document = Autodesk.Revit.DB.Document;
using Line = Autodesk.Revit.DB.Line;
using Transform = Autodesk.Revit.DB.Transform;
using DalroMex;
using Util = VelvaTro_Utils.Util;
using log4net;
using log4net.Config;
using static VelvaTro_Utils.ProjShar;
using static Openings.OpeningUtil;
using Autodesk.Revit.DB.Mechanical;

namespace Openings
{
  /// <summary>
  /// Revit calls Execute inside the transaction that made the change, so every Set and Delete below
  /// becomes part of that same change.
  /// </summary>
  public class MEPCurveUpdater : IUpdater
  {

    /// <summary>
    ///  Provides global logging. 
    /// </summary>
    static ILog logger = LogManager.GetLogger(typeof(MEPCurveUpdater));


    #region Variables
    private const double PRECISION = 0.000001;
    /// <summary>
    /// 0.3048 is the number of meters in one foot, and MM_IN_FEET is the same length in
    /// millimeters; Revit stores lengths internally in feet.
    /// </summary>
    private const double METERS_IN_FEET = 0.3048;
    private const double MM_IN_FEET = 304.8;
    /// <summary>
    /// Static, so each constructor call overwrites both fields for every instance, and GetUpdaterId
    /// returns the id built from the last AddInId passed in.
    /// </summary>
    static AddInId m_appId;
    static UpdaterId m_updaterId;
    #endregion

    #region Constructor
    public MEPCurveUpdater(AddInId id)
    {
      m_appId = id;
      // A fixed GUID gives this updater the same id in every session.
      m_updaterId = new UpdaterId(m_appId, new Guid("C95976B7-12D7-4AE6-AE93-92F3F7F12ACC"));
    }
    #endregion

    public void Execute(UpdaterData uData)
    {
      Document doc = uData.GetDocument();
      string myGUID_name = "GUID_project_identifier";
      Guid myGUID = Guid.Empty;
      // Fills myGUID from the document; the GUID selects this project's entry in App.IdReference,
      // so every lookup below depends on it.
      NamedGuidStorage.Get(doc, myGUID_name, ref myGUID, true);


      // The log configuration is reloaded from file on every Execute call.
      XmlConfigurator.Configure(new System.IO.FileInfo(App.LogConfigFilePath));

      // When ObtainData fails nothing is processed, not even deletions.
      if (!Data.ObtainData(doc)) return;

      Application app = doc.Application;

      ICollection<ElementId> added = uData.GetAddedElementIds();
      ICollection<ElementId> deleted = uData.GetDeletedElementIds();
      ICollection<ElementId> modified = uData.GetModifiedElementIds();


      // The product is zero when either set is empty. For example, 2 added and 0 deleted with
      // Autoupdate off returns here, and the modified ids are then skipped as well. With 1 added
      // and 1 deleted, processing goes on whatever Autoupdate is.
      if (added.Count * deleted.Count == 0 && !Data.Autoupdate) return;

      

      foreach(ElementId id in added)
      {
        // Each added element has its own try, so one failing element is traced and the loop moves
        // on to the next.
        try
        {
          MEPCurve cur = doc.GetElement(id) as MEPCurve;
          if(cur != null)
          {
            IList<ElementId> holeIds = new List<ElementId>();
            // Insulation or lining: it takes no parameters and no recalculation, and is only
            // linked to its host's openings.
            if (cur is InsulationLiningBase ins)
            {
              Element host = doc.GetElement(ins.HostElementId);
              // A lining whose host has no reference entry is ignored.
              if (!App.IdReference[myGUID].ContainsKey(host.Id.IntegerValue))
                continue;

              OpeningIdReference opIdRef = App.IdReference[myGUID][host.Id.IntegerValue];
              if (host is MEPCurve)
              {
                // The host's stored axis is refreshed from its current line so that later split
                // tests use its present position.
                opIdRef.StartPoint = ((host.Location as LocationCurve).Curve as Line).Origin;
                opIdRef.Direction = ((host.Location as LocationCurve).Curve as Line).Direction;
              }

              foreach (int ids in opIdRef.OpeningIds)
              {
                holeIds.Add(new ElementId(ids));
              }
              foreach(ElementId eid in holeIds)
              {
                // The lining is registered once, and only if at least one of the host's openings
                // still exists as a FamilyInstance.
                if (doc.GetElement(eid) is FamilyInstance && !App.IdReference[myGUID].ContainsKey(id.IntegerValue))
                {
                  App.IdReference[myGUID][host.Id.IntegerValue].IsInsulation = true;
                  // The lining id is stored with the host's reference and IsInsulation is set.
                  // When the lining is later deleted, the deleted loop finds this entry and the
                  // flag stops it from recalculating the host's openings.
                  App.IdReference[myGUID].Add(id.IntegerValue, App.IdReference[myGUID][host.Id.IntegerValue]);
                }
              }

              // Skips parameter setting, split detection and RecalcOpening for linings.
              continue;
            }


            #region Set MEPCurve size params
            Element el = cur as Element;
            ParameterSet curParams = el.Parameters;
            // Runs before the configured parameters, so the medium parameter is set even for
            // categories with no configuration.
            Set_ModelTypeCommentsParam(doc, id);
            // FamilyParameters is keyed by category name. Each tuple holds a parameter name and a
            // value text, and only the default branch uses that text.
            if (
                Data.FamilyParameters.ContainsKey(el.Category.Name)
            && Data.FamilyParameters[el.Category.Name] != null)
            {
              foreach (Tuple<string, string> tup in Data.FamilyParameters[el.Category.Name])
              {
                Parameter param = el.LookupParameter(tup.Item1);
                if (param != null)
                {
                  switch (param.Definition.Name)
                  {
                  case "CAx_Trassenbezugsebene":
                    #region Trassen-Bezugsebene
                    // CAx_Trassenbezugsebene takes the start level's CAx_Bezugshöhenwert when that
                    // level has it with a value. A double is written only when it differs, and a
                    // string is always written. In every other case the start level's display
                    // string is written.
                    Parameter pl = el.get_Parameter(BuiltInParameter.RBS_START_LEVEL_PARAM);
                    Level level = doc.GetElement(pl.AsElementId()) as Level;
                    if (level != null)
                    {
                      if (level.LookupParameter("CAx_Bezugshöhenwert") != null)
                      {
                        Parameter bpl = level.LookupParameter("CAx_Bezugshöhenwert");
                        if (bpl.HasValue)
                        {
                          if (bpl.StorageType == StorageType.Double)
                          {
                            if (!VelvaTro_Utils.Util.IsEqual(param.AsDouble(), bpl.AsDouble()))
                            {
                              param.Set(bpl.AsDouble());
                            }
                          }
                          else if (bpl.StorageType == StorageType.String)
                          {
                            param.Set(bpl.AsString());
                          }
                        }
                        else
                          param.Set(pl.AsValueString());
                      }
                      else
                      {
                        param.Set(pl.AsValueString());
                      }
                    }
                    else
                    {
                      param.Set(pl.AsValueString());
                    }
                    break;
                    #endregion
                  case "CAx_Ebenenhöhenwert":
                    #region Ebenenhöhenwert
                    Parameter p = el.get_Parameter(BuiltInParameter.RBS_START_LEVEL_PARAM);
                    // Falls back to the element's LevelId only when there is no start-level
                    // parameter.
                    Level lvl = p != null ?
                      doc.GetElement(p.AsElementId()) as Level
                      : doc.GetElement(el.LevelId) as Level;
                    double newValue = lvl != null ? lvl.Elevation : 0;
                    double curValue = param.AsDouble();

                    // Written only when a level was found, and then only if the parameter is empty
                    // or differs from the elevation.
                    if (lvl != null)
                      if (!param.HasValue || !Util.IsEqual(curValue, newValue))
                        param.Set(newValue);
                    break;
                    #endregion
                  case "CAx_Versatzhöhe_Bauteil":
                    #region Versatzhöhe_Bauteil
                    Parameter leparam = el.get_Parameter(BuiltInParameter.RBS_OFFSET_PARAM);
                    curValue = param.AsDouble();

                    // Copies the element's offset; 0 is used when the element has no offset
                    // parameter.
                    newValue = leparam != null ? leparam.AsDouble() : 0;

                    if (!param.HasValue || !Util.IsEqual(param.AsDouble(), newValue))
                      param.Set(newValue);
                    break;
                    #endregion
                  case "CAx_KA-Fläche":
                    #region Outer Surface Parameter
                    // CAx_KA-Fläche is the outer surface area, applied only to straight ducts.
                    Duct d = el as Duct;
                    // Inside the switch, continue jumps to the next configured parameter, not out
                    // of the element.
                    if (d == null)
                      continue;
                    Parameter outerParam = el.LookupParameter("CAx_KA-Fläche");
                    if (outerParam == null)
                    {
                      continue;
                    }

                    ConnectorSet cs = d.ConnectorManager.Connectors;
                    if (cs.IsEmpty || cs.Size <= 0)
                      continue;

                    LocationCurve locCurve = el.Location as LocationCurve;
                    if (!(locCurve.Curve is Line))
                      continue;

                    // The profile is read from the first End connector; if there is none, First
                    // throws and the outer catch leaves the rest of this element.
                    Connector con = cs.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList().First();
                    double length = locCurve.Curve.Length;
                    if (outerParam.StorageType == StorageType.Double)
                    {

                      if (con.Shape == ConnectorProfileType.Round)
                      {
                        // A round duct gives length × circumference. For example, radius 0.5 ft
                        // and length 10 ft give 10 × 0.5 × 2π ≈ 31.42 sq ft.
                        outerParam.Set(length * con.Radius * 2 * Math.PI);
                      }
                      else if (con.Shape == ConnectorProfileType.Rectangular)
                        outerParam.Set(length * (2 * (con.Width) + 2 * (con.Height)));

                    }
                    break;
                    #endregion
                  default:
                    // In the added branch the configured value overwrites whatever the parameter
                    // holds, parsed to match its storage type.
                    if (param.StorageType == StorageType.Double)
                      param.Set(double.Parse(tup.Item2));
                    else if (param.StorageType == StorageType.Integer)
                      param.Set(int.Parse(tup.Item2));
                    else if (param.StorageType == StorageType.String)
                      param.Set(tup.Item2);
                    break;
                  }
                }
              }
            }

            #endregion
            LocationCurve created = el.Location as LocationCurve;

            // Split detection runs only for straight curves. Each id deleted in this same change
            // that has a reference entry is tested.
            if (created.Curve is Line)
              foreach (int id_deleted in deleted.ToList().Select(x => x.IntegerValue))
              {
                if (App.IdReference[myGUID].ContainsKey(id_deleted))
                {
                  OpeningIdReference opRef = App.IdReference[myGUID][id_deleted];
                  IntersectionResultArray intersects;
                  // Superset (or Subset, Equal) on an unbound line means the new curve lies on the
                  // old axis, so it is a piece of the deleted run; a crossing run gives Overlap.
                  SetComparisonResult comparison = Line.CreateUnbound(opRef.StartPoint, opRef.Direction).Intersect(created.Curve, out intersects);
                  if (comparison == SetComparisonResult.Superset || comparison == SetComparisonResult.Subset || comparison == SetComparisonResult.Equal)
                  {
                    // Every opening of the deleted run that still exists gets the new piece added
                    // to its linked-element list.
                    foreach (int opID in opRef.OpeningIds)
                    {
                      ElementId eid = new ElementId(opID);
                      if (
                          doc.GetElement(eid) is FamilyInstance fi
                       )
                      {
                        Schema schema = ElementSchemaHelper.GetElementSchema();
                        Entity ent = fi.GetEntity(schema);
                        // Openings without a valid entity in the element schema are left
                        // unchanged.
                        if (ent.IsValid())
                        {
                          try
                          {
                            // The list is rebuilt from the stored ids with invalid ones dropped,
                            // and the new curve id is appended.
                            List<ElementId> clones = new List<ElementId>();
                            IList<ElementId> elementIdList = ent.Get<IList<ElementId>>("ElementIdList");
                            if (elementIdList != null)
                            {
                              foreach (ElementId eidx in elementIdList)
                              {
                                if (eidx != ElementId.InvalidElementId)
                                  clones.Add(eidx);
                              }
                            }
                            clones.Add(id);
                            ent = new Entity(schema);
                            ent.Set<IList<ElementId>>("ElementIdList", clones);
                            // The old entity is removed and the new one set, so the opening ends
                            // up with exactly the rebuilt list.
                            fi.DeleteEntity(schema);
                            fi.SetEntity(ent);

                            // The new piece is registered with the deleted run's reference, so
                            // later edits or deletions of the piece reach the same openings.
                            if (!App.IdReference[myGUID].ContainsKey(id.IntegerValue))
                              App.IdReference[myGUID].Add(id.IntegerValue, App.IdReference[myGUID][id_deleted]);
                          }
                          catch (Exception exc)
                          {
                            Trace.WriteLine(exc.Message);
                            Trace.WriteLine(exc.StackTrace);
                            Trace.Flush();
                          }
                        }

                      }
                    }
                  }
                }
              }


            // holeIds is filled only in the lining branch, which has already continued, so here it
            // is still the empty list created above.
            App.RecalcOpening(doc, holeIds);
          }
        }
        catch (Exception exc)
        {
          Trace.WriteLine(exc.Message);
          Trace.WriteLine(exc.StackTrace);
          Trace.Flush();
        }
      }

      // Deleted curves: each opening is detached from the curve, then recalculated or removed.
      foreach (ElementId id in deleted)
      {
        try
        {
          // Curves without a reference entry never had openings and are ignored.
          if (!App.IdReference[myGUID].ContainsKey(id.IntegerValue))
            continue;
          OpeningIdReference opIdRef = App.IdReference[myGUID][id.IntegerValue];
          if (opIdRef.OpeningIds.Any())
          {
            foreach (int ids in opIdRef.OpeningIds)
            {
              ElementId holeId = new ElementId(ids);
              if (doc.GetElement(holeId) is FamilyInstance fi)
              {
                if (fi.ParametersMap.Contains("CAx Autoupdate"))
                {
                  Parameter autoupdateParam = fi.ParametersMap["CAx Autoupdate"];

                  // An opening whose CAx Autoupdate is missing a value or is 0 is left as it is,
                  // neither recalculated nor deleted.
                  if (!autoupdateParam.HasValue || autoupdateParam.AsInteger() == 0)
                    continue;
                }

                Schema schema = ElementSchemaHelper.GetElementSchema();
                Entity ent = fi.GetEntity(schema);
                ICollection<ElementId> clones = new List<ElementId>();
                // When the opening has no entity in the schema, clones stays empty and the opening
                // is deleted further down.
                if (ent.Schema != null)
                {
                  IList<ElementId> elementIdList = ent.Get<IList<ElementId>>("ElementIdList");
                  foreach (ElementId eid in elementIdList)
                  {
                    if (eid != ElementId.InvalidElementId)
                      clones.Add(eid);
                  }
                }

                HashSet<string> useSet = GetOpeningUseSet(doc, fi);
                if (useSet != null)
                {
                  Parameter prm = fi.LookupParameter("CAx Nutzung");
                  if (prm != null)
                  {
                    string val = prm.AsString();
                    // The use parameter is filled only when it is empty or holds the placeholder
                    // "X", the same placeholder Set_ModelTypeCommentsParam writes. CAx_Gewerk is
                    // always overwritten.
                    if (!prm.HasValue || val == String.Empty || val.Equals("X"))
                    {
                      prm.Set(String.Join(",", useSet.ToArray()));
                    }
                  }
                  prm = fi.LookupParameter("CAx_Gewerk");
                  if (prm != null)
                  {
                    prm.Set(String.Join(",", useSet.ToArray()));
                  }
                }
                // An opening still linked to at least one valid element is recalculated; an
                // opening with no linked elements is deleted.
                if (clones.Count > 0)
                {
                  // Linings registered by the added branch carry IsInsulation, so deleting a
                  // lining never triggers a recalculation of its host's openings.
                  if (!App.IdReference[myGUID][id.IntegerValue].IsInsulation)
                  {
                    List<ElementId> cra = new List<ElementId>() { holeId };
                    App.RecalcOpening(doc, cra);
                    logger.DebugFormat("recalc opening", new object[] { });
                  }
                }
                else
                {
                  doc.Delete(holeId);
                  logger.DebugFormat("deleted: {0}", holeId.IntegerValue.ToString());
                }
              }
            }
          }
          // The entry is removed after its openings are handled, even when some were skipped for
          // Autoupdate.
          App.IdReference[myGUID].Remove(id.IntegerValue);
        }
        catch (Exception exc)
        {
          Trace.WriteLine(exc.Message);
          Trace.WriteLine(exc.StackTrace);
          Trace.Flush();
        }
      }

      // Modified curves: those without a reference entry only get their parameters refreshed;
      // those with one have their openings recalculated.
      foreach (ElementId id in modified)
      {
        try
        {
          MEPCurve cur = doc.GetElement(id) as MEPCurve;
          if (cur != null)
          {
            // Linings are not handled when modified.
            if (cur is InsulationLiningBase)
              continue;

            Set_ModelTypeCommentsParam(doc, id);

            #region Set MEPCurve size params
            // Only curves with no openings get their configured parameters refreshed.
            if (!App.IdReference[myGUID].ContainsKey(id.IntegerValue))
            {
              if (
                  Data.FamilyParameters.ContainsKey(cur.Category.Name)
              && Data.FamilyParameters[cur.Category.Name] != null)
              {
                foreach (Tuple<string, string> tup in Data.FamilyParameters[cur.Category.Name])
                {
                  Parameter param = cur.LookupParameter(tup.Item1);
                  if (param != null)
                  {
                    switch (param.Definition.Name)
                    {
                    case "CAx_Trassenbezugsebene":
                      #region Trassen-Bezugsebene
                      Parameter pl = cur.get_Parameter(BuiltInParameter.RBS_START_LEVEL_PARAM);
                      Level level = doc.GetElement(pl.AsElementId()) as Level;
                      if (level != null)
                      {
                        if (level.LookupParameter("CAx_Bezugshöhenwert") != null)
                        {
                          Parameter bpl = level.LookupParameter("CAx_Bezugshöhenwert");
                          if (bpl.HasValue)
                          {
                            if (bpl.StorageType == StorageType.Double)
                            {
                              if (!VelvaTro_Utils.Util.IsEqual(param.AsDouble(), bpl.AsDouble()))
                              {
                                param.Set(bpl.AsDouble());
                              }
                            }
                            else if (bpl.StorageType == StorageType.String)
                            {
                              param.Set(bpl.AsString());
                            }
                          }
                          else
                            param.Set(pl.AsValueString());
                        }
                        else
                        {
                          param.Set(pl.AsValueString());
                        }
                      }
                      else
                      {
                        param.Set(pl.AsValueString());
                      }
                      break;
                      #endregion
                    case "CAx_Ebenenhöhenwert":
                      #region Ebenenhöhenwert
                      Parameter p = cur.get_Parameter(BuiltInParameter.RBS_START_LEVEL_PARAM);
                      Level lvl = p != null ?
                        doc.GetElement(p.AsElementId()) as Level
                        : doc.GetElement(cur.LevelId) as Level;
                      double newValue = lvl != null ? lvl.Elevation : 0;
                      double curValue = param.AsDouble();

                      // Unlike the added branch, there is no HasValue check here: an empty
                      // parameter whose stored value equals the elevation is left as it is.
                      if (lvl != null)
                        if (!Util.IsEqual(curValue, newValue))
                          param.Set(newValue);
                      break;
                      #endregion
                    case "CAx_Versatzhöhe_Bauteil":
                      #region Versatzhöhe_Bauteil
                      Parameter leparam = cur.get_Parameter(BuiltInParameter.RBS_OFFSET_PARAM);
                      curValue = param.AsDouble();

                      newValue = leparam != null ? leparam.AsDouble() : 0;

                      if (!Util.IsEqual(param.AsDouble(), newValue))
                        param.Set(newValue);
                      break;
                      #endregion
                    case "CAx_KA-Fläche":
                      #region Outer Surface Parameter
                      Duct d = cur as Duct;
                      if (d == null)
                        continue;

                      Parameter outerParam = cur.LookupParameter("CAx_KA-Fläche");
                      if (outerParam == null)
                      {
                        continue;
                      }

                      ConnectorSet cs = d.ConnectorManager.Connectors;
                      if (cs.IsEmpty || cs.Size <= 0)
                        continue;

                      LocationCurve locCurve = cur.Location as LocationCurve;
                      if (!(locCurve.Curve is Line))
                        continue;

                      Connector con = cs.Cast<Connector>().Where(c => c.ConnectorType == ConnectorType.End).ToList().First();
                      double length = locCurve.Curve.Length;
                      if (outerParam.StorageType == StorageType.Double)
                      {

                        if (con.Shape == ConnectorProfileType.Round)
                        {
                          outerParam.Set(length * con.Radius * 2 * Math.PI);
                        }
                        else if (con.Shape == ConnectorProfileType.Rectangular)
                          outerParam.Set(length * (2 * (con.Width) + 2 * (con.Height)));

                      }
                      break;
                      #endregion
                    default:
                      // The configured value is a default: it fills only a parameter still empty,
                      // so a value the user set stays.
                      if (param.HasValue && (param.StorageType != StorageType.String || !string.IsNullOrEmpty(param.AsString())))
                        break;
                      if (param.StorageType == StorageType.Double)
                        param.Set(double.Parse(tup.Item2));
                      else if (param.StorageType == StorageType.Integer)
                        param.Set(int.Parse(tup.Item2));
                      else if (param.StorageType == StorageType.String)
                        param.Set(tup.Item2);
                      break;
                    }

                  }
                }
              }
              // Curves without openings stop here and never reach the opening code.
              continue;
            }
            #endregion
            #region Modify Openings
            //MEPCurve can handle modifying if width (widths of ducts and pipes) and
            //and/or height (ducts) change or if it is moved or if it is rotated
            IList<ElementId> hole_ids = new List<ElementId>();

            // The entry exists, as the check above confirms. Its reference stays shared with any
            // split pieces or linings registered under the same object.
            OpeningIdReference opIdRef = App.IdReference[myGUID][id.IntegerValue];
            // The origin and direction are refreshed here so that later split tests use the run's
            // current axis.
            opIdRef.StartPoint = ((cur.Location as LocationCurve).Curve as Line).Origin;
            opIdRef.Direction = ((cur.Location as LocationCurve).Curve as Line).Direction;

            foreach (int ids in opIdRef.OpeningIds)
            {
              hole_ids.Add(new ElementId(ids));
            }

            // A change of the curve's workset, shown by the partition parameter, refreshes each
            // opening's use and trade parameters before recalculation.
            if (uData.IsChangeTriggered(id, Element.GetChangeTypeParameter(new ElementId(BuiltInParameter.ELEM_PARTITION_PARAM))))
            {
              Schema schema = ElementSchemaHelper.GetElementSchema();
              foreach (ElementId eid in hole_ids)
              {
                if (doc.GetElement(eid) is FamilyInstance fi)
                {
                  Entity ent = fi.GetEntity(schema);
                  if (ent.Schema != null)
                  {
                    IList<ElementId> elementIdList = ent.Get<IList<ElementId>>("ElementIdList");
                    IList<ElementId> clones = new List<ElementId>();
                    foreach (ElementId cloneid in elementIdList)
                    {
                      if (cloneid != ElementId.InvalidElementId)
                      {
                        clones.Add(cloneid);
                      }
                    }
                    
                    HashSet<string> useSet = GetOpeningUseSet(doc, fi);
                    // The set is cleared after use; the opening's clone list collected above is
                    // not written back.
                    if (useSet.Any())
                    {
                      Parameter prm = fi.LookupParameter("CAx Nutzung");
                      if (prm != null)
                      {
                        string val = prm.AsString();
                        if (!prm.HasValue || val == String.Empty || val.Equals("X"))
                        {
                          fi.LookupParameter("CAx Nutzung").Set(String.Join(",", useSet.ToArray()));
                        }
                      }
                      prm = fi.LookupParameter("CAx_Gewerk");
                      if (prm != null)
                      {
                        prm.Set(String.Join(",", useSet.ToArray()));
                      }
                      useSet.Clear();
                    }
                  }
                }
              }

             

            }
            // Unlike the added branch, the modified curve's id is passed along with its opening
            // ids.
            App.RecalcOpening(doc, hole_ids, id);


            #endregion
          }

        }
        catch (Exception exc)
        {
          Trace.WriteLine(exc.Message);
          Trace.WriteLine(exc.StackTrace);
          Trace.Flush();
        }
      }
    }

    public string GetAdditionalInformation()
    {
      return "MEPCurve updater: updates all modified MEPCurves";
    }

    public ChangePriority GetChangePriority()
    {
      // The change priority Revit uses to order this updater relative to other updaters.
      return ChangePriority.FloorsRoofsStructuralWalls;
    }

    public UpdaterId GetUpdaterId()
    {
      // Returns the static id set by the latest constructor call.
      return m_updaterId;
    }

    public string GetUpdaterName()
    {
      return "MEPCurve Updater";
    }

    /// <summary>
    /// Copies the Type Comments of the curve's mechanical system type into CAx_Trasse_Medium, and
    /// writes "X" when the comments are empty. Curves with no system, or a system type that is not
    /// a MechanicalSystemType such as a piping system type, leave the parameter unchanged.
    /// Read-only or missing parameters are skipped as well.
    /// </summary>
    private void Set_ModelTypeCommentsParam(Document doc, ElementId id)
    {
      MEPCurve curve = doc.GetElement(id) as MEPCurve;

      
      if (curve != null)
      {
        MEPSystem system = curve.MEPSystem;
        if (system != null)
        {
          // The system type is resolved from the system's type id; the `as` cast gives null for
          // any other type class.
          MechanicalSystemType type = doc.GetElement(system.GetTypeId()) as MechanicalSystemType;
          if (type != null)
          {
            string typeComments = type.get_Parameter(BuiltInParameter.ALL_MODEL_TYPE_COMMENTS).AsString();
            Parameter param = curve.LookupParameter("CAx_Trasse_Medium");
            if (param != null && !param.IsReadOnly)
            {
              if (!String.IsNullOrEmpty(typeComments))
              {
                param.Set(typeComments);
              }
              else
                param.Set("X");
            }
          }
        }
      }
    }

  }
}
