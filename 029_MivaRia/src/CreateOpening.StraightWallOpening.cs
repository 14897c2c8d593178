/*
 * Creates openings in straight walls where picked channels cross them, and sizes those openings.
 * GetElements lets the user pick walls or slabs (in the model or in links) and channels.
 * CreateChannelDict records, for each host, every channel it collides with. It also groups hosts
 * by the intersection points of their first channel, ordered along that channel's axis.
 * CreateStraightWallOpening reads the static m_wallFloorChannelDict, keyed by host reference, for
 * a group's hosts and projects channel faces onto the wall to size a Revit or Hls opening. The
 * Data settings pick the mode, the opening type and the offsets, and GetOpeningDimensions turns
 * the extents into stepped sizes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Resources;
using System.Windows.Forms;
using Autodesk.Revit;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.UI.Selection;

using EvroTix;
using VelvaTro_Utils;

namespace MivaRia
{
	/// <summary>
	/// Create opening in wall or slab.
	/// </summary>
	public partial class CreateOpening : IExternalCommand
	{
		/// <summary>
		/// Create opening(s) in a straight wall for the channels crossing it.
		/// </summary>
		/// <param name="uidoc"></param>
		/// <param name="wallEl"></param>
		/// <param name="planarFaceFront"></param>
		/// <param name="wallCeillingGroup"></param>
		/// <returns></returns>
		static private Element CreateStraightWallOpening(UIDocument uidoc, 
			Wall wallEl, 
			PlanarFace planarFaceFront, 
			Tuple<XYZ, List<Reference>> wallCeillingGroup)
		{
			// The last host in the group gives the back face: the last intersection of its first
			// channel. The front face comes from the caller.
			Reference refChannel = wallCeillingGroup.Item2.Last();
			PlanarFace planarFaceBack = m_wallFloorChannelDict[refChannel].m_channels.First().m_intersectionList.Last().IntersectionFace as PlanarFace;
			XYZ vectorFromFaceEdgePointToHost = planarFaceBack.GetWallPlane().Origin;
			Plane curveRefPlane = planarFaceFront.GetWallPlane();
			// param is the perpendicular distance from the back face plane's origin to the front
			// plane, so it is the wall depth. For example, a back origin 0.8 ft from the front
			// plane gives 0.8. It is the extrusion depth below and is also passed on to the Hls
			// opening.
			double param = Math.Abs(curveRefPlane.ProjectOnto(vectorFromFaceEdgePointToHost).DistanceTo(vectorFromFaceEdgePointToHost));
			refChannel = wallCeillingGroup.Item2.First();

			// create the opening geometry.
			//
			Solid sol = null;
			// The front face's loops are extruded against the first loop's plane normal by param,
			// giving a solid that spans the wall thickness over the front face area.
			var edgesAsCurveLoops = planarFaceFront.GetEdgesAsCurveLoops();
			XYZ normalXYZ = edgesAsCurveLoops[0].GetPlane().Normal.Negate();

			sol = GeometryCreationUtilities.CreateExtrusionGeometry(edgesAsCurveLoops, normalXYZ, param);

			// find the corresponding faces of the solid.
			//
			PlanarFace xzFace = null;
			PlanarFace xyFace = null;
			// The solid face whose normal matches the front face becomes xzFace, the projection
			// plane. The face matching the back face becomes xyFace, whose normal shifts centre
			// points. Side faces match neither.
			foreach (Face face in sol.Faces)
			{
				PlanarFace planarFace
				  = face as PlanarFace;

				if (null != planarFace)
				{
					if (planarFace.FaceNormal.IsAlmostEqualTo(planarFaceFront.FaceNormal))
					{
						xzFace = planarFace;
					}
					else if (planarFace.FaceNormal.IsAlmostEqualTo(planarFaceBack.FaceNormal))
					{
						xyFace = planarFace;
					}
				}
			}

			// Get intersection points for ceilings if there is some inset.
			//
			List<Tuple<FaceListElement, ElementId>> faceListElements = GetPlanarFaces(uidoc, m_wallFloorChannelDict[wallCeillingGroup.Item2.First()].m_channels, sol, normalXYZ);

			if (!faceListElements.Any())
			{
				MessageBox.Show(Resources.VelvaTro.NoIntersectionFound, Resources.VelvaTro.Error, 
					MessageBoxButtons.OK);
				return null;
			}

			// Each row holds the extents {minX, maxX, minY, maxY} in wall-plane UV, the
			// model-space centre, the channel id and a value that is 0 in each row added here.
			List<Tuple<double[], XYZ, ElementId, double>> rowsList = new List<Tuple<double[], XYZ, ElementId, double>>();

			Plane wallPlane = xzFace.GetWallPlane();

			// The bounds start at the opposite extremes so the first projected point sets them. In
			// Standard mode they are reset after every channel. In other modes they keep growing
			// across all channels, which yields the single rectangle that the Magic branch uses.
			double minX = double.MaxValue;
			double minY = double.MaxValue;
			double maxX = double.MinValue;
			double maxY = double.MinValue;

			// The identity transform is passed on, so Hls openings get no link transform from this
			// method.
			Transform tranLink = Transform.Identity;

			foreach (Tuple<FaceListElement, ElementId> faceListElement in faceListElements)
			{
				FaceListElement fle = faceListElement.Item1;
				UV pointLoc = null;

				foreach (Tuple<PlanarFace, PlanarFace> face in fle.faces)
				{
					// Only the second face of each pair contributes points, and empty edge loops
					// are skipped.
					foreach (EdgeArray edgeArray in face.Item2.EdgeLoops)
					{
						if (edgeArray.IsEmpty)
							continue;

						foreach (Edge edge in edgeArray)
						{
							// Each edge is tessellated and every point is projected into the wall
							// plane. Points with U from -0.3 to 0.2 give minX = -0.3 and maxX =
							// 0.2.
							IList<XYZ> xyzList = edge.Tessellate();

							foreach (XYZ xyz in xyzList)
							{
								UV uv = wallPlane.ProjectInto(xyz);

								if (uv.U < minX)
									minX = uv.U;

								if (uv.V < minY)
									minY = uv.V;

								if (uv.U > maxX)
									maxX = uv.U;

								if (uv.V > maxY)
									maxY = uv.V;
							}
						}
					}
				}

				// Standard mode makes one row per channel. The centre is the midpoint of the
				// extents: U from -0.3 to 0.2 gives -0.3 + 0.5 × 0.5 = -0.05. It is evaluated in
				// model space, then shifted by half of param along xyFace's normal.
				if (Data.OpeningCommonType == (int)ApplicationMode.Standard)
				{
					pointLoc = new UV(minX, minY) + 0.5 * (new UV(maxX, maxY) - new UV(minX, minY));
					XYZ extendedPointLoc = wallPlane.Evaluate(pointLoc) + param * 0.5 * xyFace.FaceNormal;

					double[] minMaxRangeArray = new double[] { minX, maxX, minY, maxY };
					rowsList.Add(new Tuple<double[], XYZ, ElementId, double>(minMaxRangeArray, extendedPointLoc, faceListElement.Item2, 0));

					minX = double.MaxValue;
					minY = double.MaxValue;
					maxX = double.MinValue;
					maxY = double.MinValue;
				}
			}

			Level cellingLevel = null;
			Document doc = uidoc.Document;

			// A level is resolved only for Hls or linked openings. StartLevelWD's level is used
			// when it is a Level. Otherwise the active plan view's level is used, and for any
			// other view the level stays null.
			if (Data.OpeningSelectionType == Data.OpeningType.HlsOpening || Data.LinkedWalls)
			{
				if (!(doc.GetElement(Data.StartLevelWD.LevelId) is Level))
				{
					if (doc.ActiveView is ViewPlan viewPlan)
					{
						cellingLevel = doc.GetElement(viewPlan.GenLevel.Id) as Level;
					}
				}
				else
				{
					cellingLevel = doc.GetElement(Data.StartLevelWD.LevelId) as Level;
				}
			}

			Element el = null;
			// Magic mode makes one opening for all channels from the accumulated extents. rowsList
			// stays empty here because rows are added only in Standard mode.
			if (Data.OpeningCommonType == (int)ApplicationMode.Magic)
			{
				try
				{
					List<ElementId> channelIdList_Float = new List<ElementId>();

					foreach (Tuple<FaceListElement, ElementId> fle in faceListElements)
					{
						channelIdList_Float.Add(fle.Item2);
					}
					double openingWidth;
					double openingHeight;
					GetOpeningDimensions(doc, minX, maxX, minY, maxY, Data.OpeningOffsetX_WD, Data.OpeningOffsetY_WD, out openingWidth, out openingHeight);

					UV pointLoc = new UV(minX, minY) + 0.5 * (new UV(maxX, maxY) - new UV(minX, minY));
					XYZ extendedPointLoc = wallPlane.Evaluate(pointLoc) + param * 0.5 * xyFace.FaceNormal;

					// The rectangle is centred on the same midpoint, sized by the stepped width
					// and height.
					List<XYZ> segmentPoints = GetRectangleCorners(wallPlane, pointLoc, openingWidth, openingHeight);

					// A RevitOpening type in unlinked walls cuts the wall itself. An Hls type, or
					// any linked wall, goes to the Hls path. If neither holds, el stays null.
					if (Data.OpeningSelectionType == Data.OpeningType.RevitOpening && !Data.LinkedWalls)
					{
						el = CreateRevitOpening(uidoc, wallEl, channelIdList_Float, segmentPoints);
					}
					else if (Data.OpeningSelectionType == Data.OpeningType.HlsOpening || Data.LinkedWalls)
					{
						el = CreateWallHlsOpening(uidoc, channelIdList_Float, extendedPointLoc, wallEl, tranLink, cellingLevel, openingWidth, openingHeight, param);
					}
				}
				catch (Exception x)
				{
					// An exception is only logged with a timestamp, and the method then returns
					// whatever el holds, possibly null.
					Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, x.Message));
					Trace.Indent();
					Trace.WriteLine(x.StackTrace);
					Trace.Unindent();
					Trace.Flush();
				}
			}
			else
			{
				try
				{
					// Each Standard row is sized from its own extents and gets its own opening.
					foreach (Tuple<double[], XYZ, ElementId, double> el_row in rowsList)
					{
						List < ElementId > channelIdList_Float = new List<ElementId>();

						double openingWidth = 0.0;
						double openingHeight = 0.0;
						GetOpeningDimensions(doc, el_row.Item1[0], el_row.Item1[1], 
							el_row.Item1[2], el_row.Item1[3], Data.OpeningOffsetX_WD, 
							Data.OpeningOffsetY_WD, out openingWidth, out openingHeight);

						channelIdList_Float.Add(el_row.Item3);

						// One opening is made per channel, of the type chosen as above. el is
						// overwritten each time, so only the last created opening is returned.
						if (Data.OpeningSelectionType == Data.OpeningType.RevitOpening && !Data.LinkedWalls)
						{
							// The Revit path recomputes the centre in UV from the row extents,
							// because the corners are built in the wall plane. The Hls path below
							// uses the stored model-space point instead.
							UV pointLoc = new UV(el_row.Item1[0], el_row.Item1[2]) + 0.5 * (new UV(el_row.Item1[1], el_row.Item1[3]) - new UV(el_row.Item1[0], el_row.Item1[2]));
							el = CreateRevitOpening(uidoc, wallEl, channelIdList_Float, GetRectangleCorners(wallPlane, pointLoc, openingWidth, openingHeight));
						}
						else if (Data.OpeningSelectionType == Data.OpeningType.HlsOpening || Data.LinkedWalls)
						{
							el = CreateWallHlsOpening(uidoc, channelIdList_Float, el_row.Item2, wallEl, tranLink, cellingLevel, openingWidth, openingHeight, param);
						}
					}
				}
				catch (Exception x)
				{
					Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, x.Message));
					Trace.Indent();
					Trace.WriteLine(x.StackTrace);
					Trace.Unindent();
					Trace.Flush();
				}
			}

			return el;
		}

		/// <summary>
		/// The corners of an opening's rectangle around pointLoc in the wall's front plane, corners 0 and 2 opposite.
		/// </summary>
		private static List<XYZ> GetRectangleCorners(Plane wallPlane, UV pointLoc, double width, double height)
		{
			List<XYZ> corners = new List<XYZ>();
			// The corners run (-1,-1), (1,-1), (1,1), (-1,1) in UV, scaled by half the size. With
			// width 2 and height 1 around (0,0), they are (-1,-0.5), (1,-0.5), (1,0.5), (-1,0.5).
			foreach (UV corner in new[] { new UV(-1, -1), new UV(1, -1), new UV(1, 1), new UV(-1, 1) })
				corners.Add(wallPlane.Evaluate(pointLoc + new UV(corner.U * width / 2, corner.V * height / 2)));
			return corners;
		}

		/// <summary>
		/// Collect the channels crossing each wall or floor and group walls or floors by shared intersection points.
		/// </summary>
		/// <param name="commandData"></param>
		/// <param name="wallOrFloorList"></param>
		/// <param name="channelList"></param>
		/// <param name="wallFloorChannelDict"></param>
		/// <param name="wallFloorGroupList"></param>
		private static void CreateChannelDict(ExternalCommandData commandData,
			IList<Reference> wallOrFloorList,
			IList<Reference> channelList,
			out Dictionary<Reference, WallCeilingData> wallFloorChannelDict,
			out List<Tuple<XYZ, List<Reference>>> wallFloorGroupList)
		{
			// Sets the shared static Uiapp as a side effect.
			Uiapp = commandData.Application;
			UIDocument uidoc = Uiapp.ActiveUIDocument;
			Document doc = uidoc.Document;

			// Keys are intersection points, so points the comparer treats as equal share one
			// entry. Each value lists (index in the host's first channel intersection list, host
			// reference).
			Dictionary<XYZ, List<Tuple<int, Reference>>> kvpIntersectionCount
				= new Dictionary<XYZ, List<Tuple<int, Reference>>>(new XyzEqualityComparer());

			wallFloorChannelDict = new Dictionary<Reference, WallCeilingData>();
			wallFloorGroupList = new List<Tuple<XYZ, List<Reference>>>();
			Transform tranLink = null;

			try
			{
				foreach (Reference refWallOrFL in wallOrFloorList)
				{
					Element elWallOrFL = uidoc.Document.GetElement(refWallOrFL);

					foreach (Reference refChannel in channelList)
					{
						Element elChannel = uidoc.Document.GetElement(refChannel);

						List<Intersection> intersectionList = new List<Intersection>();
						// Every host is tested against every channel. Only pairs with at least one
						// intersection create data, so a host with no crossing gets no entry.
						CheckCollision(refWallOrFL, refChannel, Data.LinkedWalls, out tranLink, out intersectionList, true);

						if (intersectionList.Count > 0)
						{
							if (!wallFloorChannelDict.ContainsKey(refWallOrFL))
								wallFloorChannelDict.Add(refWallOrFL, new WallCeilingData());

							wallFloorChannelDict[refWallOrFL].m_channels.Add(new ChannelData(refChannel, intersectionList));
						}
					}

					// Combine wall or ceiling with similar reference points.
					if (wallFloorChannelDict.ContainsKey(refWallOrFL) && wallFloorChannelDict[refWallOrFL].m_channels.Count > 0)
					{
						// Only the first channel's intersections of each host are registered for
						// grouping.
						var channelData = wallFloorChannelDict[refWallOrFL].m_channels.First();

						for (int i = 0; i < channelData.m_intersectionList.Count; i++)
						{
							var intersection = channelData.m_intersectionList[i];
							XYZ pt = intersection.IntersectionPoint;
							if (!kvpIntersectionCount.ContainsKey(pt))
								kvpIntersectionCount.Add(pt, new List<Tuple<int, Reference>>());

							kvpIntersectionCount[pt].Add(new Tuple<int, Reference>(i, refWallOrFL));
						}
					}
				}

				{
					// The grouping, for every opening type, needs at least one host with
					// a crossing. Points are ordered along the first channel's axis so that groups
					// are built in order along the channel.
					Reference firstKey = wallFloorChannelDict.Keys.First();
					// An empty dictionary makes First() throw here. The catch then logs it and
					// leaves wallFloorGroupList empty.
					Line lineRef = GetReferenceLine(doc, wallFloorChannelDict[firstKey].m_channels.First().m_r);
					List<XYZ> kvpIntersectionKeys = kvpIntersectionCount.Keys.ToList();

					// Points are ordered by their parameter on the projection onto the channel's
					// unbound axis.
					kvpIntersectionKeys.Sort((a, b) => lineRef.Project(a).Parameter.CompareTo(lineRef.Project(b).Parameter));
					List<XYZ> kvpIntersectionKeysFinished = new List<XYZ>(kvpIntersectionKeys);

					bool firstFl = false;
					foreach (var kvp in kvpIntersectionKeys)
					{
						// A point shared by two hosts adds both of them to the current group;
						// when no group exists yet, one is opened at this point.
						if (kvpIntersectionCount[kvp].Count > 1)
						{
							// The first and last hosts recorded at the point are checked, and
							// entries 0 and 1 are the ones appended.
							if (!wallFloorGroupList.Any())
								wallFloorGroupList.Add(new Tuple<XYZ, List<Reference>>(kvp, new List<Reference>()));
							Reference refKVP = kvpIntersectionCount[kvp].First().Item2;
							if (!wallFloorGroupList.Last().Item2.Contains(refKVP))
							{
								ElementId refEid = doc.GetElement(refKVP).Id;
								wallFloorGroupList.Last().Item2.Add(kvpIntersectionCount[kvp][0].Item2);
							}

							refKVP = kvpIntersectionCount[kvp].Last().Item2;
							if (!wallFloorGroupList.Last().Item2.Contains(refKVP))
							{
								ElementId refEid = doc.GetElement(refKVP).Id;
								wallFloorGroupList.Last().Item2.Add(kvpIntersectionCount[kvp][1].Item2);
							}
						}
						else
						{
							// Points seen by one host alternate through firstFl. The first opens a
							// new group with its host, and the next adds its host to the latest
							// group and resets the flag. For a wall crossed at A then B, A opens
							// (A, [wall]), and B finds the wall already present and only resets
							// the flag.
							if (!firstFl)
							{
								Tuple<XYZ, List<Reference>> wallTuple = new Tuple<XYZ, List<Reference>>(kvp, new List<Reference>());
								Reference refKVP = kvpIntersectionCount[kvp].First().Item2;
								wallTuple.Item2.Add(refKVP);
								wallFloorGroupList.Add(wallTuple);
								ElementId refEid = doc.GetElement(refKVP).Id;
								firstFl = true;
							}
							else
							{
								Reference refKVP = kvpIntersectionCount[kvp].Last().Item2;

								if (!wallFloorGroupList.Last().Item2.Contains(refKVP))
								{
									wallFloorGroupList.Last().Item2.Add(refKVP);
									ElementId refEid = doc.GetElement(refKVP).Id;
								}

								firstFl = false;
							}
						}
					}
				}
			}
			catch (Exception x)
			{
				Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, x.Message));
				Trace.Indent();
				Trace.WriteLine(x.StackTrace);
				Trace.Unindent();
				Trace.Flush();
			}
		}

		/// <summary>
		/// Get the unbound axis line of a channel.
		/// </summary>
		/// <param name="doc"></param>
		/// <param name="rf"></param>
		/// <returns></returns>
		private static Line GetReferenceLine(Document doc, Reference rf)
		{
			Line refChannelRay = null;

			// A family instance uses its first End connector: the axis runs through the connector
			// origin along its BasisZ. First() throws if there is no End connector.
			if (doc.GetElement(rf) is FamilyInstance fi)
			{
				ConnectorSet currentSet = fi.MEPModel.ConnectorManager.Connectors;
				// An empty connector set returns null.
				if (currentSet.IsEmpty || currentSet.Size <= 0)
					return refChannelRay;

				Connector rectCon = (from Connector c in currentSet where c.ConnectorType == ConnectorType.End select c).ToList().First();
				refChannelRay = Line.CreateUnbound(rectCon.CoordinateSystem.Origin, rectCon.CoordinateSystem.BasisZ);
			}
			else if (doc.GetElement(rf) is MEPCurve mc)
			{
				// An MEP curve uses its location line, extended both ways. Curved locations and
				// other element types leave the result null.
				if (((mc.Location as LocationCurve).Curve as Line) is Line l)
				{
					refChannelRay = Line.CreateBound(l.GetEndPoint(0), l.GetEndPoint(1));
					refChannelRay.MakeUnbound();
				}
			}

			return refChannelRay;
		}

		/// <summary>
		/// Let the user pick walls or slabs and the channels crossing them.
		/// </summary>
		/// <param name="commandData"></param>
		/// <param name="wallOrFloorList"></param>
		/// <param name="channelList"></param>
		/// <param name="selectionPoint"></param>
		/// <returns></returns>
		private static bool GetElements(ExternalCommandData commandData,
			out IList<Reference> wallOrFloorList,
			out IList<Reference> channelList,
			out XYZ selectionPoint)
		{
			Uiapp = commandData.Application;
			UIDocument uidoc = Uiapp.ActiveUIDocument;
			Document doc = uidoc.Document;

			wallOrFloorList = null;
			channelList = null;
			selectionPoint = XYZ.Zero;

			try
			{
				// Linked mode picks elements inside links. Otherwise the pick is limited to the
				// document's walls and floors.
				if (Data.LinkedWalls)
				{
					ISelectionFilter wallFilter = new WallInLinkSelectionFilter();
					wallOrFloorList = uidoc.Selection.PickObjects(ObjectType.LinkedElement, wallFilter, Resources.VelvaTro.SelectParallelWallsOrSlabs);
				}
				else
				{
					ISelectionFilter filter = new WallFloorSelectionFilter(doc);
					wallOrFloorList = uidoc.Selection.PickObjects(ObjectType.Element, filter, Resources.VelvaTro.SelectParallelWallsOrSlabs);
				}

				// Picking no host returns false before any channel is picked.
				if (wallOrFloorList.Count == 0)
					return false;

				ISelectionFilter selectionFilter = new ChannelSelectionFilter(doc);

				// In round mode a single channel is picked. A duct is rejected if any of its
				// connectors is not round, while other channel kinds are not checked.
				if (Data.WD_round)
				{
					Reference channel = uidoc.Selection.PickObject(ObjectType.Element, selectionFilter, Resources.VelvaTro.SelectOneRoundChannel);
					Element channelEl = uidoc.Document.GetElement(channel);

					if (channelEl is Duct d)
					{
						foreach (Connector conCh in d.ConnectorManager.Connectors)
						{
							if (conCh.Shape != ConnectorProfileType.Round)
							{
								MessageBox.Show(Resources.VelvaTro.ChannelHasToBeRound, Resources.VelvaTro.Error, MessageBoxButtons.OK);
								return false;
							}
						}
					}
					channelList = new List<Reference> { channel };
				}
				else
				{
					// Otherwise several channels are picked, and an empty pick returns false.
					channelList = uidoc.Selection.PickObjects(ObjectType.Element, selectionFilter, Resources.VelvaTro.SelectChannels);

					if (channelList.Count == 0)
						return false;

					foreach (Reference refChannel in channelList)
					{
						Element channelEl = uidoc.Document.GetElement(refChannel);

						if (channelEl is Duct d)
						{
							foreach (Connector conCh in d.ConnectorManager.Connectors)
							{
								ConnectorProfileType connectorProfileType = conCh.Shape;
							}
						}
					}
				}

				// The pick point of the first channel becomes selectionPoint.
				selectionPoint = channelList.First().GlobalPoint;
			}
			catch (Exception x)
			{
				Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, x.Message));
				Trace.Indent();
				Trace.WriteLine(x.StackTrace);
				Trace.Unindent();
				Trace.Flush();
				return false;
			}

			return true;
		}

		/// <summary>
		/// Get opening size from the projected extents of the channels
		/// </summary>
		/// <param name="doc"></param>
		/// <param name="minX"></param>
		/// <param name="maxX"></param>
		/// <param name="minY"></param>
		/// <param name="maxY"></param>
		/// <param name="OpeningOffsetX"></param>
		/// <param name="OpeningOffsetY"></param>
		/// <param name="width"></param>
		/// <param name="height"></param>
		public static void GetOpeningDimensions(Document doc, double minX, double maxX, double minY, double maxY, double OpeningOffsetX, double OpeningOffsetY, out double width, out double height)
		{
			width = 0.0;
			height = 0.0;

			// The extents become absolute sizes. A zero height, within PRECISION, takes the width,
			// and a zero width takes the height, so a flat projection becomes a square. For
			// example, 0.5 by 0 becomes 0.5 by 0.5.
			double revitOpeningWidth = Math.Abs(maxX - minX);
			double revitOpeningHeight = Math.Abs(maxY - minY);

			if (Util.IsZero(revitOpeningHeight, PRECISION))
				revitOpeningHeight = revitOpeningWidth;
			else if (Util.IsZero(revitOpeningWidth, PRECISION))
				revitOpeningWidth = revitOpeningHeight;

			GetOpeningDimensions(doc, revitOpeningWidth, revitOpeningHeight, OpeningOffsetX, OpeningOffsetY, out width, out height);
		}

		/// <summary>
		/// Get opening size rounded to the document length units and stepped
		/// </summary>
		/// <param name="doc"></param>
		/// <param name="w"></param>
		/// <param name="h"></param>
		/// <param name="OpeningOffsetX"></param>
		/// <param name="OpeningOffsetY"></param>
		/// <param name="width"></param>
		/// <param name="height"></param>
		public static void GetOpeningDimensions(Document doc, double w, double h, double OpeningOffsetX, double OpeningOffsetY, out double width, out double height)
		{
			width = 0.0;
			height = 0.0;

			int roundDigit = 0;
			// The number of rounding digits follows the document's length display units: 4 for
			// meters, 1 for millimeters and 2 for any other unit.
			DisplayUnitType unitType = doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;

			switch (unitType)
			{
				case DisplayUnitType.DUT_METERS:
					roundDigit = 4;
					break;
				case DisplayUnitType.DUT_MILLIMETERS:
					roundDigit = 1;
					break;
				default:
					roundDigit = 2;
					break;
			}

			// Values are scaled by MM_IN_FEET, rounded to those digits, then scaled back, so sizes
			// stay in internal units but snap to the displayed precision.
			double OffsetX = System.Math.Round(OpeningOffsetX * MM_IN_FEET, roundDigit) / MM_IN_FEET;
			double OffsetY = System.Math.Round(OpeningOffsetY * MM_IN_FEET, roundDigit) / MM_IN_FEET;

			double revitOpeningWidth = System.Math.Round(w * MM_IN_FEET, roundDigit) / MM_IN_FEET;
			double revitOpeningHeight = System.Math.Round(h * MM_IN_FEET, roundDigit) / MM_IN_FEET;

			// The zero check is repeated because rounding can turn a very small size into zero.
			if (Util.IsZero(revitOpeningHeight, PRECISION))
				revitOpeningHeight = revitOpeningWidth;
			else if (Util.IsZero(revitOpeningWidth, PRECISION))
				revitOpeningWidth = revitOpeningHeight;

			// The offset is added on both sides before stepping. A width of 0.5 with OffsetX 0.1
			// passes 0.7 to GetOpeningWidthStep.
			width = Data.GetOpeningWidthStep(revitOpeningWidth + 2 * OffsetX);
			height = Data.getOpeningHeightStep(revitOpeningHeight + 2 * OffsetY);
		}

		/// <summary>
		/// Uses the same unit-based rounding on the absolute width, with no offset and no zero
		/// substitution, then applies the width step.
		/// </summary>
		static public double GetSteppedWidth(Document doc, double width)
		{
			int roundDigit = 0;
			DisplayUnitType unitType = doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;

			switch (unitType)
			{
				case DisplayUnitType.DUT_METERS:
					roundDigit = 4;
					break;
				case DisplayUnitType.DUT_MILLIMETERS:
					roundDigit = 1;
					break;
				default:
					roundDigit = 2;
					break;
			}

			return Data.GetOpeningWidthStep(System.Math.Round(Math.Abs(width) * MM_IN_FEET, roundDigit) / MM_IN_FEET);
		}
	}
}
