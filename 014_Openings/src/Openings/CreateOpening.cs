/*
 * Builds openings where channels, given as MEP curves or family instances with connectors, pass
 * through walls or other host elements. CreateChannelDict runs first: for each host reference it
 * records the channels that CheckCollision finds crossing it. For HLS openings it also sorts the
 * crossing points along the channel axis from GetReferenceLine and groups the hosts crossed one
 * after another. CreateStraightWallOpening reads the static m_wallFloorChannelDict, which has the
 * same Reference-to-WallCeilingData shape, for one such group. It extrudes the front face through
 * the host, sizes one opening per intersected element or one combined opening, and passes the
 * result to CreateRevitOpening or CreateWallHlsOpening. GetLevel pairs a host reference with a
 * level and a floor plan.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.DB.Visual;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows.Forms;

namespace Openings
{
    public partial class CreateOpening : IExternalCommand
    {
        //=============================================================================================//
        private static Element CreateStraightWallOpening(
            UIDocument uidoc,
            Element wallDirShapeElement,
            PlanarFace planarFaceFront,
            Tuple<XYZ, List<Reference>> wallCeillingGroup)
        {
            // The group's last host reference supplies the far face: the last intersection face of
            // its first channel is read as a PlanarFace and used as faceOfMinElevation.
            Reference wallFloorReference = wallCeillingGroup.Item2.Last();
            PlanarFace faceOfMinElevation = m_wallFloorChannelDict[wallFloorReference].m_channels.First().m_intersectionList.Last().IntersectionFace as PlanarFace;
            XYZ profilePlaneOrigin = faceOfMinElevation.GetWallPlane().Origin;
            // Height is the distance from the origin of faceOfMinElevation's plane to that origin
            // projected onto the front face's plane, which is the depth to be crossed. For
            // example, planes 0.8 ft apart give a height of 0.8. Math.Abs keeps the value positive
            // whichever side the origin lies on.
            double height = Math.Abs( planarFaceFront.GetWallPlane()
                .ProjectOnto( profilePlaneOrigin ).DistanceTo( profilePlaneOrigin ) );
            wallFloorReference = wallCeillingGroup.Item2.First();
            Solid solid = null;
            var boundaryCurveLoop = planarFaceFront.GetEdgesAsCurveLoops();
            // The front face's loops are extruded by height, opposite to the normal of the first
            // loop's plane, giving a prism that spans the host between the two faces.
            var extrusionDirection = boundaryCurveLoop[0].GetPlane().Normal.Negate();
            solid = GeometryCreationUtilities.CreateExtrusionGeometry( boundaryCurveLoop, extrusionDirection, height );
            PlanarFace profileFace = null;
            PlanarFace directionFace = null;
            // Among the prism's planar faces, the one facing like the front face becomes
            // profileFace, whose plane is the UV frame for sizing. The one facing like
            // faceOfMinElevation becomes directionFace, whose normal later shifts each opening
            // centre.
            foreach( Face rvtFace in solid.Faces )
            {
                if( rvtFace is PlanarFace planarFace )
                {
                    if( planarFace.FaceNormal.IsAlmostEqualTo( planarFaceFront.FaceNormal ) )
                    {
                        profileFace = planarFace;
                    }
                    else if(planarFace.FaceNormal.IsAlmostEqualTo(faceOfMinElevation.FaceNormal))
                    {
                        directionFace = planarFace;
                    }
                }
            }
            // GetPlanarFaces intersects the prism with the first host's channels. Each entry pairs
            // a FaceListElement of face pairs with an ElementId that is later passed on as a
            // profile id.
            List<Tuple<FaceListElement,ElementId>> faceFaceListElements = GetPlanarFaces( uidoc,
                m_wallFloorChannelDict[wallCeillingGroup.Item2.First()].m_channels,solid, extrusionDirection );
            // With no intersected element there is nothing to size, so the user is told and null
            // is returned; callers must handle a null result.
            if( !faceFaceListElements.Any() )
            {
                MessageBox.Show( Openings.Resources.VelvaTro.NoIntersectionFound, Openings.Resources.VelvaTro.Error, MessageBoxButtons.OK );
                return null;
            }
            // Each entry holds {minU, maxU, minV, maxV}, the opening centre, the element id and a
            // fourth value set to 0, describing one per-element opening.
            List<Tuple<double[],XYZ,ElementId,double>> outPutDimensions=new List<Tuple<double[],XYZ, ElementId, double>>();
            Plane wallPlaneOpening = profileFace.GetWallPlane();
            // The UV bounding box starts inverted, so the first projected point sets all four
            // bounds.
            double minU = double.MaxValue;
            double minV = double.MaxValue;
            double maxU = double.MinValue;
            double maxV = double.MinValue;
            Transform transform = Transform.Identity;
            // Every tessellated point on both faces of every pair is projected into the profile
            // plane and widens the box.
            foreach( Tuple<FaceListElement,ElementId> listfaces in faceFaceListElements)
            {
                FaceListElement faceListElement = listfaces.Item1;
                UV profileCenter = null;
                foreach( Tuple<PlanarFace,PlanarFace> biconvexLensFace in faceListElement.faces)
                {
                    foreach( EdgeArray edgeArray in biconvexLensFace.Item1.EdgeLoops )
                    {
                        if( edgeArray.IsEmpty ) continue;
                        foreach( Edge edge in edgeArray )
                        {
                            foreach( XYZ p in edge.Tessellate() )
                            {
                                UV op = wallPlaneOpening.ProjectInto( p );
                                if( op.U < minU ) minU = op.U;
                                if( op.V < minV ) minV = op.V;
                                if( op.U > maxU ) maxU = op.U;
                                if( op.V > maxV ) maxV = op.V;
                            }
                        }
                    }
                    foreach( EdgeArray edgeArray in biconvexLensFace.Item2.EdgeLoops )
                    {
                        if( edgeArray.IsEmpty ) continue;
                        foreach( Edge edge in edgeArray )
                        {
                            foreach( XYZ p in edge.Tessellate() )
                            {
                                UV op = wallPlaneOpening.ProjectInto( p );
                                if( op.U < minU ) minU = op.U;
                                if( op.V < minV ) minV = op.V;
                                if( op.U > maxU ) maxU = op.U;
                                if( op.V > maxV ) maxV = op.V;
                            }
                        }
                    }
                }
                XYZ loc = null;
                // Type 0 makes one opening per element. The box centre is evaluated on the plane,
                // for example U 2..4 and V 1..3 giving (3, 2), and is moved half the height along
                // directionFace's normal. The box then resets for the next element. For any other
                // type the box is never reset, so after the loop it covers all elements.
                if (Data.OpeningCommonType == 0)
                {
                    profileCenter = new UV( minU, minV ) + 0.5 * ( new UV( maxU, maxV ) - new UV( minU, minV ) );
                    loc = wallPlaneOpening.Evaluate( profileCenter ) + height * 0.5 * directionFace.FaceNormal;
                    double[] ptArray = new double[]{minU, maxU, minV, maxV};
                    outPutDimensions.Add( new Tuple<double[], XYZ, ElementId, double>( ptArray, loc,
                        listfaces.Item2, 0d ) );
                    minU = double.MaxValue;
                    minV = double.MaxValue;
                    maxU = double.MinValue;
                    maxV = double.MinValue;
                }
            }
            // The level is only resolved for HLS or linked-wall openings. It is
            // Data.StartLevelWD's element if that resolves to a Level, otherwise the active plan
            // view's generated level, and otherwise null.
            Level wallLevel = null;
            Document doc = uidoc.Document;
            if( Data.OpeningSelectionType == Data.OpeningType.HlsOpening ||
                Data.LinkedWalls )
            {
                if( !( doc.GetElement( Data.StartLevelWD.LevelId ) is Level ) )
                {
                    if( doc.ActiveView is ViewPlan viewPlan )
                    {
                        wallLevel = doc.GetElement( viewPlan.GenLevel.Id ) as Level;
                    }
                }
                else
                {
                    wallLevel = doc.GetElement( Data.StartLevelWD.LevelId ) as Level;
                }
            }
            Element openingElement = null;
            // Type 1 makes a single opening from the combined box and passes every intersected
            // element id as a profile.
            if (Data.OpeningCommonType == 1 )
            {
                try
                {
                    List<ElementId> profileIds = new List<ElementId>();
                    foreach( Tuple<FaceListElement, ElementId> faceList in faceFaceListElements )
                    {
                        profileIds.Add( faceList.Item2 );
                    }
                    // GetOpeningDimensions takes the combined box with the X and Y offsets. Its
                    // newMinU and newMaxV outputs replace the raw bounds in the HLS calls, while
                    // the centre still comes from the raw box.
                    GetOpeningDimensions( doc, minU, maxU, minV, maxV, Data.OpeningOffsetX_WD, Data.OpeningOffsetY_WD, 
                        out double newMinU, out double newMaxV );
                    UV profileCenter = new UV( minU, minV ) + 0.5 * ( new UV( maxU, maxV ) - new UV( minU, minV ) );
                    XYZ loc = wallPlaneOpening.Evaluate( profileCenter ) + height * 0.5 * directionFace.FaceNormal;
                    List<XYZ> intersectionPoints = new List<XYZ>();
                    // Circular openings on non-linked hosts go through CreateRevitOpening, with
                    // the host cast to Wall and an empty point list. HLS or linked-wall openings
                    // go through CreateWallHlsOpening.
                    if (Data.OpeningSelectionType == Data.OpeningType.CircularOpening
                        && !Data.LinkedWalls )
                    {
                        Wall wall = wallDirShapeElement as Wall;
                        openingElement = CreateRevitOpening( uidoc, wall, profileIds, intersectionPoints );
                    }
                    else if (Data.OpeningSelectionType == Data.OpeningType.HlsOpening ||
                            Data.LinkedWalls )
                    {
                        // A Wall host is passed as it is. Any other host needs a base line, which
                        // is built below from its intersection face.
                        if(wallDirShapeElement is Wall)
                        {
                            openingElement = CreateWallHlsOpening( uidoc,
                                profileIds, loc, wallDirShapeElement, transform, wallLevel, newMinU, newMaxV, height );
                        }
                        else
                        {
                            // Scans every edge of the first channel's first intersection face for
                            // the lowest horizontal edge. minZ only moves when a horizontal edge
                            // is accepted, so a lower sloped edge does not hide a higher
                            // horizontal one. If no edge qualifies, the face's first edge is kept.
                            double minZ = double.MaxValue;
                            Edge minEdge = m_wallFloorChannelDict[wallCeillingGroup.Item2.First()].m_channels.First().m_intersectionList.First().IntersectionFace.EdgeLoops[0][0];
                            foreach( EdgeArray ea in m_wallFloorChannelDict[wallCeillingGroup.Item2.First()].m_channels.First().m_intersectionList.First().IntersectionFace.EdgeLoops)
                            {
                                foreach( Edge e in ea)
                                {
                                    double z = e.Evaluate( 0 ).Z;
                                    if( z < minZ )
                                    {
                                        // Only edges whose two ends share the same Z, within the
                                        // vertex tolerance, count as horizontal.
                                        if( Math.Abs( e.Evaluate( 1 ).Z - z ) < doc.Application.VertexTolerance )
                                        {
                                            minZ = e.Evaluate( 0 ).Z;
                                            minEdge = e;
                                        }
                                    }
                                }
                            }
                            // The chosen edge becomes the base line, and its start point selects
                            // the level through OpeningUtil.GetLevel.
                            XYZ start = minEdge.Evaluate( 0 );
                            XYZ end = minEdge.Evaluate( 1 );
                            double elevation = double.MaxValue;
                            Line wallCurve = Line.CreateBound( start, end);
                            OpeningUtil.GetLevel( doc, start, out wallLevel, out elevation );
                            // This path returns at once instead of assigning openingElement.
                            return CreateWallHlsOpening( uidoc,
                                profileIds, loc, wallCurve, wallLevel, newMinU, newMaxV, height, 0, "X" );
                        }
                    }
                }
                catch(Exception ex)
                {
                    // Errors are written to the trace listeners with a time stamp and stack trace,
                    // then swallowed. openingElement keeps whatever was assigned before the
                    // failure, possibly null.
                    Trace.WriteLine( string.Format( "[{0}]:{1}", DateTime.Now, ex.Message ) );
                    Trace.Indent();
                    Trace.WriteLine( ex.StackTrace );
                    Trace.Unindent();
                    Trace.Flush();
                }
            }
            else
            {
                // Any type other than 1 builds one opening per entry of outPutDimensions. Entries
                // are only added for type 0, so for other types nothing is created and null is
                // returned.
                try
                {
                    // Each pass overwrites openingElement, so only the last opening created is
                    // returned.
                    foreach( Tuple<double[] ,XYZ, ElementId, double> outPutDimension in outPutDimensions )
                    {
                        List<ElementId> profileIds = new List<ElementId>();
                        // Each element's own box goes through the same offset adjustment, and its
                        // id is the only profile for that opening.
                        GetOpeningDimensions( doc, outPutDimension.Item1[0], outPutDimension.Item1[1], outPutDimension.Item1[2],
                            outPutDimension.Item1[3], Data.OpeningOffsetX_WD, Data.OpeningOffsetY_WD, out double newMinU, out double newMaxV );
                        
                        profileIds.Add( outPutDimension.Item3 );
                        if(wallDirShapeElement is Wall wall)
                        {
                            openingElement = CreateWallHlsOpening( uidoc,
                                profileIds, outPutDimension.Item2, wall, transform, wallLevel, newMinU, newMaxV, height);
                        }
                        else
                        {
                            // This is the same lowest-horizontal-edge search as in the
                            // single-opening branch, repeated for each entry. It always reads the
                            // first channel's first intersection face, so every entry gets the
                            // same base line and level.
                            double minZ = double.MaxValue;
                            Edge minEdge = m_wallFloorChannelDict[wallCeillingGroup.Item2.First()].m_channels.First().m_intersectionList.First().IntersectionFace.EdgeLoops[0][0];
                            foreach( EdgeArray ea in m_wallFloorChannelDict[wallCeillingGroup.Item2.First()].m_channels.First().m_intersectionList.First().IntersectionFace.EdgeLoops)
                            {
                                foreach( Edge e in ea)
                                {
                                    double z = e.Evaluate( 0 ).Z;
                                    if( z < minZ )
                                    {
                                        if( Math.Abs( e.Evaluate( 1 ).Z - z ) < doc.Application.VertexTolerance )
                                        {
                                            minZ = e.Evaluate( 0 ).Z;
                                            minEdge = e;
                                        }
                                    }
                                }
                            }
                            XYZ start = minEdge.Evaluate( 0 );
                            XYZ end = minEdge.Evaluate( 1 );
                            double elevation = double.MaxValue;
                            Line wallCurve = Line.CreateBound( start, end);
                            OpeningUtil.GetLevel( doc, start, out wallLevel, out elevation );
                            openingElement = CreateWallHlsOpening( uidoc,
                                profileIds, outPutDimension.Item2, wallCurve, wallLevel, newMinU, newMaxV, height, 0, "X" );
                        }
                    }
                }
                catch( Exception ex )
                {
                    Trace.WriteLine( string.Format( "[{0}]:{1}", DateTime.Now, ex.Message ) );
                    Trace.Indent();
                    Trace.WriteLine( ex.StackTrace );
                    Trace.Unindent();
                    Trace.Flush();
                }
            }
            // Null when no opening was created or when an exception occurred before any
            // assignment.
            return openingElement;
        }
        //=============================================================================================//
        private static Level GetLevel( UIDocument uidoc,
            Reference wallFloorReference, out ViewPlan viewPlan)
        {
            // Returns a level for a host reference and, through viewPlan, a floor plan to go with
            // it. DirectShape hosts take both from the stored start-level settings:
            // Data.StartLevelWD's level and the first floor plan named Data.StartLevelNameWD.
            // viewPlan stays null when no plan has that name.
            viewPlan = null;
            Level level = null;
            Document doc = uidoc.Document;
            if( doc.GetElement( wallFloorReference ) is DirectShape )
            {
                level = doc.GetElement( Data.StartLevelWD.LevelId ) as Level;
                var collector = new FilteredElementCollector( doc ).OfClass( typeof( ViewPlan ) );
                foreach( ViewPlan vw in collector )
                {
                    if( vw.ViewType == ViewType.FloorPlan &&
                        vw.Name.Equals( Data.StartLevelNameWD ) )
                    {
                        viewPlan = vw;
                        break;
                    }
                }
            }
            else
            {
                // Other hosts take the level CAx_Util.GetLevel returns. If that is null, viewPlan
                // stays null and null is returned.
                level = CAx_Util.GetLevel( uidoc, wallFloorReference );
                if( level != null )
                {
                    double minElevation = double.MaxValue;
                    var collector = new FilteredElementCollector( doc ).OfClass( typeof( ViewPlan ) );
                    // A floor plan named like the level wins and ends the search. Until then, the
                    // floor plan whose generated level has the lowest non-negative elevation is
                    // held as the fallback. For example, plans at -3, 0 and 10 leave the one at 0.
                    foreach( ViewPlan vw in collector )
                    {
                        if( vw.ViewType == ViewType.FloorPlan )
                        {
                            if( vw.Name.Equals( level.Name ) )
                            {
                                viewPlan = vw;
                                break;
                            }
                            else if( vw.GenLevel != null )
                            {
                                double elevation = vw.GenLevel.Elevation;
                                if( elevation >= 0 && elevation < minElevation )
                                {
                                    minElevation = elevation;
                                    viewPlan = vw;
                                }
                            }
                        }
                    }
                    // The plan's level replaces the element's level; if no floor plan matched,
                    // the element's level is kept.
                    if( viewPlan != null )
                        level = viewPlan.GenLevel;
                }
            }
            return level;
        }
        //=============================================================================================//
        private static void CreateChannelDict( ExternalCommandData commandData, IList<Reference> wallOrFloorList,
            IList<Reference> channelList, out Dictionary<Reference,WallCeilingData> wallFloorChannelDict, out List<Tuple<XYZ, List<Reference>>> wallFloorGroupList)
        {
            // Both outputs are created before the try block, so even after a logged failure the
            // caller receives collections, possibly empty or partly filled, rather than null. The
            // UI application is also stored in Uiapp.
            UIApplication uiApp = commandData.Application;
            Uiapp = uiApp;
            UIDocument uiDoc = uiApp.ActiveUIDocument;
            Document doc = uiDoc.Document;
            // Intersection points are keyed through XyzEqualityComparer, so points it treats as
            // equal share one entry. Each value lists pairs of (index of the point in the host's
            // first-channel intersection list, host reference).
            var wallCeilingChannelDict = new Dictionary<XYZ, List<Tuple<int,Reference>>>(new XyzEqualityComparer());
            wallFloorChannelDict = new Dictionary<Reference, WallCeilingData>();
            wallFloorGroupList = new List<Tuple<XYZ, List<Reference>>>();
            Transform xForm = null;
            try
            {
                foreach( Reference wallFloorRef in wallOrFloorList )
                {
                    foreach( Reference channelRef in channelList )
                    {
                        // Every host is tested against every channel, with Data.LinkedWalls passed
                        // to CheckCollision. A host with no crossings never gets a dictionary
                        // entry.
                        CheckCollision( wallFloorRef, channelRef, Data.LinkedWalls,  out xForm, out List<Intersection> intersectionPoints, true );
                        if( intersectionPoints.Count > 0 )
                        {
                            if( !wallFloorChannelDict.ContainsKey( wallFloorRef ) )
                            {
                                wallFloorChannelDict.Add( wallFloorRef, new WallCeilingData() );
                            }
                            wallFloorChannelDict[wallFloorRef].m_channels.Add( new ChannelData( channelRef, intersectionPoints ) );
                        }
                    }
                    // Only a host's first channel feeds the point map, so crossings of later
                    // channels take no part in grouping.
                    if( wallFloorChannelDict.ContainsKey( wallFloorRef ) &&
                        wallFloorChannelDict[wallFloorRef].m_channels.Count > 0 )
                    {
                        ChannelData channelData = wallFloorChannelDict[wallFloorRef].m_channels.First();
                        for( int i = 0; i < channelData.m_intersectionList.Count; i++ )
                        {
                            XYZ interSectionPoint = channelData.m_intersectionList[i].IntersectionPoint;
                            if( !wallCeilingChannelDict.ContainsKey( interSectionPoint ) )
                            {
                                wallCeilingChannelDict.Add( interSectionPoint, new List<Tuple<int, Reference>>() );
                            }
                            wallCeilingChannelDict[interSectionPoint].Add( new Tuple<int, Reference>( i, wallFloorRef ) );
                        }
                    }
                }
                // For HLS openings the points are ordered along the axis of the first host's first
                // channel. Keys.First throws when no host was hit, and that exception lands in the
                // catch.
                if( Data.OpeningSelectionType == Data.OpeningType.HlsOpening )
                {
                    Reference wallFloorReference = wallFloorChannelDict.Keys.First();
                    Line lineRef = GetReferenceLine( doc, wallFloorChannelDict[wallFloorReference].m_channels.First().m_r );
                    List<XYZ> intersectionPoints = wallCeilingChannelDict.Keys.ToList();
                    // Project on the unbound axis returns a parameter along the whole line, so
                    // points beyond the channel's ends still sort by position.
                    intersectionPoints.Sort( ( XYZ a, XYZ b ) => lineRef.Project( a ).Parameter.CompareTo( lineRef.Project( b ).Parameter ) );
                    // first records whether an unshared point has opened a group that is still
                    // waiting for its closing point. For example, sorted points p1 (A), p2 (A and
                    // B) and p3 (B) behave as follows: p1 opens group [A], p2 adds B, and p3 finds
                    // B already present and closes the group. The result is one group [A, B] keyed
                    // at p1.
                    bool first = false;
                    foreach( XYZ point in intersectionPoints )
                    {
                        // A point shared by more than one element joins those elements into the
                        // current group; when no group exists yet, one is opened at this point.
                        if( wallCeilingChannelDict[point].Count > 1 )
                        {
                            if( !wallFloorGroupList.Any() )
                                wallFloorGroupList.Add( new Tuple<XYZ, List<Reference>>( point, new List<Reference>() ) );
                            // When exactly two hosts share the point, both are added to the newest
                            // group unless they are already in it, which links the two hosts.
                            Reference reference = wallCeilingChannelDict[point].First().Item2;
                            if( !wallFloorGroupList.Last().Item2.Contains( reference ) )
                            {
                                wallFloorGroupList.Last().Item2.Add( wallCeilingChannelDict[point][0].Item2);
                            }
                            reference = wallCeilingChannelDict[point].Last().Item2;
                            if( !wallFloorGroupList.Last().Item2.Contains( reference ) )
                            {
                                wallFloorGroupList.Last().Item2.Add( wallCeilingChannelDict[point][1].Item2);
                            }
                        }
                        else
                        {
                            // Unshared points alternate. The first of a pair starts a new group
                            // holding its host; the next adds its host to the newest group and
                            // closes it.
                            if( !first )
                            {
                                var newItem = new Tuple<XYZ, List<Reference>>( point, new List<Reference>() );
                                Reference reference = wallCeilingChannelDict[point].First().Item2;
                                newItem.Item2.Add( reference );
                                wallFloorGroupList.Add( newItem );
                                first = true;
                            }
                            else
                            {
                                Reference reference = wallCeilingChannelDict[point].Last().Item2;
                                if( !wallFloorGroupList.Last().Item2.Contains( reference ) )
                                {
                                    wallFloorGroupList.Last().Item2.Add( reference );
                                }
                                first = false;
                            }
                        }
                    }
                }
            }
            catch( Exception ex )
            {
                Trace.WriteLine( string.Format( "[{0}]:{1}", DateTime.Now, ex.Message ) );
                Trace.Indent();
                Trace.WriteLine( ex.StackTrace );
                Trace.Unindent();
                Trace.Flush();
            }
        }
        //=============================================================================================//
        private static Line GetReferenceLine( Document doc, Reference channelRef)
        {
            // Returns an unbound line along the channel's axis, or null for elements that are
            // neither a FamilyInstance nor an MEPCurve.
            Line line = null;
            if( doc.GetElement( channelRef ) is FamilyInstance fi )
            {
                ConnectorSet cSet = fi.MEPModel.ConnectorManager.Connectors;
                if( !cSet.IsEmpty && cSet.Size > 0 )
                {
                    // A family instance's axis runs through the origin of its first End connector,
                    // along that connector's Z basis. First throws when no connector has type End.
                    Connector connector = cSet.Cast<Connector>().Where( c => c.ConnectorType == ConnectorType.End ).ToList().First<Connector>();
                    line = Line.CreateUnbound( connector.CoordinateSystem.Origin, connector.CoordinateSystem.BasisZ );
                }
            }
            else if( doc.GetElement(channelRef) is MEPCurve mEpCurve )
            {
                // An MEPCurve's location line is rebuilt from its end points and made unbound, so
                // projections are not limited to the segment.
                Line curve = ( ( mEpCurve.Location as LocationCurve ).Curve ) as Line;
                line = Line.CreateBound( curve.GetEndPoint( 0 ), curve.GetEndPoint( 1 ) );
                line.MakeUnbound();
            }
            return line;
        }
    }
}
