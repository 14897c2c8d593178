/*
 * Implements a Revit external command that places openings in walls, floors, ceilings and roofs.
 * Execute clears App.CreateAlignedOpenings and hands over to ExecuteCmd, which checks the licence
 * before Run does the work. Run loads the project identifier GUID, logging, families and data,
 * then picks one of four creation modes from flags on Data and runs it inside one assimilated
 * transaction group. GetPlanarFaces intersects channel elements with a wall solid to find matching
 * front and back faces. CreateRevitOpening builds a plain opening and stamps it with stored
 * element ids and shared parameters, while CreateHlsOpening resolves the host kind and forwards to
 * the wall or ceiling-and-floor helpers.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

using log4net.Config;

using Autodesk.Revit;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Structure;
using DalroMex;
using Autodesk.Revit.UI.Selection;
using System.Diagnostics;

using FormsApp = System.Windows.Forms.Application;

using MivaRia;
using Autodesk.Revit.UI;
using System.Runtime.InteropServices;
using MathNet.Spatial.Euclidean;
using SOLNENIA;

namespace MivaRia
{
    [Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)]
    public partial class CreateOpening : IExternalCommand
    {
        /// <summary>
        /// Unit factors: one foot is 0.3048 m and 304.8 mm, so a Revit internal length in feet
        /// times MM_IN_FEET gives millimetres, e.g. 2 ft × 304.8 = 609.6 mm.
        /// </summary>
        private const double PRECISION = 0.000001;
        private const double METERS_IN_FEET = 0.3048;
        private const double MM_IN_FEET = 304.8;

        /// <summary>
        /// P/Invoke into user32 that sets the title text of the window with the given handle.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        static extern int SetWindowText(IntPtr hWnd, string lpString);


        /// <summary>
        /// P/Invoke into user32 that looks up a child window of hwndParent by class name and window
        /// title, starting after hwndChildAfter.
        /// </summary>
        [DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter,
            string lpszClass, string lpszWindow);



        /// <summary>
        /// Holds the UIApplication of the latest run, set at the start of Run so static helpers can
        /// reach the session without it being passed around.
        /// </summary>
        public static UIApplication Uiapp { get; private set; }

        /// <summary>
        /// Entry point Revit calls for this command; it runs the normal, non-aligned variant.
        /// </summary>
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            // The flag is static, so it is reset here to stop a value left by an earlier aligned
            // run from switching this command's mode.
            App.CreateAlignedOpenings = false;
            return CreateOpening.ExecuteCmd(commandData, ref message, elements);
        }

        /// <summary>
        /// Maps a host reference to its WallCeilingData; CreateHlsOpening reads channel
        /// intersection faces from it for DirectShape hosts, so an entry keyed by the host's first
        /// reference must exist before that call, otherwise the lookup throws and the caller gets
        /// null.
        /// </summary>
        private static Dictionary<Reference, WallCeilingData> m_wallFloorChannelDict;
        /// <summary>
        /// Groups of host references paired with a point, the same shape as the wallFloorRefList
        /// argument of CreateHlsOpening.
        /// </summary>
        private static List<Tuple<XYZ, List<Reference>>> m_wallFloorGroupList;

        /// <summary>
        /// Shared project identifier, filled by Run from named storage and then passed to
        /// OpeningUtil.CreateIdReferenceList.
        /// </summary>
        public static Guid projectIdentifier_Guid;
        /// <summary>
        /// Licence gate in front of Run; with no valid licence it returns Cancelled without
        /// touching the document or starting any transaction.
        /// </summary>
        public static Result ExecuteCmd(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            if (!Manager.Instance.IsValidLicense(false))
            {
                return Result.Cancelled;
            }
            return Run(commandData);
        }

        /// <summary>
        /// The command after the licence check (normal or aligned, as App.CreateAlignedOpenings says).
        /// </summary>
        internal static Result Run(ExternalCommandData commandData)
        {
            var uiApp = commandData.Application;
            CreateOpening.Uiapp = uiApp;

            // All later steps work on the active document of the active UI document.
            var doc = uiApp.ActiveUIDocument.Document;

            const string PROJECT_IDENTIFIER_NAME = "GUID_project_identifier";

            // The GUID read from named storage lands in the static field, so it stays available to
            // code run after this command.
            NamedGuidStorage.Get(doc, PROJECT_IDENTIFIER_NAME, out projectIdentifier_Guid, true);

            // Logging configuration is read again from the file on every run.
            XmlConfigurator.Configure(new FileInfo(App.LogConfigFilePath));

            // The families are loaded first, so that a project's first run finds and picks them.
            Data.LoadWallandFamilies(doc);

            // If the data can't be obtained the command fails here, before any transaction group
            // is opened.
            if (!Data.ObtainData(commandData))
            {
                return Result.Failed;
            }

            // A failure while building the id reference list is only traced; the command still
            // goes on to create openings.
            try
            {
                OpeningUtil.CreateIdReferenceList(doc, projectIdentifier_Guid);
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message);
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Flush();
            }

            Element element = null;

            // Elements can't be picked in internal views, so the command stops with Cancelled
            // before any change is made.
            if (doc.ActiveView.ViewType == ViewType.Internal)
            {
                TaskDialog.Show("Error", "Cannot pick element in this view: " + doc.ActiveView.Name);
                return Result.Cancelled;
            }

            // The mode flags are tested in this order and the first true one wins: GroundPlanWall,
            // then Between2Levels, then LevelAndHeight, else the default mode. Assimilate merges
            // the inner transactions into one undo entry named by Start.
            if (Data.GroundPlanWall)
            {
                using (TransactionGroup tranGroup = new TransactionGroup(doc))
                {
                    tranGroup.Start("Create opening from Floorplan");
                    element = CreateOpeningFromFloorPlan(commandData);
                    tranGroup.Assimilate();
                }

                // A null element from the creator means nothing was placed, reported as Cancelled.
                return element != null ? Result.Succeeded : Result.Cancelled;
            }

            if (Data.Between2Levels)
            {
                using (TransactionGroup tranGroup = new TransactionGroup(doc))
                {
                    tranGroup.Start("Create opening between 2 levels");
                    element = CreateOpeningBetween2Levels(commandData);
                    tranGroup.Assimilate();
                }

                return element != null ? Result.Succeeded : Result.Cancelled;
            }

            if (Data.LevelAndHeight)
            {
                using (TransactionGroup tranGroup = new TransactionGroup(doc))
                {
                    tranGroup.Start("Create opening level and height");
                    element = CreateOpeningLevelAndHeight(commandData, Data.OpeningHeight);
                    tranGroup.Assimilate();
                }

                return element != null ? Result.Succeeded : Result.Cancelled;
            }

            // Default mode when none of the Data flags is set, again grouped so it undoes as one
            // step.
            using (TransactionGroup tranGroup = new TransactionGroup(doc))
            {
                tranGroup.Start("Create opening");
                element = CreateOpeningDefault(commandData);
                tranGroup.Assimilate();
            }

            return Result.Succeeded;
        }

        /// <summary>
        /// For each channel, intersects its element with wallSolid and, for every intersection
        /// solid, picks the planar face whose normal matches the wall's front plane and lies
        /// nearest to it, and likewise for the back plane. Only solids yielding both faces form a
        /// pair, and only channels with at least one pair are returned, each as a FaceListElement
        /// with index 0 plus the channel's element id. An exception ends the whole loop, so the
        /// list then holds only the channels handled before it.
        /// </summary>
        public static List<Tuple<FaceListElement, ElementId>> GetPlanarFaces(UIDocument uidoc,
            List<ChannelData> channels, Solid wallSolid, XYZ wallNormal)
        {
            var doc = uidoc.Document;
            var faceList = new List<Tuple<FaceListElement, ElementId>>();

            try
            {
                foreach (ChannelData channel in channels)
                {
                    Reference channelRef = channel.m_r;
                    // Channels with no reference, or one pointing at an invalid id, are skipped.
                    if (channelRef == null || channelRef.ElementId == ElementId.InvalidElementId)
                    {
                        continue;
                    }

                    Element channelEl = uidoc.Document.GetElement(channelRef);
                    var facePairs = new List<Tuple<PlanarFace, PlanarFace>>();
                    List<Solid> intersectionSolids;

                    // The intersection runs inside a short transaction that is committed before
                    // the faces are read.
                    using (Transaction tranIntersect = new Transaction(doc, "GetSolidIntersections"))
                    {
                        tranIntersect.Start();
                        intersectionSolids = BrarinixSolidUtils.GetSolidIntersections(doc.Application, channelEl, wallSolid);
                        tranIntersect.Commit();
                    }

                    // A channel that doesn't meet the wall solid adds nothing.
                    if (intersectionSolids.Count == 0)
                    {
                        continue;
                    }

                    Autodesk.Revit.DB.Plane frontPlane = null;
                    Autodesk.Revit.DB.Plane backPlane = null;

                    // Front and back planes come from the wall faces whose normals equal
                    // wallNormal or its negation; if several faces match, the last one found sets
                    // the plane.
                    foreach (Face wallFace in wallSolid.Faces)
                    {
                        PlanarFace wallPlanarFace = wallFace as PlanarFace;
                        if (wallPlanarFace == null)
                        {
                            continue;
                        }

                        if (wallPlanarFace.FaceNormal.IsAlmostEqualTo(wallNormal))
                        {
                            frontPlane = Autodesk.Revit.DB.Plane.CreateByNormalAndOrigin(wallPlanarFace.FaceNormal, wallPlanarFace.Origin);
                        }
                        else if (wallPlanarFace.FaceNormal.IsAlmostEqualTo(wallNormal.Negate()))
                        {
                            backPlane = Autodesk.Revit.DB.Plane.CreateByNormalAndOrigin(wallPlanarFace.FaceNormal, wallPlanarFace.Origin);
                        }
                    }

                    // Example: two intersection faces facing front at 0.02 ft and 0.5 ft from the
                    // front plane give frontFace = the 0.02 ft one, since each closer face
                    // replaces the stored one.
                    foreach (Solid intersectionSolid in intersectionSolids)
                    {
                        double frontDistance = double.MaxValue;
                        double backDistance = double.MaxValue;
                        PlanarFace frontFace = null;
                        PlanarFace backFace = null;

                        foreach (Face face in intersectionSolid.Faces)
                        {
                            // Curved faces of the intersection are ignored; only planar faces can
                            // be front or back faces.
                            if (face.GetType() != typeof(PlanarFace))
                            {
                                continue;
                            }

                            PlanarFace planarFace = face as PlanarFace;

                            if (planarFace.FaceNormal.IsAlmostEqualTo(frontPlane.Normal))
                            {
                                double distance = Math.Abs(frontPlane.SignedDistanceTo(planarFace.Origin));
                                if (frontDistance > distance)
                                {
                                    frontDistance = distance;
                                    frontFace = planarFace;
                                }
                            }
                            else if (planarFace.FaceNormal.IsAlmostEqualTo(backPlane.Normal))
                            {
                                double distance = Math.Abs(backPlane.SignedDistanceTo(planarFace.Origin));
                                if (backDistance > distance)
                                {
                                    backDistance = distance;
                                    backFace = planarFace;
                                }
                            }
                        }

                        if (frontFace != null && backFace != null)
                        {
                            facePairs.Add(new Tuple<PlanarFace, PlanarFace>(frontFace, backFace));
                        }
                    }

                    // Channels whose solids never gave a full front/back pair are left out of the
                    // result.
                    if (facePairs.Any())
                    {
                        faceList.Add(new Tuple<FaceListElement, ElementId>(new FaceListElement(0, facePairs), channelEl.Id));
                    }
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message);
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
            return faceList;
        }

       
        /// <summary>
        /// Creates a Revit opening in wallFloorEl from polygonMinMaxOffset and stores elIdlist on
        /// it in extensible storage. For a Wall, points 0 and 2 are used as the two opposite
        /// corners of a rectangular opening; for other hosts all four points form the closed loop
        /// 0→1→2→3→0, cut perpendicular to the face. Any exception returns null, and the
        /// transaction is then disposed without a commit, so its changes are rolled back.
        /// </summary>
        private static Element CreateRevitOpening(UIDocument uidoc, Element wallFloorEl, 
            IList<ElementId> elIdlist, List<XYZ> polygonMinMaxOffset)
        {
            Element element = null;

            try
            {
                var doc = uidoc.Document;

                Transform invTransform = Transform.Identity;

                invTransform = invTransform.Inverse;

                List<XYZ> polygonMinMaxOffsetINV = null;
                // The points pass through ApplyTransform with the inverse of the identity
                // transform before use.
                polygonMinMaxOffsetINV = ApplyTransform(polygonMinMaxOffset, invTransform);

                using (Transaction tranopening = new Transaction(doc))
                {
                    tranopening.Start("create opening 1");
                    if (wallFloorEl is Wall)
                    {
                        element = uidoc.Document.Create.NewOpening(wallFloorEl as Wall,
                            polygonMinMaxOffsetINV.ElementAt(0), polygonMinMaxOffsetINV.ElementAt(2));
                    }
                    else
                    {
                        CurveArray arrayHole = new CurveArray();

                        arrayHole.Append(Line.CreateBound(polygonMinMaxOffsetINV.ElementAt(0), polygonMinMaxOffsetINV.ElementAt(1)));
                        arrayHole.Append(Line.CreateBound(polygonMinMaxOffsetINV.ElementAt(1), polygonMinMaxOffsetINV.ElementAt(2)));
                        arrayHole.Append(Line.CreateBound(polygonMinMaxOffsetINV.ElementAt(2), polygonMinMaxOffsetINV.ElementAt(3)));
                        arrayHole.Append(Line.CreateBound(polygonMinMaxOffsetINV.ElementAt(3), polygonMinMaxOffsetINV.ElementAt(0)));

                        element = uidoc.Document.Create.NewOpening(wallFloorEl, arrayHole, true);
                    }

                    // If the schema defines ElementIdList, any entity already on the opening is
                    // deleted and a new one built, so the stored list is replaced by elIdlist
                    // rather than merged with it.
                    Schema schemaElId = ElementSchemaHelper.GetElementSchema();
                    Entity entity = element.GetEntity(schemaElId);

                    if (entity.Schema == null)
                    {
                        entity = new Entity(schemaElId);
                    }

                    if(entity.Schema.GetField("ElementIdList") != null)
                    {
                        element.DeleteEntity(schemaElId);
                        entity = new Entity(schemaElId);
                    }

                    entity.Set<IList<ElementId>>("ElementIdList", elIdlist);
                    element.SetEntity(entity);

                    // The sill height is copied into CAx_Versatzhöhe_Bauteil; without a sill
                    // height parameter 0 is written.
                    Parameter offsetParam = element.get_Parameter(BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM);
                    double offset = offsetParam?.AsDouble() ?? 0;

                    if (element.LookupParameter("CAx_Versatzhöhe_Bauteil") != null)
                    {
                        element.LookupParameter("CAx_Versatzhöhe_Bauteil").Set(offset);
                    }

                    // The level comes from the schedule level parameter when present, otherwise
                    // from the element's LevelId; its elevation is written only if a Level was
                    // found and the parameter exists.
                    Parameter floorLevelParameter = element.get_Parameter(BuiltInParameter.SCHEDULE_LEVEL_PARAM);
                    Level floorLevel = (null != floorLevelParameter)
                      ? doc.GetElement(floorLevelParameter.AsElementId()) as Level
                      : doc.GetElement(element.LevelId) as Level;

                    if (floorLevel != null && element.LookupParameter("CAx_Ebenenhöhenwert") != null)
                    {
                        element.LookupParameter("CAx_Ebenenhöhenwert").Set(floorLevel.Elevation);
                    }

                    // The use set is written comma-joined into both CAx Nutzung and CAx_Gewerk,
                    // e.g. {"A","B"} becomes "A,B"; a null set leaves both untouched.
                    HashSet<string> openingUseSet = OpeningUtil.GetOpeningUseSet(doc, element);

                    if (openingUseSet != null)
                    {
                        string[] openingUseArray = openingUseSet.ToArray();
                        Parameter param = element.LookupParameter("CAx Nutzung");

                        if (param != null)
                        {
                            param.Set(string.Join(",", openingUseArray));
                        }

                        param = element.LookupParameter("CAx_Gewerk");

                        if (param != null)
                        {
                            param.Set(string.Join(",", openingUseArray));
                        }
                    }

                    // The three comment parameters start out empty on each new opening.
                    if (element.LookupParameter("CAx_Architekt_Kommentar") != null)
                    {
                        element.LookupParameter("CAx_Architekt_Kommentar").Set(string.Empty);
                    }
                    if (element.LookupParameter("CAx_Tragwerk_Kommentar") != null)
                    {
                        element.LookupParameter("CAx_Tragwerk_Kommentar").Set(string.Empty);
                    }
                    if (element.LookupParameter("CAx_Gebäudetechnik_Kommentar") != null)
                    {
                        element.LookupParameter("CAx_Gebäudetechnik_Kommentar").Set(string.Empty);
                    }

                    tranopening.Commit();
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message);
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Flush();
                return null;
            }
            return element;
        }

        /// <summary>
        /// Resolves the host element and its transform from the first reference in
        /// wallFloorRefList.Item2, then branches on the host kind: a Wall, a floor, ceiling or
        /// roof, or a DirectShape categorised as wall, roof or floor. Any other host, and any
        /// exception, gives null. midPoint, width, height and thickness are passed through
        /// unchanged to the chosen helper.
        /// </summary>
        private static Element CreateHlsOpening(UIDocument uidoc,
            Tuple<XYZ, List<Reference>> wallFloorRefList,
            IList<ElementId> elIdlist,
            Level level, XYZ midPoint,
            double width, double height, double thickness)
        {
            Element opening = null;

            try
            {
                var doc = uidoc.Document;

                Transform wallTransform = Transform.Identity;

                Element wallEl;
                CAx_Util.GetWallOrCeilingElement(uidoc, wallFloorRefList.Item2.First(), out wallTransform, out wallEl);

                if (wallEl is Wall)
                {
                    Wall wall = wallEl as Wall;

                    Level curlevel = level;

                    // With no level given, the level of the active plan view is used; in any other
                    // view curlevel stays null and is passed on as null.
                    if (curlevel == null)
                    {
                        ViewPlan viewPlan = doc.ActiveView as ViewPlan;
                        if (viewPlan != null)
                        {
                            curlevel = doc.GetElement(viewPlan.GenLevel.Id) as Level;
                        }
                    }

                    opening = CreateWallHlsOpening(uidoc, elIdlist, midPoint, wall, wallTransform, curlevel, width, height, thickness);
                }
                else if (wallEl is CeilingAndFloor || wallEl is RoofBase)
                {
                    Level curlevel = level;

                    // The manufacturer parameter of the host's type becomes the family string,
                    // with "X" kept when it is missing or empty.
                    ElementId floorTypeId = wallEl.GetTypeId();
                    Element floorEl = wallEl.Document.GetElement(floorTypeId);
                    string family = "X";
                    Parameter floorFamilyParameter = floorEl.get_Parameter(BuiltInParameter.ALL_MODEL_MANUFACTURER);
                    Parameter paramHst = floorFamilyParameter;
                    if (null != floorFamilyParameter && !string.IsNullOrEmpty(paramHst.AsString()))
                    {
                        family = paramHst.AsString();
                    }

                    // Structural flag of the floor, 0 when the parameter is absent.
                    int chekHwgr = wallEl.get_Parameter(BuiltInParameter.FLOOR_PARAM_IS_STRUCTURAL)?.AsInteger() ?? 0;

                    opening = CreateCeilingAndFloorHlsOpening(uidoc, wallFloorRefList, elIdlist, midPoint, curlevel, 0, width, height, thickness, chekHwgr, family, null, null, 0);
                }
                else if (wallEl is DirectShape)
                {
                    // DirectShapes carry no wall or floor type, so the category decides which
                    // helper is used.
                    if (wallEl.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Walls)
                    {
                        // Edge loops of the first intersection face of the first channel stored
                        // for this host reference.
                        EdgeArrayArray edgeLoops = m_wallFloorChannelDict[wallFloorRefList.Item2.First()]
                            .m_channels.First().m_intersectionList.First().IntersectionFace.EdgeLoops;

                        // Only edges whose start and end Z are equal within the vertex tolerance
                        // compete for the lowest edge. If none qualifies, the first edge of the
                        // first loop is used.
                        double minZ = double.MaxValue;
                        Edge lowestEdge = edgeLoops[0][0];

                        foreach (EdgeArray edgeLoop in edgeLoops)
                        {
                            foreach (Edge edge in edgeLoop)
                            {
                                // Example: edges A (Z 3.0→3.0), B (1.0→2.0), C (1.0→1.0), D
                                // (1.0→1.0): A sets minZ 3.0, B is skipped because it isn't level,
                                // C sets minZ 1.0, and D loses the strict comparison, so C is
                                // kept.
                                double startZ = edge.Evaluate(0).Z;
                                if (startZ < minZ)
                                {
                                    double endZ = edge.Evaluate(1).Z;
                                    if (Math.Abs(endZ - startZ) < doc.Application.VertexTolerance)
                                    {
                                        minZ = startZ;
                                        lowestEdge = edge;
                                    }
                                }
                            }
                        }

                        XYZ startPoint = lowestEdge.Evaluate(0);
                        XYZ endPoint = lowestEdge.Evaluate(1);
                        // The lowest level edge serves as the baseline of the wall opening, passed
                        // with structural flag 0 and family "X".
                        Line line = Line.CreateBound(startPoint, endPoint);

                        Level openingLevel;
                        double levelDistance;
                        // The opening level is found from the edge's start point; the returned
                        // distance isn't used here.
                        OpeningUtil.GetLevel(doc, startPoint, out openingLevel, out levelDistance);

                        opening = CreateWallHlsOpening(uidoc, elIdlist, midPoint, line, openingLevel, width, height, thickness, 0, "X");
                    }
                    else if (wallEl.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Roofs
                        || wallEl.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Floors)
                    {
                        // Same search for the lowest level edge as in the wall branch, but here
                        // only its start point is used, to find the level.
                        EdgeArrayArray edgeLoops = m_wallFloorChannelDict[wallFloorRefList.Item2.First()]
                            .m_channels.First().m_intersectionList.First().IntersectionFace.EdgeLoops;

                        Edge lowestEdge = edgeLoops[0][0];
                        double minZ = double.MaxValue;

                        foreach (EdgeArray edgeLoop in edgeLoops)
                        {
                            foreach (Edge edge in edgeLoop)
                            {
                                double startZ = edge.Evaluate(0).Z;
                                if (startZ < minZ)
                                {
                                    double endZ = edge.Evaluate(1).Z;
                                    if (Math.Abs(endZ - startZ) < doc.Application.VertexTolerance)
                                    {
                                        minZ = startZ;
                                        lowestEdge = edge;
                                    }
                                }
                            }
                        }

                        XYZ startPoint = lowestEdge.Evaluate(0);

                        Level openingLevel;
                        double levelDistance;
                        OpeningUtil.GetLevel(doc, startPoint, out openingLevel, out levelDistance);

                        // Floor and roof shapes get structural flag 0 and family "X", as they have
                        // no type to read them from.
                        opening = CreateCeilingAndFloorHlsOpening(uidoc, wallFloorRefList, elIdlist, midPoint, openingLevel, 0, width, height, thickness, 0, "X", null, null, 0);
                    }
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message);
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Flush();
                return null;
            }
            return opening;
        }

        /// <summary>
        /// Overload for a real Wall: turns its location line into the host's coordinate space with
        /// mepTrans, reads the structural-significance flag and the type's manufacturer (default
        /// "X"), then forwards everything to the line-based overload.
        /// </summary>
        private static Element CreateWallHlsOpening(UIDocument uidoc,
            IList<ElementId> elIdlist,
            XYZ insertPoint, Wall wallEl, Transform mepTrans, Level openingLevel, double wStep, double hStep, double thickness)
        {
            var line = (wallEl.Location as LocationCurve).Curve as Line;
            // mepTrans is the transform returned by CAx_Util.GetWallOrCeilingElement, so the line
            // sits in the same space as the insert point.
            line = line.CreateTransformed(mepTrans) as Line;

            int chekMvwall = wallEl.get_Parameter(BuiltInParameter.WALL_STRUCTURAL_SIGNIFICANT).AsInteger();

            ElementId typeId = wallEl.GetTypeId();
            Element wallTypeEl = wallEl.Document.GetElement(typeId);
            string family = "X";
            Parameter wallTypeFamilyParameter = wallTypeEl.get_Parameter(BuiltInParameter.ALL_MODEL_MANUFACTURER);
            Parameter paramHst = wallTypeFamilyParameter;
            if (null != wallTypeFamilyParameter && !string.IsNullOrEmpty(paramHst.AsString()))
            {
                family = paramHst.AsString();
            }

            return CreateWallHlsOpening(uidoc, elIdlist, insertPoint, line, openingLevel, wStep, hStep, thickness, chekMvwall, family);
        }

    }
}
