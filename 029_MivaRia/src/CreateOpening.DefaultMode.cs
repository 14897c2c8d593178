/*
 * Creates opening family instances where user-selected MEP channels pass through a wall, floor,
 * ceiling or roof. GetElements collects the user's picks, and CreateChannelDict groups them into
 * the shared m_wallFloorChannelDict and m_wallFloorGroupList fields that all later steps read. The
 * host element and a level come from the first group, and the level may be replaced by a matching
 * floor plan's level. Walls go to the straight or curved opening helpers, depending on the
 * intersected face type. For floors, ceilings and roofs, channel face edges are projected onto a
 * plane to get bounding rectangles, then one combined opening or one opening per channel is
 * placed, depending on Data.OpeningCommonType.
 */
namespace MivaRia
{
  using System;
  using System.Collections.Generic;
  using System.Diagnostics;
  using System.Linq;
  using System.Windows.Forms;
  using Autodesk.Revit.DB;
  using Autodesk.Revit.UI;
  using Autodesk.Revit.UI.Selection;
  using MivaRia.Resources;
  using VelvaTro_Utils;

  public partial class CreateOpening : IExternalCommand
  {
    /// <summary>
    /// Returns the last opening element created. It returns null when the user cancels, when
    /// nothing usable is selected, when a group's channels miss the host solid, or when any
    /// exception is traced. Openings committed before such an exit stay in the model.
    /// </summary>
    private static Element CreateOpeningDefault(ExternalCommandData commandData)
    {
      // Also assigns the static Uiapp member, so it holds this command's application.
      UIApplication uiapp = Uiapp = commandData.Application;
      UIDocument uidoc = uiapp.ActiveUIDocument;
      Document doc = uidoc.Document;
      Element openingElement = null;
      Element hostElement = null;
      IList<Reference> selectedWallFloors = null;
      IList<Reference> selectedSleeves = null;
      XYZ clickedPoint = null;

      // Each run starts with an empty dictionary in the shared field. CreateChannelDict replaces
      // it through its out parameter.
      m_wallFloorChannelDict =
        new Dictionary<Reference, WallCeilingData>();

      try
      {
        #region Nutzereingaben interpretieren

        ElementCategoryFilter categoryFilter =
          new ElementCategoryFilter(BuiltInCategory.OST_MEPSpaceSeparationLines);

        FilteredElementCollector lineCollector =
          new FilteredElementCollector(doc);

        IList<Element> buildingSpaceSepLines =
          lineCollector
          .WherePasses(categoryFilter)
          .ToElements();

        // ToElements has already copied the matches into a list, so the collector is released
        // before that list is iterated.
        lineCollector.Dispose();

        foreach (Element line in buildingSpaceSepLines)
        {
          // A parameter missing on the line gives 0, through the null-conditional call and the ??
          // fallback.
          double X1 = line.get_Parameter(
            BuiltInParameter.GBXML_RECTANGULAR_EXTRUSION_WIDTH)?.AsDouble() ?? 0;
          double X2 = line.get_Parameter(
            BuiltInParameter.GBXML_RECTANGULAR_EXTRUSION_HEIGHT)?.AsDouble() ?? 0;
          double Y1 = line.get_Parameter(
            BuiltInParameter.GBXML_RECTANGULAR_EXTRUSION_WALL_THICKNESS)?.AsDouble() ?? 0;
          double Y2 = line.get_Parameter(
            BuiltInParameter.GBXML_RECTANGULAR_EXTRUSION_END_OFFSET)?.AsDouble() ?? 0;
        }

        // When GetElements reports false, the command ends with null before anything is created.
        if (!GetElements(
          commandData,
          out selectedWallFloors,
          out selectedSleeves,
          out clickedPoint))
        {
          return null;
        }

        // Fills both shared fields from the two selections. Later code treats each group's Item1
        // as a point and Item2 as a non-empty list of references. Each of those references is used
        // as a key into the dictionary.
        CreateChannelDict(
          commandData,
          selectedWallFloors,
          selectedSleeves,
          out m_wallFloorChannelDict,
          out m_wallFloorGroupList);
        #endregion
      }
      catch (Autodesk.Revit.Exceptions.OperationCanceledException)
      {
        // A cancelled pick (for example Escape during selection) ends the command quietly with
        // null.
        return null;
      }
      catch (Exception ex)
      {
        // Any other failure while reading the selection is written to Trace: a timestamp and
        // message, then the indented stack trace. The command then returns null.
        Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));

        Trace.Indent();
        Trace.WriteLine(ex.StackTrace);
        Trace.Unindent();
        Trace.Flush();
        return null;
      }

      // An empty dictionary means no selected host was paired with a channel. The user is told,
      // and nothing is created.
      if (m_wallFloorChannelDict.Count == 0)
      {
        MessageBox.Show(
          VelvaTro.NoWallSelected,
          VelvaTro.Error,
          MessageBoxButtons.OK);

        return null;
      }

      try
      {
        doc.ActiveProjectLocation.GetProjectPosition(XYZ.Zero);

        // The first reference of the first group decides the host element and level for the whole
        // run. An empty group list makes First throw, and the catch below turns that into null.
        Reference wallFloorReference =
          m_wallFloorGroupList
          .First()
          .Item2
          .First();

        Transform wallTransform = Transform.Identity;

        // Returns the host element and its transform through out parameters.
        CAx_Util.GetWallOrCeilingElement(
          uidoc,
          wallFloorReference,
          out wallTransform,
          out hostElement);

        Level wallLevel = CAx_Util.GetLevel(uidoc, wallFloorReference);

        //get lowest plan view
        double minElevation = double.MaxValue;
        FilteredElementCollector viewCollector =
          new FilteredElementCollector(doc).OfClass(typeof(ViewPlan));

        ViewPlan viewPlan = null;
        // Takes the floor plan named like the host's level. Failing that, it takes the plan with
        // the lowest non-negative level elevation. Nothing is picked when wallLevel is null. If no
        // plan qualifies, the host's level is kept.
        foreach (ViewPlan view in viewCollector)
        {
          if (view.ViewType == ViewType.FloorPlan)
          {
            if (null != wallLevel)
            {
              if (view.Name.Equals(wallLevel.Name))
              {
                viewPlan = view;
                break;
              }
              else if (null != view.GenLevel)
              {
                double elevation = view.GenLevel.Elevation;
                // Example with no plan named like the level: plans on levels at -3, 0 and 4 give
                // the level at 0, because negative elevations are skipped. A later name match
                // still wins, because it overwrites viewPlan and breaks out of the loop.
                if (elevation >= 0 && elevation < minElevation)
                {
                  minElevation = elevation;
                  viewPlan = view;
                }
              }
            }
          }
        }

        // The sloped-face branch below also reads viewPlan's sketch plane, so that branch needs a
        // plan to have been found here.
        if (viewPlan != null)
          wallLevel = viewPlan.GenLevel;

        // For walls, each group is handled on its own. The face of the first intersection of the
        // first channel decides between the straight and the curved opening.
        if (hostElement is Wall)
        {
          Wall wall = hostElement as Wall;
          foreach (var channelGroup in m_wallFloorGroupList)
          {
            Reference channelRef = channelGroup.Item2.First();
            Face minDistFace = m_wallFloorChannelDict[channelRef]
              .m_channels
              .First()
              .m_intersectionList
              .First()
              .IntersectionFace;

            if (minDistFace is PlanarFace)
            {
              // A planar face gives one straight opening per group. Only the last group's result
              // is kept in openingElement.
              openingElement = CreateStraightWallOpening(uidoc, wall, minDistFace as PlanarFace, channelGroup);
            }
            else if (minDistFace is CylindricalFace)
            {
              // The wall's location curve must be an Arc, and the channel's location curve must be
              // a Line. Otherwise the casts give null, the next access throws, and the catch
              // returns null.
              Arc arc = ((wall.Location as LocationCurve).Curve as Arc);
              List<ChannelData> channels = m_wallFloorChannelDict[channelGroup.Item2.First()].m_channels;
              Reference line_ref = channels.First().m_r;
              Line line = ((doc.GetElement(line_ref).Location as LocationCurve).Curve as Line);
              // tanParam is the channel line's parameter at the foot of the perpendicular from the
              // arc centre.
              double tanParam = line.Project(arc.Center).Parameter;

              // The cut plane passes through the arc centre, and its normal is the channel
              // direction signed toward the group point. Example: if Item1 projects to parameter 5
              // and the centre to 2, the sign is +1 and the normal is line.Direction.
              Plane cutPlane = Plane.CreateByNormalAndOrigin(Math.Sign(line.Project(channelGroup.Item1).Parameter - tanParam) * line.Direction, arc.Center);
              cutPlane.SignedDistanceTo(channelGroup.Item1);
              // Magic mode makes one curved opening for all channels of the group. Other modes
              // call the helper once per channel, each time with a one-element list. These results
              // are not assigned to openingElement.
              if (Data.OpeningCommonType == (int)ApplicationMode.Magic)
              {
                CreateCurvedWallOpening(uidoc, channelGroup.Item2, channels, cutPlane, arc, true);

              }
              else
              {
                foreach (var channel in channels)
                {
                  List<ChannelData> singleChannel = new List<ChannelData>() { channel };
                  CreateCurvedWallOpening(uidoc, channelGroup.Item2, singleChannel, cutPlane, arc, true);
                }
              }

            }
          }
        }
        else if (hostElement is CeilingAndFloor || hostElement is RoofBase)
        {
          // For floors, ceilings and roofs, the group's last reference supplies the top face (last
          // intersection) and its first reference the bottom face (first intersection).
          foreach (var channelGroup in m_wallFloorGroupList)
          {
            wallFloorReference = channelGroup.Item2.Last();

            PlanarFace minDistTopFace =
              m_wallFloorChannelDict[wallFloorReference]
              .m_channels
              .First()
              .m_intersectionList
              .Last()
              .IntersectionFace as PlanarFace;

            wallFloorReference =
              channelGroup
              .Item2
              .First();

            PlanarFace minDistBottomFace =
              m_wallFloorChannelDict[
                wallFloorReference]
              .m_channels
              .First()
              .m_intersectionList
              .First()
              .IntersectionFace as PlanarFace;

            // The two faces are swapped so the top face has the higher origin. Example: origins at
            // z 3.0 and z 2.2 stay as they are, while z 2.2 as top and z 3.0 as bottom are
            // swapped.
            if (minDistTopFace.Origin.Z < minDistBottomFace.Origin.Z)
            {
              PlanarFace swapFace = minDistTopFace;
              minDistTopFace = minDistBottomFace;
              minDistBottomFace = swapFace;
            }
            XYZ topOrigin = minDistTopFace.GetPlane().Origin;
            // depth is the distance from the top plane's origin to its projection on the bottom
            // plane. Example: bottom at z 2.2 and top at z 3.0 give a depth of 0.8.
            double depth = Math.Abs(minDistBottomFace.GetPlane().ProjectOnto(topOrigin).DistanceTo(topOrigin));

            IList<CurveLoop> boundaryCurves = minDistBottomFace.GetEdgesAsCurveLoops();
            // The bottom face outline is extruded by depth along the reversed normal of its first
            // loop's plane. The resulting solid is used to find the crossing channels.
            XYZ profilePlane = boundaryCurves[0].GetPlane().Normal.Negate();

            Solid treeSolid = GeometryCreationUtilities.CreateExtrusionGeometry(boundaryCurves,
              profilePlane,
              depth);

            // Each entry is one channel's bounds {minX, maxX, minY, maxY}, its box centre, its
            // channel id and its rotation angle. Entries are added only in Standard mode and are
            // kept per group.
            List<Tuple<double[], XYZ, ElementId, double>> AABBDims =
              new List<Tuple<double[], XYZ, ElementId, double>>();

            PlanarFace channelDepthMaxFace = null;
            PlanarFace channelDepthMinFace = null;

            // The extrusion's caps are found by normal. The one matching the bottom face becomes
            // channelDepthMaxFace, and the one matching the top face becomes channelDepthMinFace.
            // Side faces match neither. If a cap is not found it stays null, and its later use
            // throws into the catch.
            foreach (var face in treeSolid.Faces)
            {
              PlanarFace planarFace = face as PlanarFace;
              if (planarFace != null)
              {
                if (planarFace.FaceNormal.IsAlmostEqualTo(minDistBottomFace.FaceNormal))
                {
                  channelDepthMaxFace = planarFace;
                }
                else if (planarFace.FaceNormal.IsAlmostEqualTo(minDistTopFace.FaceNormal))
                {
                  channelDepthMinFace = planarFace;
                }
              }
            }

            List<Tuple<FaceListElement, ElementId>> intersectedChannels =
              GetPlanarFaces(
                uidoc,
                m_wallFloorChannelDict[
                  channelGroup.Item2.First()].m_channels,
                  treeSolid,
                  profilePlane);

            // With no crossing channel in this group, a message is shown and the whole command
            // stops. Openings from earlier groups remain.
            if (!intersectedChannels.Any())
            {
              MessageBox.Show(
                VelvaTro.NoIntersectionFound,
                VelvaTro.Error,
                MessageBoxButtons.OK);

              return null;
            }

            List<ElementId> channelIds =
              intersectedChannels
              .Select(el => el.Item2).ToList();

            // A horizontal plane through the max cap's origin, with the world X and Y axes as its
            // basis, so its normal is +Z.
            Plane clPlane = Plane.CreateByOriginAndBasis(
              channelDepthMaxFace.Origin,
              XYZ.BasisX,
              XYZ.BasisY);

            // The bounds start at opposite extremes, so the first projected point sets all four.
            // In Magic mode they grow across every channel, while Standard mode resets them after
            // each channel.
            double minX = double.MaxValue;
            double minY = double.MaxValue;
            double maxX = double.MinValue;
            double maxY = double.MinValue;

            // rotTransform stays the identity and is only passed on to CreateOpeningFamily.
            Transform rotTransform = Transform.Identity;
            double angle = 0;
            MathNet.Spatial.Euclidean.Vector3D projBasisX = new MathNet.Spatial.Euclidean.Vector3D(0, 0, 0);

            // True when the bottom face normal is vertical, that is, when the face is level.
            // Example: a normal of (0,0,-1) gives |dot| = 1. A sloped face goes to the else
            // branch.
            bool tilted = VelvaTro_Utils.Util.IsEqual(Math.Abs(minDistBottomFace.FaceNormal.DotProduct(XYZ.BasisZ)), 1);


            if (tilted)
            {
              // wallFloorReference now holds this group's first reference, so the host and
              // transform are refreshed for the current group.
              CAx_Util.GetWallOrCeilingElement(
                          uidoc,
                          wallFloorReference,
                          out wallTransform,
                          out hostElement);

              double topDotProduct = minDistBottomFace.FaceNormal.DotProduct(XYZ.BasisZ);

              XYZ clNormal = clPlane.Normal;
              // Aligned Magic openings use one angle for the whole group. If more than one sleeve
              // was selected, the user picks the reference channel among the intersected ids.
              // Otherwise the first sleeve is used. Elements that are not an MEPCurve leave the
              // angle at 0.
              if (App.CreateAlignedOpenings && Data.OpeningCommonType == (int)ApplicationMode.Magic)
              {
                Element selectedMEPCurve = null;
                if (selectedSleeves.Count > 1)
                {
                  AlignChannelSelectionFilter selectionFilter =
                    new AlignChannelSelectionFilter(doc, channelIds);
                  Reference selectedChannel = uidoc.Selection.PickObject(ObjectType.Element, selectionFilter, "Kanal wählen, an dem ausgerichtet werden soll");
                  selectedMEPCurve = uidoc.Document.GetElement(selectedChannel);
                }
                else
                {
                  selectedMEPCurve = uidoc.Document.GetElement(selectedSleeves[0]);
                }

                if (selectedMEPCurve is MEPCurve)
                {
                  // Takes the first connector whose local Z points the same vertical way as
                  // clPlane's normal, which is upward. With no such connector, First throws and
                  // the catch returns null.
                  Connector connector = (selectedMEPCurve as MEPCurve)
                    .ConnectorManager
                    .Connectors
                    .Cast<Connector>()
                    .ToList()
                    .Select(c => c)
                    .Where(c => Math.Sign(c.CoordinateSystem.BasisZ.Z) == Math.Sign(clPlane.Normal.Z))
                    .First();

                  // The connector's X axis is projected onto the horizontal plane, and angle is
                  // the negative of its heading from world X. Example: a projected axis of (0.707,
                  // 0.707) has a heading of 45°, so angle is −45°. Rotating by −45° brings that
                  // axis onto world X.
                  angle = -Math.Atan2(
                    clPlane
                    .ProjectOnto(connector.CoordinateSystem.BasisX)
                    .Normalize().Y,
                    clPlane
                    .ProjectOnto(connector.CoordinateSystem.BasisX)
                    .Normalize().X);
                }
              }
              foreach (var channel in intersectedChannels)
              {
                FaceListElement listElement = channel.Item1;
                // In Standard aligned mode, each channel gets its own angle. A channel that is not
                // an MEPCurve keeps the angle of the channel before it, or 0 for the first
                // channel.
                if (Data.OpeningCommonType == (int)ApplicationMode.Standard
                  && App.CreateAlignedOpenings)
                {
                  Element ele = null;
                  if ((ele = doc.GetElement(channel.Item2) as MEPCurve) != null)
                  {
                    Connector connector = (ele as MEPCurve)
                      .ConnectorManager
                      .Connectors
                      .Cast<Connector>()
                      .ToList()
                      .Select(c => c)
                      .Where(c => Math.Sign(c.CoordinateSystem.BasisZ.Z) == Math.Sign(clPlane.Normal.Z))
                      .First();

                    angle = -Math.Atan2(
                      clPlane
                      .ProjectOnto(connector.CoordinateSystem.BasisX)
                      .Normalize().Y,
                      clPlane
                      .ProjectOnto(connector.CoordinateSystem.BasisX)
                      .Normalize().X);
                  }
                }
                // A rotation about clPlane's vertical normal through its origin. Bounds are
                // measured in this rotated frame, so the rectangle follows the channel's axes.
                Transform channelRotTransform = Transform.CreateRotationAtPoint(clNormal, angle, clPlane.Origin);

                // Every edge of each channel face is tessellated, and each point is projected onto
                // clPlane before extending the bounds. The rotation is skipped when the angle is
                // effectively zero.
                foreach (var channelFace in listElement.faces)
                {
                  foreach (EdgeArray edgeArray in channelFace.Item2.EdgeLoops)
                  {
                    // Empty edge loops hold no points and are skipped.
                    if (edgeArray.IsEmpty)
                    {
                      continue;
                    }
                    foreach (Edge edge in edgeArray)
                    {
                      IList<XYZ> tessEdges = edge.Tessellate();
                      foreach (var p in tessEdges)
                      {
                        if (App.CreateAlignedOpenings)
                        {
                          XYZ pointOnPlane = clPlane.ProjectOnto(p);
                          if (!Util.IsZero(angle, 0.0000001))
                          {
                            pointOnPlane = channelRotTransform.OfPoint(pointOnPlane);
                          }

                          if (pointOnPlane.X < minX)
                          {
                            minX = pointOnPlane.X;
                          }
                          if (pointOnPlane.Y < minY)
                          {
                            minY = pointOnPlane.Y;
                          }

                          if (pointOnPlane.X > maxX)
                          {
                            maxX = pointOnPlane.X;
                          }
                          if (pointOnPlane.Y > maxY)
                          {
                            maxY = pointOnPlane.Y;
                          }
                        }
                        else
                        {
                          XYZ pointOnPlane = clPlane.ProjectOnto(p);

                          if (pointOnPlane.X < minX)
                          {
                            minX = pointOnPlane.X;
                          }
                          if (pointOnPlane.Y < minY)
                          {
                            minY = pointOnPlane.Y;
                          }

                          if (pointOnPlane.X > maxX)
                          {
                            maxX = pointOnPlane.X;
                          }
                          if (pointOnPlane.Y > maxY)
                          {
                            maxY = pointOnPlane.Y;
                          }
                        }
                      }
                    }
                  }
                }
                // The box centre is the midpoint of the bounds at the plane's height. It is then
                // shifted by depth along the min cap's normal. Example: z 0, depth 0.8 and a
                // normal of (0,0,1) give z 0.8.
                if (Data.OpeningCommonType == (int)ApplicationMode.Standard)
                {
                  XYZ boxCenter = new XYZ(minX, minY, clPlane.Origin.Z) + 0.5
                    * (new XYZ(maxX, maxY, clPlane.Origin.Z) - new XYZ(minX, minY, clPlane.Origin.Z));
                  if (App.CreateAlignedOpenings)
                  {
                    // With aligned openings, the centre stays in the rotated frame. Rotating the
                    // instance by −angle about the same vertical axis later maps it back.
                    boxCenter += depth * channelDepthMinFace.FaceNormal;
                  }
                  else
                  {
                    boxCenter = channelRotTransform.OfPoint(boxCenter) + depth * channelDepthMinFace.FaceNormal;
                  }
                  AABBDims.Add(new Tuple<double[], XYZ, ElementId, double>(
                    new double[] { minX, maxX, minY, maxY },
                    boxCenter,
                    channel.Item2,
                    angle));

                  // The bounds are reset so the next channel gets its own rectangle.
                  minX = double.MaxValue;
                  minY = double.MaxValue;
                  maxX = double.MinValue;
                  maxY = double.MinValue;
                }
              }

              // Magic mode places a single opening over the combined bounds of all intersected
              // channels. GetOpeningDimensions turns those bounds and the configured offsets into
              // the two opening sizes.
              if (Data.OpeningCommonType == (int)ApplicationMode.Magic)
              {
                List<ElementId> ids = new List<ElementId>();
                foreach (var el in intersectedChannels)
                {
                  ids.Add(el.Item2);
                }
                double x_dim_doc = 0;
                double y_dim_doc = 0;
                GetOpeningDimensions(doc, minX, maxX, minY, maxY, Data.OpeningOffsetX_DD, Data.OpeningOffsetY_DD, out x_dim_doc, out y_dim_doc);

                XYZ boxCenter = new XYZ(minX, minY, clPlane.Origin.Z) + 0.5
                  * (new XYZ(maxX, maxY, clPlane.Origin.Z) - new XYZ(minX, minY, clPlane.Origin.Z));
                if (App.CreateAlignedOpenings)
                {
                  boxCenter += depth * channelDepthMinFace.FaceNormal;
                }
                else
                {
                  boxCenter = Transform.CreateRotationAtPoint(clNormal, angle, clPlane.Origin).OfPoint(boxCenter) + depth * channelDepthMinFace.FaceNormal;
                }

                openingElement = CreateOpeningFamily(
                  uiapp,
                  ids,
                  rotTransform,
                  channelGroup,
                  wallLevel,
                  boxCenter,
                  x_dim_doc,
                  y_dim_doc,
                  depth);

                // In its own transaction, "Winkel X" is set to 0 if the family has it. An aligned
                // opening is then turned by −angle about the vertical axis through clPlane's
                // origin, which undoes the frame rotation used for the bounds.
                using (Transaction t = new Transaction(doc))
                {
                  t.Start("create opening");
                  Parameter param = openingElement.LookupParameter("Winkel X");
                  param?.SetValueString("0.00");
                  if (App.CreateAlignedOpenings
                      && !Util.IsZero(angle, 0.0000001))
                  {
                    openingElement.Location.Rotate(Line.CreateBound(clPlane.Origin, clPlane.Origin + clPlane.Normal), -angle);
                  }
                  t.Commit();
                }
              }
              // Standard mode makes one opening per stored rectangle, each turned by its own
              // stored angle. In Magic mode the list is empty and this loop does nothing.
              foreach (var boxTuple in AABBDims)
              {
                List<ElementId> ids = new List<ElementId>();
                double x_dim_doc = 0;
                double y_dim_doc = 0;
                GetOpeningDimensions(
                  doc,
                  boxTuple.Item1[0],
                  boxTuple.Item1[1],
                  boxTuple.Item1[2],
                  boxTuple.Item1[3],
                  Data.OpeningOffsetX_DD,
                  Data.OpeningOffsetY_DD,
                  out x_dim_doc,
                  out y_dim_doc);

                ids.Add(boxTuple.Item3);

                openingElement = CreateOpeningFamily(
                  uiapp,
                  ids,
                  rotTransform,
                  channelGroup,
                  wallLevel,
                  boxTuple.Item2,
                  x_dim_doc,
                  y_dim_doc,
                  depth);
                using (Transaction t = new Transaction(doc))
                {
                  t.Start("create opening");
                  Parameter param = openingElement.LookupParameter("Winkel X");
                  param?.SetValueString("0.00");
                  if (App.CreateAlignedOpenings
                  && !Util.IsZero(boxTuple.Item4, 0.0000001))
                  {
                    openingElement.Location.Rotate(Line.CreateBound(clPlane.Origin, clPlane.Origin + clPlane.Normal), -boxTuple.Item4);
                  }
                  t.Commit();

                }
              }
            }
            else
            {
              // For a sloped face, the floor plan's sketch plane serves as the horizontal
              // reference plane.
              Plane horPlane = ((viewPlan).SketchPlane).GetPlane();

              XYZ centerHorPlane = horPlane.ProjectOnto(minDistBottomFace.Origin);
              // new_x is the horizontal direction of the face normal. rotAngle turns it onto world
              // X. Example: a normal of (0, 0.6, −0.8) gives new_x = (0,1,0) and rotAngle = −90°.
              XYZ new_x = (horPlane.ProjectOnto(minDistBottomFace.Origin + minDistBottomFace.FaceNormal) - centerHorPlane).Normalize();

              double rotAngle = -Math.Atan2(new_x.Y, new_x.X);
              Transform rotTransformHor = Transform.CreateRotationAtPoint(horPlane.Normal, rotAngle, centerHorPlane);

              // clPlane becomes the sloped plane of the min cap, so vertical lines can be
              // intersected with it later.
              clPlane = Plane.CreateByOriginAndBasis(
                channelDepthMinFace.Origin,
                channelDepthMinFace.XVector,
                channelDepthMinFace.YVector);

              foreach (var channel in intersectedChannels)
              {
                foreach (var channelFace in channel.Item1.faces)
                {
                  foreach (EdgeArray edgeArray in channelFace.Item2.EdgeLoops)
                  {
                    if (edgeArray.IsEmpty)
                    {
                      continue;
                    }
                    foreach (Edge edge in edgeArray)
                    {
                      IList<XYZ> tessEdges = edge.Tessellate();
                      foreach (var p in tessEdges)
                      {
                        // Points are flattened onto the horizontal plane and rotated so that X
                        // runs along the slope. This lets the X extent be stretched by the tilt
                        // later.
                        XYZ pointOnPlane = horPlane.ProjectOnto(p);
                        if (!Util.IsZero(rotAngle, 0.0000001))
                        {
                          pointOnPlane = rotTransformHor.OfPoint(pointOnPlane);
                        }

                        if (pointOnPlane.X < minX)
                        {
                          minX = pointOnPlane.X;
                        }
                        if (pointOnPlane.Y < minY)
                        {
                          minY = pointOnPlane.Y;
                        }

                        if (pointOnPlane.X > maxX)
                        {
                          maxX = pointOnPlane.X;
                        }
                        if (pointOnPlane.Y > maxY)
                        {
                          maxY = pointOnPlane.Y;
                        }
                      }
                    }
                  }
                }
                // Each channel's rectangle is stored with rotAngle, and the bounds are reset for
                // the next channel.
                if (Data.OpeningCommonType == (int)ApplicationMode.Standard)
                {
                  XYZ boxCenter = new XYZ(minX, minY, horPlane.Origin.Z) + 0.5
                   * (new XYZ(maxX, maxY, horPlane.Origin.Z) - new XYZ(minX, minY, horPlane.Origin.Z));

                  AABBDims.Add(new Tuple<double[], XYZ, ElementId, double>(
                    new double[] { minX, maxX, minY, maxY },
                    boxCenter,
                    channel.Item2,
                    rotAngle));

                  minX = double.MaxValue;
                  minY = double.MaxValue;
                  maxX = double.MinValue;
                  maxY = double.MinValue;
                }
              }

              if (Data.OpeningCommonType == (int)ApplicationMode.Magic)
              {
                List<ElementId> ids = new List<ElementId>();
                foreach (var el in intersectedChannels)
                {
                  ids.Add(el.Item2);
                }

                XYZ boxCenter = new XYZ(minX, minY, horPlane.Origin.Z) + 0.5
                 * (new XYZ(maxX, maxY, horPlane.Origin.Z) - new XYZ(minX, minY, horPlane.Origin.Z));

                // The box centre lies in the rotated frame. The inverse transform brings it back
                // to model coordinates before the intersection.
                XYZ localBoxCenter = boxCenter;
                if (!Util.IsZero(rotAngle, 0.0000001))
                {
                  localBoxCenter =
                    rotTransformHor.Inverse.OfPoint(boxCenter);
                }

                //Create bottom calc box points
                Line zVert = Line.CreateUnbound(localBoxCenter, XYZ.BasisZ);
                // This is the point where the vertical line through the centre meets clPlane: P +
                // ((O − P)·n / (Z·n))·Z. Example: for a plane through (0,0,3) with n = (0,0.6,0.8)
                // and P at the origin, the result is (0,0,3).
                XYZ intersection = (((clPlane.Origin - localBoxCenter).DotProduct(clPlane.Normal)) / (XYZ.BasisZ.DotProduct(clPlane.Normal))) * XYZ.BasisZ + localBoxCenter;
                // This is the angle between the bottom face normal and straight down. Example: a
                // normal of (0.6,0,−0.8) gives acos(0.8) ≈ 36.87°.
                double tiltAngle = Math.Acos(minDistBottomFace.FaceNormal.DotProduct(XYZ.BasisZ.Negate()));
                // The horizontal X extent runs along the slope, so dividing by cos(tilt) gives the
                // length on the face. Example: 1.0 / 0.8 = 1.25. The Y extent is unchanged.
                double x_dim_doc_height = Math.Abs((maxX - minX) / Math.Cos(tiltAngle));
                double y_dim_doc_height = Math.Abs((maxY - minY));

                GetOpeningDimensions(doc,
                  x_dim_doc_height,
                  y_dim_doc_height,
                  Data.OpeningOffsetX_DD,
                  Data.OpeningOffsetY_DD,
                  out double x_dim_doc,
                  out double y_dim_doc);
                // The placement point keeps the rotated-frame X and Y and takes Z from the plane
                // intersection. The Rotate call below, by −rotAngle about the vertical axis
                // through centerHorPlane, turns the instance back into model orientation.
                localBoxCenter = new XYZ(boxCenter.X, boxCenter.Y, intersection.Z);

                openingElement = CreateOpeningFamily(
                  uiapp,
                  ids,
                  rotTransform,
                  channelGroup,
                  wallLevel,
                  localBoxCenter,
                  x_dim_doc,
                  y_dim_doc,
                  depth);
                using (Transaction t = new Transaction(doc))
                {
                  t.Start("create opening");
                  Parameter param = openingElement.LookupParameter("Winkel X");
                  if (param != null)
                  {
                    // Switches the document's angle format to decimal degrees with 0.01 accuracy,
                    // so SetValueString reads the text in degrees. The previous angle format of
                    // the project units is restored afterwards.
                    Units units = doc.GetUnits();
                    FormatOptions previousAngleOptions = new FormatOptions(units.GetFormatOptions(UnitType.UT_Angle));

                    UnitUtils.GetValidUnitTypes();
                    FormatOptions unitSymbolOptions = units.GetFormatOptions(UnitType.UT_Angle);
                    unitSymbolOptions.Accuracy = 0.01;
                    unitSymbolOptions.DisplayUnits = DisplayUnitType.DUT_DECIMAL_DEGREES;
                    units.SetFormatOptions(UnitType.UT_Angle, unitSymbolOptions);
                    doc.SetUnits(units);

                    // The tilt is converted from internal radians into the parameter's display
                    // unit and written with up to two decimals. Example: 0.6435 rad in degrees
                    // gives "36.87".
                    var length = UnitUtils.ConvertFromInternalUnits(tiltAngle, param.DisplayUnitType);
                    param.SetValueString(string.Format("{0:0.##}", length));
                    units.SetFormatOptions(UnitType.UT_Angle, previousAngleOptions);
                    doc.SetUnits(units);
                  }
                  if (!Util.IsZero(rotAngle, 0.0000001))
                  {
                    openingElement.Location.Rotate(Line.CreateBound(centerHorPlane, centerHorPlane + horPlane.Normal), -rotAngle);
                  }
                  t.Commit();
                }
              }
              // This is the per-channel counterpart of the Magic block above, using each stored
              // rectangle and centre.
              foreach (var boxTuple in AABBDims)
              {
                List<ElementId> ids = new List<ElementId>();
                XYZ localBoxCenter = boxTuple.Item2;
                if (!Util.IsZero(rotAngle, 0.0000001))
                {
                  localBoxCenter = rotTransformHor.Inverse.OfPoint(boxTuple.Item2);
                }

                //Create bottom calc box points
                Line zVert = Line.CreateUnbound(localBoxCenter, XYZ.BasisZ);
                XYZ intersection = (((clPlane.Origin - localBoxCenter).DotProduct(clPlane.Normal)) / (XYZ.BasisZ.DotProduct(clPlane.Normal))) * XYZ.BasisZ + localBoxCenter;
                double tiltAngle = Math.Acos(minDistBottomFace.FaceNormal.DotProduct(XYZ.BasisZ.Negate()));
                // The same slope stretch applies, using this channel's own X extent.
                double x_dim_doc_height = Math.Abs((boxTuple.Item1[1] - boxTuple.Item1[0]) / Math.Cos(tiltAngle));
                double y_dim_doc_height = Math.Abs((boxTuple.Item1[3] - boxTuple.Item1[2]));

                GetOpeningDimensions(doc,
                  x_dim_doc_height,
                  y_dim_doc_height,
                  Data.OpeningOffsetX_DD,
                  Data.OpeningOffsetY_DD,
                  out double x_dim_doc,
                  out double y_dim_doc);
                localBoxCenter = new XYZ(boxTuple.Item2.X, boxTuple.Item2.Y, intersection.Z);

                ids.Add(boxTuple.Item3);
                openingElement = CreateOpeningFamily(
                  uiapp,
                  ids,
                  rotTransform,
                  channelGroup,
                  wallLevel,
                  localBoxCenter,
                  x_dim_doc,
                  y_dim_doc,
                  depth);
                using (Transaction t = new Transaction(doc))
                {
                  t.Start("create opening");
                  Parameter param = openingElement.LookupParameter("Winkel X");
                  if (param != null)
                  {
                    Units units = doc.GetUnits();
                    FormatOptions previousAngleOptions = new FormatOptions(units.GetFormatOptions(UnitType.UT_Angle));

                    UnitUtils.GetValidUnitTypes();
                    FormatOptions unitSymbolOptions = units.GetFormatOptions(UnitType.UT_Angle);
                    unitSymbolOptions.Accuracy = 0.01;
                    unitSymbolOptions.DisplayUnits = DisplayUnitType.DUT_DECIMAL_DEGREES;
                    units.SetFormatOptions(UnitType.UT_Angle, unitSymbolOptions);
                    doc.SetUnits(units);

                    var length = UnitUtils.ConvertFromInternalUnits(tiltAngle, param.DisplayUnitType);
                    param.SetValueString(string.Format("{0:0.##}", length));
                    units.SetFormatOptions(UnitType.UT_Angle, previousAngleOptions);
                    doc.SetUnits(units);
                  }
                  if (!Util.IsZero(rotAngle, 0.0000001))
                  {
                    openingElement.Location.Rotate(Line.CreateBound(centerHorPlane, centerHorPlane + horPlane.Normal), -rotAngle);
                  }
                  t.Commit();
                }
              }
            }
          }
        }
      }
      catch (Exception ex)
      {
        // A failure during creation is traced and gives null. Openings committed in earlier
        // transactions are kept.
        Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));

        Trace.Indent();
        Trace.WriteLine(ex.StackTrace);
        Trace.Unindent();
        Trace.Flush();
        return null;
      }
      // Only the last opening created is returned. The result is null when the host is neither a
      // wall nor a floor, ceiling or roof, or when only curved wall openings were made.
      return openingElement;
    }
  }
}
