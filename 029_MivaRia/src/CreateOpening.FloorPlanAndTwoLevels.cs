/*
 * Creates Revit openings through two entry points: a plan-view workflow and a two-level workflow.
 * In the plan-view path the user's picks define a horizontal base line and a width. Inside a
 * transaction that is later rolled back, a search box is built along that line. The elements the
 * user then picks are intersected with the box, and the side faces found on each element are
 * projected onto one side plane of the box, giving a U/V rectangle. CreateOpeningFamily then
 * places one opening per element, or one for all elements, depending on Data.OpeningCommonType.
 * Both paths read settings from the shared static Data object and store the application in the
 * static Uiapp field.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.IO;
using log4net;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB.Structure;
using MivaRia.Resources;
using VelvaTro_Utils;
using DalroMex;
using System.Windows.Forms;
using EvroTix;
using static MivaRia.Data;
using Path = System.IO.Path;
using SOLNENIA;


namespace MivaRia
{
    public partial class CreateOpening : IExternalCommand
    {
        /// <summary>
        /// Create an opening from a plan stat view
        /// </summary>
        /// <param name="commandData">Provides access to the Autodesk® Revit® UI.</param>
        /// <returns></returns>
        private static Element CreateOpeningFromFloorPlan(ExternalCommandData commandData)
        {
            // The application is kept in the class's static Uiapp field, shared with the other
            // parts of CreateOpening, before any settings are loaded.
            UIApplication uiApp = commandData.Application; Uiapp = uiApp;

            UIDocument uiDoc = uiApp.ActiveUIDocument;
            Document doc = uiDoc.Document;

            IList<Reference> selectedFaces = null;
            Element element = null;
            double side1Offset = 0;
            double side2Offset = 0;

            // Data has to be filled before the selection type, opening mode, levels and offsets
            // are read below; when ObtainData reports false, nothing is picked and the method
            // returns null.
            new Data(); if (!Data.ObtainData(commandData)) return null;

            Data.LoadWallandFamilies(doc);
            Selection sel = uiDoc.Selection;
            PlanarFace viewPlane = null;
            Line baseLine = null;
            Autodesk.Revit.DB.View g_view = doc.ActiveView;

            try
            {
                PickElements pickElement = new PickElements();

                // baseLevelId starts as the stored start level, but every pick below overwrites it
                // through its out parameter. After picking it names the level the pick reported,
                // while baseLevel keeps the start level.
                ElementId baseLevelId = StartLevelWD.LevelId;
                Level baseLevel = doc.GetElement(baseLevelId) as Level;
                // topLevel is used only for the height of the search box.
                Level topLevel = doc.GetElement(StopLevelWD.LevelId) as Level;


                if (Data.GroundPlanSelectionType == 0)
                {
                    // Ask user to select two horizontal parallel edges: channels in plan view
                    Curve firstDirection;
                    Curve secondDirection;
                    try
                    {
                        // A failed or cancelled pick is caught here, written to Trace, and ends
                        // the command with null before any transaction starts.
                        firstDirection = pickElement.PickOneElement(uiDoc, Resources.VelvaTro.SelectFirstParallelElement, out baseLevelId);
                        secondDirection = pickElement.PickOneElement(uiDoc, Resources.VelvaTro.SelectSecondParallelElement, out baseLevelId);
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(ex.Message);
                        Trace.WriteLine(ex.StackTrace);
                        Trace.Flush();
                        return null;
                    }

                    Util.FindAndSortLevels(doc);
                    // hStop is the picked level's elevation above the start level. For example, a
                    // pick reporting a level at 4.0 with the start level at 1.0 gives 3.0, and the
                    // base line built below is lowered by that amount.
                    double hStop = (doc.GetElement(baseLevelId) as Level).Elevation - baseLevel.Elevation;

                    // Only two straight edges give a centre line; otherwise baseLine stays null and
                    // the later use of its direction throws, which the outer catch turns into a
                    // null result.
                    if (firstDirection.GetType() == secondDirection.GetType() && firstDirection.GetType() == typeof(Line))
                    {
                        // The centre line passes through the midpoint of the two first end points
                        // and is parallel to the first edge. For parallel edges, each side offset
                        // is therefore half the gap: edges 0.6 apart give 0.3 and 0.3, and offset
                        // becomes 0.6 later.
                        Line centerLine = Line.CreateUnbound((firstDirection.GetEndPoint(0).Add(secondDirection.GetEndPoint(0))).Divide(2), firstDirection.GetEndPoint(1) - firstDirection.GetEndPoint(0));
                        side1Offset = centerLine.Distance(secondDirection.GetEndPoint(0));
                        side2Offset = centerLine.Distance(secondDirection.GetEndPoint(1));
                        // Projecting all four end points and sorting their parameters makes the
                        // base line span both edges along the centre line, whichever way each edge
                        // was drawn.
                        double[] lengthList = new double[] { centerLine.Project(firstDirection.GetEndPoint(0)).Parameter, centerLine.Project(firstDirection.GetEndPoint(1)).Parameter, centerLine.Project(secondDirection.GetEndPoint(0)).Parameter, centerLine.Project(secondDirection.GetEndPoint(1)).Parameter };
                        Array.Sort(lengthList);
                        XYZ centerLineMin = centerLine.Evaluate(lengthList[0], false);
                        XYZ centerLineMax = centerLine.Evaluate(lengthList[lengthList.Length - 1], false);
                        XYZ xyzVerticalOffset = new XYZ(0, 0, hStop);

                        // Subtracting the vertical offset moves both ends down by hStop, from the
                        // picked level toward the start level.
                        baseLine = Line.CreateBound(centerLineMin - xyzVerticalOffset, centerLineMax - xyzVerticalOffset);
                    }
                }
                else if (Data.GroundPlanSelectionType == 1)
                {
                    //Ask user to select 3 points (start point, end point,side offset point)
                    XYZ xyzStart;
                    XYZ xyzEnd;
                    XYZ xyzSide;
                    try
                    {
                        // Each picked point is flattened to the start level's elevation, so the
                        // line and the distance below are measured in one horizontal plane.
                        xyzStart = pickElement.PickOnePoint(uiDoc, Resources.VelvaTro.SelectStartPoint, out baseLevelId);
                        xyzStart = new XYZ(xyzStart.X, xyzStart.Y, baseLevel.Elevation);
                        xyzEnd = pickElement.PickOnePoint(uiDoc, Resources.VelvaTro.SelectEndPoint, out baseLevelId);
                        xyzEnd = new XYZ(xyzEnd.X, xyzEnd.Y, baseLevel.Elevation);
                        xyzSide = pickElement.PickOnePoint(uiDoc, Resources.VelvaTro.SelectDistPoint, out baseLevelId);
                        xyzSide = new XYZ(xyzSide.X, xyzSide.Y, baseLevel.Elevation);
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(ex.Message);
                        Trace.WriteLine(ex.StackTrace);
                        Trace.Flush();
                        return null;
                    }

                    Util.FindAndSortLevels(doc);
                    double hStop = (doc.GetElement(baseLevelId) as Level).Elevation - baseLevel.Elevation;

                    // The centre line runs through the midpoint of the start and side points,
                    // parallel to end-to-start. For example, start (0,0), end (10,0) and side
                    // (3,2) give the centre line y = 1, each side offset 1 and total width 2.
                    Line centerLine = Line.CreateUnbound((xyzStart.Add(xyzSide)).Divide(2), xyzStart - xyzEnd);
                    side1Offset = side2Offset = centerLine.Distance(xyzSide);
                    // Only the start and end points set the length of the base line; the side
                    // point sets only its width, so the example above yields a base line from
                    // (0,1) to (10,1).
                    double[] lengthList = new double[] { centerLine.Project(xyzStart).Parameter, centerLine.Project(xyzEnd).Parameter };
                    Array.Sort(lengthList);
                    XYZ centerLineMin = centerLine.Evaluate(lengthList[0], false);
                    XYZ centerLineMax = centerLine.Evaluate(lengthList[lengthList.Length - 1], false);

                    baseLine = Line.CreateBound(centerLineMin, centerLineMax);
                }

                using (Transaction createOpeningTransaction = new Transaction(doc, "Create detail curve"))
                {
                    // The transaction only hosts a temporary structural plan view and the geometry
                    // work. It is rolled back once the rectangles are computed, so neither the
                    // view nor anything else made here stays in the document.
                    createOpeningTransaction.Start();
                    FilteredElementCollector e = new FilteredElementCollector(doc);
                    // First throws when the document has no structural plan view family type, and
                    // the outer catch then returns null.
                    ViewFamilyType viewFamilyType = e.OfClass(typeof(ViewFamilyType)).Cast<ViewFamilyType>().First(vftype => vftype.ViewFamily == ViewFamily.StructuralPlan);
                    e.Dispose();

                    ViewPlan viewPlan = ViewPlan.Create(doc, viewFamilyType.Id, Data.StartLevelWD.LevelId);

                    double offset = side1Offset + side2Offset;
                    // xyzNormal is horizontal and perpendicular to the base line. The two planes
                    // lie offset/2 to each side with opposite normals, and only those normals are
                    // used, to recognise the box's two long faces. xyzNormal is reassigned later
                    // for face normals.
                    XYZ xyzNormal = baseLine.Direction.CrossProduct(XYZ.BasisZ).Normalize();
                    Plane planeSide1 = Plane.CreateByNormalAndOrigin(xyzNormal, baseLine.GetEndPoint(0) + (offset / 2) * xyzNormal);
                    Plane planeSide2 = Plane.CreateByNormalAndOrigin(planeSide1.Normal.Negate(), baseLine.GetEndPoint(0) - (offset / 2) * xyzNormal);
                    // The search box follows baseLine, is offset wide and reaches from the base level
                    // to the top level.
                    Solid solidElementSearch = BrarinixSolidUtils.CreateBox(viewPlan, baseLine, offset, topLevel.Elevation - baseLevel.Elevation);
                    ISelectionFilter selFilter = new ChannelSelectionFilter(doc);
                    //  Ask user to select an edge on the wall: channels in front view
                    selectedFaces = sel.PickObjects(ObjectType.Element, selFilter, Resources.VelvaTro.SelectChannels);

                    
                    // The corner projections are tracked as follows: min and minOper hold the
                    // smallest and largest U, and max and maxOper hold the smallest and largest V.
                    // Starting from the extreme doubles lets the first projected corner set all
                    // four.
                    double min = Double.MaxValue, max = Double.MaxValue, minOper = Double.MinValue, maxOper = Double.MinValue;
                    Transform trans = Transform.Identity;

                    PlanarFace faceSide1 = null, faceSide2 = null;
                    // We search for the side planar faces
                    foreach (GeometryObject gObj in solidElementSearch.Faces)
                    {
                        PlanarFace planarFace = gObj as PlanarFace;
                        if (planarFace != null)
                        {
                            if (planarFace.FaceNormal.IsAlmostEqualTo(planeSide1.Normal))
                            {
                                faceSide1 = planarFace;
                            }
                            else if (planarFace.FaceNormal.IsAlmostEqualTo(planeSide2.Normal))
                            {
                                faceSide2 = planarFace;
                            }
                        }
                    }
                    // In Standard mode each entry holds the rectangle as {smallest U, largest U,
                    // smallest V, largest V}, the opening position, and the id of its host
                    // element.
                    List<Tuple<double[], XYZ, ElementId>> floorFaceList = new List<Tuple<double[], XYZ, ElementId>>();

                    // elementIdList is filled only in Magic mode, where one opening receives every
                    // host id.
                    List<ElementId> elementIdList = new List<ElementId>();
                    List<Tuple<FaceListElement, ElementId>> faceListElementList = new List<Tuple<FaceListElement, ElementId>>();

                    foreach (Reference faceReference in selectedFaces)
                    {
                        if (faceReference != null
                            && faceReference.ElementId != ElementId.InvalidElementId)
                        {
                            // We search the element (wall)
                            Element hostElement = uiDoc.Document.GetElement(faceReference);

                            List<Intersection> intersections = null;
                            // Only picks whose element meets the search box give intersections;
                            // picks that do not are skipped silently.
                            CheckCollisionSolid(solidElementSearch, faceReference, out intersections);
                            if (intersections != null && intersections.Any())
                            {
                                // The first intersection face serves as the reference side and the
                                // second as the opposite side. At least two are needed: with only
                                // one, the second index throws and the outer catch returns null.
                                viewPlane = intersections[0].IntersectionFace as PlanarFace;
                                PlanarFace faceSide2Tmp = intersections[1].IntersectionFace as PlanarFace;

                                xyzNormal = viewPlane.ComputeNormal(new UV(viewPlane.Origin.X, viewPlane.Origin.Y));
                                // Each resulting solid is the part of the host element inside the
                                // search box and is searched separately for its two side faces.
                                List<Solid> solids = BrarinixSolidUtils.GetSolidIntersections(doc.Application, hostElement, solidElementSearch);

                                List<Tuple<PlanarFace, PlanarFace>> solidFaceList = new List<Tuple<PlanarFace, PlanarFace>>();
                                if (solids.Count > 0)
                                {
                                    // We search the maximun and minimun plane
                                    foreach (Solid solid in solids)
                                    {
                                        // Per solid, sideTotal1 and sideTotal2 keep the smallest
                                        // distance found so far to each side, so the face nearest
                                        // to each side wins.
                                        Double sideTotal1 = Double.MaxValue, sideTotal2 = Double.MaxValue;
                                        PlanarFace face1 = null;
                                        PlanarFace face2 = null;

                                        foreach (Face face in solid.Faces)
                                        {
                                            // Only faces whose runtime type is exactly PlanarFace
                                            // count. Faces with the same normal as viewPlane are
                                            // ranked by how far their origin lies from viewPlane;
                                            // the rest are tried against faceSide2Tmp's normal and
                                            // distance.
                                            if (face.GetType() == typeof(PlanarFace))
                                            {
                                                PlanarFace planarFace = face as PlanarFace;
                                                XYZ origin = planarFace.Origin;
                                                XYZ xyzTmp = planarFace.ComputeNormal(new UV(origin.X, origin.Y));
                                                xyzNormal = viewPlane.ComputeNormal(new UV(viewPlane.Origin.X, viewPlane.Origin.Y));
                                                if (xyzTmp.IsAlmostEqualTo(xyzNormal))
                                                {
                                                    Double distSide = viewPlane.Project(origin).Distance;
                                                    if (sideTotal1 > distSide)
                                                    {
                                                        sideTotal1 = distSide;
                                                        face1 = planarFace;
                                                    }
                                                }
                                                else
                                                {
                                                    xyzNormal = faceSide2Tmp.ComputeNormal(new UV(faceSide2Tmp.Origin.X, faceSide2Tmp.Origin.Y));
                                                    if (xyzTmp.IsAlmostEqualTo(xyzNormal))
                                                    {
                                                        Double distSide = faceSide2Tmp.Project(origin).Distance;
                                                        if (sideTotal2 > distSide)
                                                        {
                                                            sideTotal2 = distSide;
                                                            face2 = planarFace;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        // A solid contributes a pair only when both sides were
                                        // found, and a host is recorded only when at least one of
                                        // its solids did.
                                        if (face1 != null && face2 != null)
                                        {
                                            solidFaceList.Add(new Tuple<PlanarFace, PlanarFace>(face1, face2));
                                        }
                                    }
                                    if (solidFaceList.Any())
                                    {
                                        // The host element's id travels with its face pairs, so
                                        // each rectangle can later be tied back to its host.
                                        faceListElementList.Add(new Tuple<FaceListElement, ElementId>(new FaceListElement(0, solidFaceList), hostElement.Id));
                                    }
                                }
                            }
                        }
                    }

                    // When no picked element produced a face pair, the user is told, and the
                    // method returns null.
                    if (faceListElementList.Count == 0)
                    {
                        MessageBox.Show(Resources.VelvaTro.NoIntersectionFound, Resources.VelvaTro.Error, MessageBoxButtons.OK);
                        return null;
                    }

                    Plane faceSide1Plane = null;
                    // When the side face's Y axis is not vertical, a basis with X = Z × normal and
                    // Y = Z is built, so U runs horizontally along the face and V measures height.
                    // Otherwise the face's own basis already has that layout.
                    if (!faceSide1.YVector.IsAlmostEqualTo(XYZ.BasisZ))
                    {
                        XYZ YBasisZ = XYZ.BasisZ.CrossProduct(faceSide1.FaceNormal);
                        faceSide1Plane = Plane.CreateByOriginAndBasis(faceSide1.Origin, YBasisZ, XYZ.BasisZ);
                    }
                    else
                    {
                        faceSide1Plane = Plane.CreateByOriginAndBasis(faceSide1.Origin, faceSide1.XVector, faceSide1.YVector);
                    }


                    foreach (Tuple<FaceListElement, ElementId> solidFace in faceListElementList)
                    {
                        foreach (Tuple<PlanarFace, PlanarFace> planarFaces in solidFace.Item1.faces)
                        {
                            // Both faces of every pair are evaluated at the min and max corners of
                            // their UV boxes and projected onto the side plane to widen the
                            // rectangle. For example, corners at (1,0), (3,2.5), (1.2,0.1) and
                            // (3.1,2.4) give U from 1 to 3.1 and V from 0 to 2.5.
                            BoundingBoxUV bb = planarFaces.Item1.GetBoundingBox();
                            XYZ p1 = planarFaces.Item1.Evaluate(bb.Min);
                            UV proj = faceSide1Plane.ProjectInto(p1);
                            // We search the maximun and minimun distance point for the intersection rect
                            if (proj.U < min)
                            {
                                min = proj.U;
                            }
                            if (proj.V < max)
                            {
                                max = proj.V;
                            }
                            if (proj.U > minOper)
                            {
                                minOper = proj.U;
                            }
                            if (proj.V > maxOper)
                            {
                                maxOper = proj.V;
                            }

                            p1 = planarFaces.Item1.Evaluate(bb.Max);
                            proj = faceSide1Plane.ProjectInto(p1);
                            if (proj.U < min)
                            {
                                min = proj.U;
                            }
                            if (proj.V < max)
                            {
                                max = proj.V;
                            }
                            if (proj.U > minOper)
                            {
                                minOper = proj.U;
                            }
                            if (proj.V > maxOper)
                            {
                                maxOper = proj.V;
                            }

                            bb = planarFaces.Item2.GetBoundingBox();
                            p1 = planarFaces.Item2.Evaluate(bb.Min);
                            proj = faceSide1Plane.ProjectInto(p1);
                            if (proj.U < min)
                            {
                                min = proj.U;
                            }
                            if (proj.V < max)
                            {
                                max = proj.V;
                            }
                            if (proj.U > minOper)
                            {
                                minOper = proj.U;
                            }
                            if (proj.V > maxOper)
                            {
                                maxOper = proj.V;
                            }

                            p1 = planarFaces.Item2.Evaluate(bb.Max);
                            proj = faceSide1Plane.ProjectInto(p1);
                            if (proj.U < min)
                            {
                                min = proj.U;
                            }
                            if (proj.V < max)
                            {
                                max = proj.V;
                            }
                            if (proj.U > minOper)
                            {
                                minOper = proj.U;
                            }
                            if (proj.V > maxOper)
                            {
                                maxOper = proj.V;
                            }
                        }
                        // In Standard mode each host gets its own rectangle. With the example
                        // above, the centre is (2.05, 1.25) in the side plane.
                        if (Data.OpeningCommonType == (int)ApplicationMode.Standard)
                        {
                            UV pSub = new UV(min, max) + 0.5 * (new UV(minOper, maxOper) - new UV(min, max));

                            // faceSide2's normal is opposite faceSide1's, so adding offset/2 along
                            // it moves the point from the side face to the middle of the search
                            // box.
                            XYZ xyzPosition = faceSide1Plane.Evaluate(pSub) + (offset * 0.5 * faceSide2.FaceNormal);

                            double[] param = new double[] { min, minOper, max, maxOper };
                            floorFaceList.Add(new Tuple<double[], XYZ, ElementId>(param, xyzPosition, solidFace.Item2));
                            // Resetting here keeps the next host's rectangle independent. In Magic
                            // mode no reset happens, so the bounds grow over all hosts.
                            min = Double.MaxValue; max = Double.MaxValue; minOper = Double.MinValue; maxOper = Double.MinValue;
                        }
                    }


                    // Rolling back discards the temporary view plan. The numbers, points and ids
                    // gathered above are still used afterwards.
                    createOpeningTransaction.RollBack();

                    Double offsetX_opening = Data.OpeningOffsetX_DD;
                    Double offsetY_opening = Data.OpeningOffsetY_DD;
                    // Magic mode places a single opening centred on the rectangle that covers
                    // every host and passes all host ids to CreateOpeningFamily.
                    if (Data.OpeningCommonType == (int)ApplicationMode.Magic)
                    {
                        elementIdList.Clear();

                        foreach (Tuple<FaceListElement, ElementId> solidFace in faceListElementList)
                        {
                            elementIdList.Add(solidFace.Item2);
                        }
                        UV pSub = new UV(min, max) + 0.5 * (new UV(minOper, maxOper) - new UV(min, max));
                        XYZ xyzPosition = faceSide1Plane.Evaluate(pSub) + (offset * 0.5 * faceSide2.FaceNormal);
                        Double open_width = minOper - min;
                        Double open_height = maxOper - max;
                        // The sizes passed on are the ones GetOpeningDimensions writes through its
                        // out parameters, computed from the rectangle and the stored X and Y
                        // offsets.
                        GetOpeningDimensions(doc, min, minOper, max, maxOper, offsetX_opening, offsetY_opening, out open_width, out open_height);
                        element = CreateOpeningFamily(uiApp, (IList<ElementId>)elementIdList, Transform.Identity, baseLevel, baseLine, xyzPosition, open_width, open_height, offset);
                    }
                    else
                    {
                        // One opening is created per stored rectangle, and element keeps only the
                        // last one. When the mode is neither Standard nor Magic, floorFaceList is
                        // empty and element stays null.
                        for (int i = 0; i < floorFaceList.Count; i++)
                        {
                            min = floorFaceList[i].Item1[0];
                            minOper = floorFaceList[i].Item1[1];
                            max = floorFaceList[i].Item1[2];
                            maxOper = floorFaceList[i].Item1[3];
                            Double open_width = minOper - min;
                            Double open_height = maxOper - max;
                            GetOpeningDimensions(doc, min, minOper, max, maxOper, offsetX_opening, offsetY_opening, out open_width, out open_height);
                            element = CreateOpeningFamily(uiApp, (IList<ElementId>)new List<ElementId>() { floorFaceList[i].Item3 }, Transform.Identity, baseLevel, baseLine, floorFaceList[i].Item2, open_width, open_height, offset);
                        }
                    }
                }
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException oce)
            {
                // A cancel outside the inner pick blocks, such as Esc during the element pick,
                // ends here quietly with null and nothing written to Trace.
                return null;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
                return null;
            }
            // The result is the last opening created, or null when none was made.
            return element;
        }

        /// <summary>
        /// Create an opening between two levels
        /// </summary>
        /// <param name="commandData">Provides access to the Autodesk® Revit® UI.</param>
        /// <returns></returns>
        private static Element CreateOpeningBetween2Levels(ExternalCommandData commandData)
        {
            // As in the plan-view path, the application is stored in the shared static Uiapp field
            // first.
            UIApplication uiApp = commandData.Application; Uiapp = uiApp;

            UIDocument uiDoc = uiApp.ActiveUIDocument;
            Document doc = uiDoc.Document;

            Element element = null;

            Selection sel = uiDoc.Selection;

            try
            {
                Level baseLevel = doc.GetElement(Data.StartLevelDD.LevelId) as Level;
                // The height is the stop level's elevation minus the start level's. For example,
                // levels at 3.0 and 6.5 give 3.5; a stop level below the start level gives a
                // negative height.
                Double height = (doc.GetElement(Data.StopLevelDD.LevelId) as Level).Elevation - baseLevel.Elevation;
                // The picking and the creation of the opening happen in CreateOpeningByLevels,
                // which receives the selection, the base level and this height.
                element = CreateOpeningByLevels(uiDoc, sel, baseLevel, height);
            }
            catch (Exception ex)
            {
                // Any failure, including a missing level, is written to Trace and gives a null
                // result.
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
                return null;
            }
            return element;
        }
    }

}
