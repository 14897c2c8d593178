using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using System.Drawing;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;
using VelvaTro_Utils;
using MivaRia.Resources;
using MathNet.Spatial.Euclidean;
using MathNet.Spatial.Units;
using Curve = Autodesk.Revit.DB.Curve;

namespace MivaRia
{
	public partial class CreateOpening : IExternalCommand
	{
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(CreateOpening));

		/// <summary>
		/// Treats points as equal within the API's IsAlmostEqualTo tolerance, so hashing must send
		/// near-equal points to the same bucket.
		/// </summary>
		public class XyzEqualityComparer : IEqualityComparer<XYZ>
		{
			public bool Equals(XYZ p, XYZ q)
			{
				return p.IsAlmostEqualTo(q);
			}

			public int GetHashCode(XYZ p)
			{
				// Hashes the formatted point string, so two points that IsAlmostEqualTo accepts
				// but that format differently land in different buckets and a set or dictionary
				// will not match them.
				return Util.PointString(p).GetHashCode();
			}
		}

		/// <summary>
		/// Near-equal points compare as 0; other points are ordered by X, then Y, then Z.
		/// </summary>
		public class XyzComparer : IComparer<XYZ>
		{
			public int Compare(XYZ p, XYZ q)
			{
				if (!p.IsAlmostEqualTo(q))
				{
					return p.X != q.X ? p.X.CompareTo(q.X) : p.Y != q.Y ? p.Y.CompareTo(q.Y) : p.Z.CompareTo(q.Z);
				}

				return 0;
			}
		}


		/// <summary>
		/// Check collision between Wall/ceilling solid and a channel solid
		/// </summary>
		/// <param name="wallOrCeillingRef">reference of a wall or ceilling Face</param>
		/// <param name="channelRef">reference of a channel</param>
		/// <param name="isRefLink">a parameter to check if reference is linked element or not</param>
		/// <param name="transRef">a parameter to indicates Transform</param>
		/// <param name="isList">a returned list of intersection</param>
		/// <returns>collision between Wall/ceilling solid and a channel solid</returns>
		public static bool CheckCollisionWallCeillingRef(Reference wallOrCeillingRef, Reference channelRef,
			out bool isRefLink, out Transform transRef, out List<Intersection> isList)
		{
			// Reads the active document from the static Uiapp, so this must run while a document
			// is open in the UI.
			UIDocument uidoc = Uiapp.ActiveUIDocument;
			Document doc = uidoc.Document;

			// isRefLink is set false here and never changed, so only the else branch below ever
			// runs and the reference is looked up in the host document.
			isRefLink = false;
			Element wallCeillingElem = null;
			transRef = null;

			if (isRefLink)
			{
				// link wall/ceilling
				RevitLinkInstance linkInstance = doc.GetElement(wallOrCeillingRef) as RevitLinkInstance;
				Document linkDocument = linkInstance.GetLinkDocument();

				Transform reverseTransform = linkInstance.GetTransform().Inverse;
				wallCeillingElem = linkDocument.GetElement(wallOrCeillingRef.LinkedElementId);
			}
			else
			{
				wallCeillingElem = doc.GetElement(wallOrCeillingRef);
			}

			Type t = wallCeillingElem.GetType();
			Element wc = wallCeillingElem;

			// ComputeReferences is set so the faces returned carry references that later steps can
			// use.
			Options gOpt = new Options();
			gOpt.ComputeReferences = true;

			isList = new List<Intersection>();
			foreach (GeometryObject gObject in wc.get_Geometry(gOpt))
			{
				// Only objects whose exact type is Solid are examined; instances and other
				// geometry wrappers are skipped.
				if (gObject.GetType() == typeof(Solid))
				{
					Solid gSolid = gObject as Solid;

					Line channelAxis = null;
					IntersectionResultArray results;

					ConnectorSet conns = null;
					FamilyInstance el = doc.GetElement(channelRef) as FamilyInstance;

					Element elem2 = doc.GetElement(channelRef);

					// If channel is FamilyInstance
					if (el != null)
					{
						conns = el.MEPModel.ConnectorManager.Connectors;
						// A run is modelled from exactly two connectors; a fitting with one, three
						// or more connectors gets no axis and adds no intersections.
						if ((conns.IsEmpty == false) && (conns.Size == 2))
						{
							List<XYZ> xyz = new List<XYZ>();

							foreach (Connector cons in conns)
							{
								xyz.Add(cons.CoordinateSystem.Origin);
							}

							// The axis is made unbound so the channel finds the wall face even
							// when its own ends stop short of the face or pass beyond it.
							channelAxis = Line.CreateBound(xyz[0], xyz[1]);
							channelAxis.MakeUnbound();
						}
					}
					else // if Channel is a duct
					{
						Duct el2 = elem2 as Duct;
						if (el2 != null)
						{
							Line el2OrigLine = (el2.Location as LocationCurve).Curve as Line;

							// MEP Curves does not allow the SetUnBound, thereby workarround
							channelAxis = Line.CreateBound(el2OrigLine.GetEndPoint(0), el2OrigLine.GetEndPoint(1));
							channelAxis.MakeUnbound();
						}
					}

					// Every face of every solid is tried, so a straight axis through a wall
					// usually yields two hits, one on each side.
					foreach (Face currentFace in gSolid.Faces)
					{
						try
						{
							if (channelAxis != null)
							{
								currentFace.Intersect(channelAxis, out results);

								if (results != null && results.IsEmpty == false)
								{
									foreach (IntersectionResult result in results)
									{
										// A non-planar face casts to null, so an Intersection may
										// hold a null face beside its point.
										isList.Add(new Intersection(currentFace as PlanarFace, result.XYZPoint));
									}
								}
							}
						}
						catch (NullReferenceException e)
						{
							// quickfix: yet channel is not created, no profile curves available in an inserted sleeve
							return false;
						}
					}
				}
			}

			// Returns true even when no face was hit; callers must check whether isList is empty.
			return true;
		}


		/// <summary>
		/// Check collision between a solid and a channel solid
		/// </summary>
		/// <param name="geomSolid">a solid geom</param>
		/// <param name="channelRef">Channel reference</param>
		/// <param name="isList">a returned list of intersection</param>
		/// <returns>collision between a solid and a channel solid</returns>
		public static bool CheckCollisionSolid(Solid geomSolid, Reference channelRef, out List<Intersection> isList)
		{
			// Same test as above, but on a given solid and for any MEPCurve, which covers ducts,
			// pipes, cable trays and conduits.
			UIDocument uidoc = Uiapp.ActiveUIDocument;
			Document doc = uidoc.Document;

			isList = new List<Intersection>();
			Line channelAxis = null;
			IntersectionResultArray results;

			Element elem = doc.GetElement(channelRef);
			MEPCurve el = elem as MEPCurve;
			// A family instance takes priority; its axis runs between its two connector origins.
			FamilyInstance fi = doc.GetElement(channelRef) as FamilyInstance;

			if (fi != null)
			{
				ConnectorSet conns = fi.MEPModel.ConnectorManager.Connectors;
				if ((conns.IsEmpty == false) && (conns.Size == 2))
				{
					List<XYZ> xyz = new List<XYZ>();

					foreach (Connector cons in conns)
					{
						xyz.Add(cons.CoordinateSystem.Origin);
					}

					channelAxis = Line.CreateBound(xyz[0], xyz[1]);
					channelAxis.MakeUnbound();
				}
			}
			else // if Channel is duct, pipe, cabletray or conduit
			{
				if (el != null)
				{
					// The location curve is cast to Line, so a curved MEP run has no axis here.
					Line elOrigLine = (el.Location as LocationCurve).Curve as Line;

					// MEP Curves does not allow the SetUnBound, thereby workarround
					channelAxis = Line.CreateBound(elOrigLine.GetEndPoint(0), elOrigLine.GetEndPoint(1));
					channelAxis.MakeUnbound();
				}
			}


			foreach (Face currentFace in geomSolid.Faces)
			{
				try
				{
					if (channelAxis != null)
					{
						currentFace.Intersect(channelAxis, out results);

						if (results != null && results.IsEmpty == false)
						{
							foreach (IntersectionResult result in results)
							{
								isList.Add(new Intersection(currentFace as PlanarFace, result.XYZPoint));
							}
						}
					}
				}
				catch (NullReferenceException e)
				{
					// quickfix: yet channel is not created, no profile curves available in an inserted sleeve
					return false;
				}
			}

			// True means the faces were searched, not that an intersection was found.
			return true;
		}

		/// <summary>
		/// Always returns null once the pick is done; the element and pick point are read but not
		/// used, and wallCeillingElem is a value parameter, so setting it has no effect for the
		/// caller.
		/// </summary>
		public static PlanarFace SelectCeilingAndFloorOrWallFace(UIApplication uiapp, Element wallCeillingElem,
			Autodesk.Revit.DB.Curve channelCurve,
			out bool isRefLink, out Transform trans)
		{
			UIDocument uidoc = uiapp.ActiveUIDocument;
			Document doc = uidoc.Document;
			Autodesk.Revit.UI.Selection.Selection sel = uidoc.Selection;

			wallCeillingElem = null;
			isRefLink = false;
			trans = null;

			Reference pickedRef = null;
			try
			{
				// PickObject throws when the user presses Escape; that case returns null.
				pickedRef = sel.PickObject(ObjectType.PointOnElement, Resources.VelvaTro.SelectWallCeilingAndFloorFace);
			}
			catch (System.Exception)
			{
				// user cancelled the operation
				return null;
			}

			Element elem = doc.GetElement(pickedRef);
			XYZ point = pickedRef.GlobalPoint;

			Type t = elem.GetType();

			return null;
		}


		/// <summary>
		/// Works out which wall, floor or ceiling face lies under the picked point, in the host or
		/// in a linked model.
		/// </summary>
		public static PlanarFace SelectWallCeillingFace(UIApplication uiapp, Reference pickedRef,
			Element wallCeillingElem,
			out bool isRefLink, out Transform transRef)
		{
			Document doc = uiapp.ActiveUIDocument.Document;

			Element elem = doc.GetElement(pickedRef);

			wallCeillingElem = null;
			isRefLink = false;
			transRef = null;

			XYZ point = pickedRef.GlobalPoint;

			Type t = elem.GetType();
			Element wcElem = null;

			// A pick inside a link returns the link instance; the linked element id is then taken
			// from the stable reference string.
			if (typeof(RevitLinkType) == t || typeof(RevitLinkInstance) == t || typeof(Instance) == t)
			{
				Instance linkinstance = elem as Instance;

				transRef = linkinstance.GetTransform();
				isRefLink = true;
				string strRef = pickedRef.ConvertToStableRepresentation(doc);
				string[] idString = strRef.Split(':');
				int linkedElementId;
				// Takes the third field from the end of the colon-separated stable representation
				// as the linked element id; if parsing fails the id stays 0.
				int.TryParse(idString[idString.Length - 3], out linkedElementId);
				Reference linkedElemRef = Reference.ParseFromStableRepresentation(doc, strRef);

				IEnumerable<Document> linkedDocs = GetLinkedDocuments(doc);

				foreach (Document linkedDoc in linkedDocs)
				{
					// Matches the link by its instance name containing the document title, so the
					// first title found in the name wins.
					if (elem.Name.Contains(linkedDoc.Title))
					{
						wcElem = linkedDoc.GetElement(new ElementId(linkedElementId));
						break;
					}
				}
			}
			else
			{
				isRefLink = false;
				wcElem = elem;
			}


			// Anything other than a wall, floor or ceiling, including an unresolved link element,
			// gives null.
			if (!(wcElem is Wall) && !(wcElem is CeilingAndFloor))
			{
				return null;
			}

			wallCeillingElem = wcElem;
			Options opt = new Options();
			opt.ComputeReferences = true;

			XYZ pickPoint = point;
			RevitLinkInstance rlInst = elem as RevitLinkInstance;
			if (rlInst != null)
			{
				// The pick point comes in host coordinates; it is moved into link coordinates
				// before it is compared with link geometry.
				pickPoint = rlInst.GetTransform().Inverse.OfPoint(point);
			}


			// pick the face that my point lay on.
			foreach (GeometryObject gObject in wcElem.get_Geometry(opt))
			{
				if (gObject.GetType() == typeof(Solid))
				{
					Solid gSolid = gObject as Solid;
					foreach (Face face in gSolid.Faces)
					{
						try
						{
							foreach (EdgeArray loop in face.EdgeLoops)
							{
								foreach (Edge e in loop)
								{
									Curve c = e.AsCurve();
									XYZ p1 = c.GetEndPoint(0);
									XYZ p2 = c.GetEndPoint(1);
								}
							}

							// A face counts as picked when the point's projection on it lies
							// within PRECISION of the point; a face the point does not project
							// onto gives null and is passed over.
							IntersectionResult projection = face.Project(pickPoint);
							if (projection == null)
								continue;
							XYZ pf = projection.XYZPoint;
							double tolerance = pf.DistanceTo(pickPoint);

							if (tolerance < PRECISION)
							{
								// Non-planar faces give null here, just like a miss.
								return face as PlanarFace;
							}
						}
						catch (Exception ex)
						{
							throw;
						}
					}
				}
			}

			return null;
		}


		public static IEnumerable<ExternalFileReference> GetLinkedFileReferences(Document _document)
		{
			var linkedTypes = new FilteredElementCollector(_document).OfClass(typeof(RevitLinkType));

			// Reads all values before the collector is disposed on the next line.
			List<ExternalFileReference> linkedFiles = linkedTypes.Select(x => x.GetExternalFileReference()).ToList();

			linkedTypes.Dispose();
			return linkedFiles;
		}

		/// <summary>
		/// A linked document is matched only when its PathName equals the user-visible path
		/// exactly, so a link opened from another path is left out.
		/// </summary>
		public static IEnumerable<Document> GetLinkedDocuments(Document _document)
		{
			IEnumerable<ExternalFileReference> linkedFiles = GetLinkedFileReferences(_document);

			List<string> linkedFileNames = linkedFiles.Select(
					x => ModelPathUtils.ConvertModelPathToUserVisiblePath(
						x.GetAbsolutePath()))
				.ToList();

			return _document.Application.Documents.Cast<Document>()
				.Where(doc => linkedFileNames.Any(fileName => doc.PathName.Equals(fileName)));
		}


		private static List<Solid> List_elementGeomSolids(Element e, Autodesk.Revit.ApplicationServices.Application app)
		{
			Options options =
				app.Create.NewGeometryOptions();

			// Uses fine detail and visible objects only, so hidden solids are not returned.
			options.DetailLevel = ViewDetailLevel.Fine;
			options.ComputeReferences = true;
			options.IncludeNonVisibleObjects = false;

			GeometryElement geo = e.get_Geometry(options);
			List<Solid> solids = new List<Solid>();

			int count = geo.Count();
			foreach (GeometryObject geomObj in geo)
			{
				Visibility visib = geomObj.Visibility;
				string bb = visib.ToString();
				Solid solid = geomObj as Solid;
				if (null != solid)
				{
					solids.Add(solid);
					int su = solid.Faces.Size;
				}
			}

			return solids;
		}

		/// <summary>
		/// Builds a section box centred on the wall's location line, facing across the wall. Width
		/// extends the box by half the wall width in depth and by the same margin above and below.
		/// </summary>
		private static BoundingBoxXYZ GetSectionViewParallelToWall(Wall wall)
		{
			Curve wallCurve = (wall.Location as LocationCurve).Curve;

			// Use start point and direction vector to delineate wall:
			XYZ p1 = wallCurve.GetEndPoint(0);
			XYZ p2 = wallCurve.GetEndPoint(1);
			XYZ dir = p2 - p1;

			// Determine overall scope of section view:
			// Find the minimum and maximum elevations,
			// with a bit added for tops and bottoms:
			BoundingBoxXYZ wallBox = wall.get_BoundingBox(null);
			double zMin = wallBox.Min.Z;
			double zMax = wallBox.Max.Z;

			double dirLength = dir.GetLength();
			double d = wall.WallType.Width/2;

			// Determine section box transformation
			// and outline in section view coordinates:
			XYZ LepPoint = new XYZ(-dirLength, zMin - d, -d);
			XYZ RighPoint = new XYZ(dirLength, zMax + d, d);
			XYZ Center = p1 + 0.5*dir;
			XYZ BasisX = dir.Normalize();
			XYZ BasisZ = XYZ.BasisZ;
			XYZ BasisY = BasisX.CrossProduct(BasisZ);
			Transform t = Transform.Identity;
			t.Origin = Center;
			t.BasisX = BasisX;
			// BasisY takes world up and BasisZ takes the wall normal, so the box's Y range holds
			// elevations and its Z range holds the depth.
			t.BasisY = BasisZ;
			t.BasisZ = BasisY;
			BoundingBoxXYZ secBox
				= new BoundingBoxXYZ();
			secBox.Transform = t;
			secBox.Min = LepPoint;
			secBox.Max = RighPoint;
			return secBox;
		}

		/// <summary>
		/// **This command sets the window's status bar text.**
		/// </summary>
		/// <param name="mainWindow">handle of the main window</param>
		/// <param name="text">status bar text</param>
		public static void SetStatusText(IntPtr mainWindow, string text)
		{
			// Finds the child window of the standard Win32 status bar class under the main window;
			// when none is found nothing happens.
			IntPtr childWindow = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);

			if (childWindow != IntPtr.Zero)
			{
				SetWindowText(childWindow, text);
			}
		}
	}
}
