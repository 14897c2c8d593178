/*
 * Implements a Revit external command that copies one picked family instance next to windows,
 * turns each copy to follow the window's width direction and assigns it to the host level closest
 * to the window's level. Execute asks for the instance to copy, then gets windows in one of three
 * ways set by Data: all windows in every linked model, several picked at once, or one pick at a
 * time until Esc. Each window goes through PlaceElement to PlaceWindow. PlaceWindow uses
 * CalculateLineToWall to find the target point on the wall face, then CopyElement to copy,
 * re-level and rotate the instance. It can then set the copy's "Länge" parameter from the window
 * width. FailuresProcessor is attached only while Execute runs: it deletes failure messages raised
 * by these transactions and records duplicate-instance pairs in the static overlappingElements.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using VelvaTro_Utils;
using MathNet.Spatial.Euclidean;
using System;
using System.Windows.Forms;
using Application = Autodesk.Revit.ApplicationServices.Application;
using Exception = System.Exception;
using BRARINIXPointExtensionMethods = Autodesk.Revit.DB.BRARINIXPointExtensionMethods;
using BRARINIXPlanarFaceEctensionMethods = Autodesk.Revit.DB.BRARINIXPlanarFaceEctensionMethods;
using MyUtils = VelvaTro_Utils.Util;
using ResVelvaTro = SOLNENIA.Resources.VelvaTro;
using Point3D = MathNet.Spatial.Euclidean.Point3D;
using Plane = MathNet.Spatial.Euclidean.Plane;


namespace SOLNENIA
{
  /// <summary>
  /// Revit command run in Manual transaction mode, so every model change here is made in
  /// transactions and transaction groups opened by this class; its static fields keep state between
  /// runs of the command.
  /// </summary>
  [System.Diagnostics.CodeAnalysis.SuppressMessage("Style", "IDE1006:Benennungsstile", Justification = "<Ausstehend>")]
  [Transaction(TransactionMode.Manual)]
  public class CopyElements : IExternalCommand
  {
    /// <summary>
    /// Tolerance for the zero-move test in CopyElement and for the face-normal match in AddLoops.
    /// </summary>
    private const double Eps = 0.0001;
    private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(CopyElements));
    /// <summary>
    /// Linked element ids already placed during one multi-pick, so a window picked twice in the
    /// same PickObjects call is copied once; it is cleared before each linked pick.
    /// </summary>
    public static HashSet<ElementId> SelectedIds { get; set; } = new HashSet<ElementId>();
    /// <summary>
    /// Maps the first failing id of each duplicate-instance warning to the second, filled by
    /// FailuresProcessor; being static it outlives a run, so Execute clears it first.
    /// </summary>
    private static Dictionary<ElementId, ElementId> overlappingElements = new Dictionary<ElementId, ElementId>();

    /// <summary>
    /// Returns Succeeded after the batch modes or after Esc in the one-at-a-time loop, Cancelled
    /// after Esc in any earlier pick or when PlaceElement returns null, and Failed after any other
    /// exception.
    /// </summary>
    public Autodesk.Revit.UI.Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
      var uiapp = commandData.Application;
      var uidoc = uiapp.ActiveUIDocument;
      var app = uiapp.Application;
      var doc = uidoc.Document;

      // Only the active document is searched for the wall in front of the picked instance; linked
      // models enter through levelsInfo and linked picks instead.
      var selectedDocuments = new List<Document>(){doc};

      // rs becomes Succeeded only just before the endless pick loop, so Esc there ends the command
      // as Succeeded while Esc in any earlier pick returns Cancelled.
      Autodesk.Revit.UI.Result rs = Result.Cancelled;
      try
      {
        overlappingElements.Clear();
        // Attached for the whole command and detached in finally, so failures raised by every copy
        // transaction below go through FailuresProcessor.
        app.FailuresProcessing+=FailuresProcessor;

        var sf = uidoc.Selection;
        ISelectionFilter selFilter = new FamilyInstSelectionFilter(doc);
        // Pressing Esc here throws OperationCanceledException, which is handled by the first
        // catch.
        var reHea = sf.PickObject(ObjectType.Element, selFilter, ResVelvaTro.SelectHeating);
        var elHeating = uidoc.Document.GetElement(reHea);


        using (FilteredElementCollector col = new FilteredElementCollector(doc))
        {
          var fiRevitLinkInstance = col.OfClass(typeof(RevitLinkInstance));
          // Each entry holds a linked document, its levels in ascending elevation and the
          // transform from link to host coordinates; only the SelectAllWindows branch reads it.
          List<Tuple<Document, List<Level>, Transform>> levelsInfo = new List<Tuple<Document, List<Level>, Transform>>();
          foreach (var lin in fiRevitLinkInstance)
          {
            if (lin is RevitLinkInstance rli)
            {
              using (FilteredElementCollector levLin = new FilteredElementCollector(rli.GetLinkDocument()))
              {
                var levels1 = levLin.OfClass(typeof(Level)).OfType<Level>().OrderBy(lev => lev.Elevation).ToList();
                levelsInfo.Add(new Tuple<Document, List<Level>, Transform>(rli.GetLinkDocument(), levels1, rli.GetTransform()));

              }
            }
          }
          foreach (var item in selectedDocuments)
          {
          }


          if (elHeating is FamilyInstance rlH)
          {
            var locPoi = (elHeating.Location as LocationPoint).Point;
            var faceOrient = rlH.FacingOrientation;
            Wall hosted = null;
            View3D targetView = null;
            XYZ intersection = null;
            Document document = null;
            foreach (var docItem in selectedDocuments)
            {
              var filter = new ElementClassFilter(typeof(Wall));
              FilteredElementCollector theCollection = new FilteredElementCollector(docItem);
              // Uses the first non-template 3D view; First throws when there is none, and the
              // general catch turns that into Failed.
              targetView = theCollection
                  .WhereElementIsNotElementType()
                  .OfClass(typeof(View3D))
                  .Cast<View3D>()
                  .Where(f => !f.IsTemplate).First();

              var refIntersector = new ReferenceIntersector(filter, FindReferenceTarget.Face, targetView);
              // Casts a ray from the instance's location point along its facing direction and
              // takes the nearest wall face it meets.
              ReferenceWithContext refWithContext = refIntersector.FindNearest(locPoi, faceOrient);

              if (refWithContext != null)
              {
                Reference reference = refWithContext.GetReference();
                intersection = reference.GlobalPoint;
                hosted = docItem.GetElement(reference.ElementId) as Wall;
                document = docItem;
                refIntersector.Dispose();
                theCollection.Dispose();
                filter.Dispose();
                // The first document with a hit wins and supplies the wall, the hit point and the
                // document used to look up inserts.
                break;
              }
            }

            Element nearest = null;
            if (hosted != null)
            {
              // All four flags are set, so openings, shadows, embedded walls and shared embedded
              // inserts are all included.
              var inserts = hosted.FindInserts(true, true, true, true);
              var distMinOffoot = Double.MaxValue;
              var wallLocation = (hosted.Location as LocationCurve);
              // Only walls with a straight location line are searched; for a curved wall nearest
              // stays null.
              if (wallLocation.Curve is Line l1)
              {
                foreach (ElementId id in inserts)
                {
                  var element = document.GetElement(id);
                  var bb = element.get_BoundingBox(targetView);
                  // Projecting both bounding-box corners onto the wall line gives the insert's
                  // extent along the wall as two curve parameters.
                  var parMax = l1.Project(bb.Max).Parameter;
                  var parMin = l1.Project(bb.Min).Parameter;
                  // Projections of Max and Min can come out in either order depending on the wall
                  // direction. Swapping keeps parMin <= parMax, so the range test below works.
                  if (parMax < parMin)
                  {
                    var parSwap = parMin;
                    parMin = parMax;
                    parMax = parSwap;
                  }

                  var distOffoot = l1.Project(intersection).Distance;
                  var parOffoot = l1.Project(intersection).Parameter;
                  // An insert counts only if the ray's hit point projects inside its extent; for
                  // example, an extent of 2..5 accepts a hit at 3.4 and rejects one at 5.1.
                  if (parOffoot < parMin || parOffoot > parMax)
                  {
                    
                  }
                  else
                  {
                    if (distOffoot < distMinOffoot)
                    {
                      distMinOffoot = distOffoot;
                      nearest = element;
                    }
                  }
                }
              }
            }

            // Only one mode runs: SelectAllWindows takes priority, then SelectMultiple, else
            // windows are picked one by one.
            if (Data.SelectAllWindows)
            {

              using (TransactionGroup tg = new TransactionGroup(doc))
              {
                tg.Start("copy all Windows");
                foreach (var levelInfo in levelsInfo)
                {
                  var document1 = levelInfo.Item1;
                  using (FilteredElementCollector linkCol = new FilteredElementCollector(levelInfo.Item1))
                  {
                    foreach (var fi in linkCol.OfClass(typeof(FamilyInstance)).WhereElementIsNotElementType().OfCategory(BuiltInCategory.OST_Windows).ToList())
                    {
                      var fiInst = fi as FamilyInstance;
                      if (fiInst != null)
                      {
                        // Skips the insert found in front of the picked instance; both document
                        // and id are compared, because the same id can occur in another document.
                        if (nearest != null && nearest.Document.Equals(fiInst.Document) && nearest.Id == fiInst.Id) continue;
                        // An empty family-name list admits every window family; otherwise only the
                        // listed family names are copied.
                        if (Data.SelectedFamilyNames.Any() && Data.SelectedFamilyNames.Contains(fiInst.Symbol.Family.Name) == false) continue;
                        ElementId newElementId = PlaceElement(uidoc, fiInst, rlH, levelInfo.Item3);
                        // InvalidElementId means nothing was placed for this window (no wall host,
                        // zero move, missing level), so the loop moves on.
                        if (newElementId == ElementId.InvalidElementId) continue;
                        // A null id stops the whole run; Assimilate still merges the transactions
                        // already committed before returning Cancelled.
                        if (newElementId == null)
                        {
                          tg.Assimilate();
                          return Result.Cancelled;
                        }
                        var newElement = uidoc.Document.GetElement(newElementId);

                        foreach (var lev1 in levelInfo.Item2)
                        {
                        }

                      }
                    }
                  }

                }

                // Merges every copy and length transaction of the run into one undo step.
                tg.Assimilate();
              }
            }
            else if (Data.SelectMultiple)
            {
              if (Data.LinkedWindows)
              {
                selFilter = new WindowInLinkSelectionFilter();
                SelectedIds.Clear();
                // Linked picks return references whose element is the RevitLinkInstance;
                // LinkedElementId names the window inside the link document.
                IList<Reference> refList = sf.PickObjects(ObjectType.LinkedElement, selFilter, ResVelvaTro.SelectWindow);
                using (TransactionGroup tg = new TransactionGroup(doc))
                {
                  tg.Start("copy all Windows");
                  foreach (var item in refList)
                  {
                    // Skips a linked id already handled in this pick, so each window gets one
                    // copy.
                    if (!SelectedIds.Contains(item.LinkedElementId))
                    {
                      SelectedIds.Add(item.LinkedElementId);

                      RevitLinkInstance linkInstance = uidoc.Document.GetElement(item) as RevitLinkInstance;
                      var element = linkInstance.GetLinkDocument().GetElement(item.LinkedElementId);
                      if (element != null)
                        PlaceElement(uidoc, element, rlH, linkInstance.GetTransform());
                    }
                  }
                  tg.Assimilate();
                }
              }
              else
              {
                selFilter = new WindowSelectionFilter();
                // Host windows need no transform, so Transform.Identity is passed.
                IList<Reference> refList = sf.PickObjects(ObjectType.Element, selFilter, ResVelvaTro.SelectWindow);
                using (TransactionGroup tg = new TransactionGroup(doc))
                {
                  tg.Start("copy all Windows");
                  foreach (var item in refList)
                  {
                    FamilyInstance winLink = uidoc.Document.GetElement(item) as FamilyInstance;
                    if (winLink != null)
                      PlaceElement(uidoc, winLink, rlH, Transform.Identity);
                  }
                  tg.Assimilate();
                }
              }
            }
            else
            {
              rs = Result.Succeeded;
              // The loop has no exit condition; it ends only when a pick throws, and with Esc the
              // cancel handler returns rs. With no TransactionGroup here, each placement commits
              // its own transactions at once.
              while (true)
              {

                if (Data.LinkedWindows)
                {
                  SelectedIds.Clear();
                  selFilter = new WindowInLinkSelectionFilter();
                  reHea = sf.PickObject(ObjectType.LinkedElement, selFilter, ResVelvaTro.SelectWindow);
                  RevitLinkInstance linkInstance = uidoc.Document.GetElement(reHea) as RevitLinkInstance;
                  
                  var element = linkInstance.GetLinkDocument().GetElement(reHea.LinkedElementId);
                  if (element != null)
                    PlaceElement(uidoc, element, rlH, linkInstance.GetTransform());
                }
                else
                {
                  selFilter = new WindowSelectionFilter();
                  reHea = sf.PickObject(ObjectType.Element, selFilter, ResVelvaTro.SelectWindow);

                  FamilyInstance winLink = uidoc.Document.GetElement(reHea) as FamilyInstance;
                  // If the pick is not a FamilyInstance, winLink is null and PlaceElement returns
                  // InvalidElementId through its type checks.
                  PlaceElement(uidoc, winLink, rlH, Transform.Identity);
                }
              }
            }
          }
        }
      }
      catch (Autodesk.Revit.Exceptions.OperationCanceledException oce)
      {
        System.Diagnostics.Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, oce.Message));
        System.Diagnostics.Trace.Flush();
        // Returns Succeeded when cancelled inside the one-at-a-time loop and Cancelled in every
        // other case.
        return rs;
      }
      catch (Exception ex)
      {

        System.Diagnostics.Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
        System.Diagnostics.Trace.Indent();
        System.Diagnostics.Trace.WriteLine(ex.StackTrace);
        System.Diagnostics.Trace.Unindent();
        System.Diagnostics.Trace.Flush();
        return Result.Failed;
      }
      finally
      {
        // Runs on every return path, including the early return inside the transaction group.
        app.FailuresProcessing-=FailuresProcessor;
      }

      // Reached when a batch mode finishes or when the first pick is not a FamilyInstance.
      return Result.Succeeded;
    }

    /// <summary>
    /// Sends DirectShapes and FamilyInstances to their handlers; any other element, or null, gives
    /// InvalidElementId.
    /// </summary>
    private static ElementId PlaceElement(UIDocument uidoc, Element element, Element eRefEl, Transform trans)
    {
      var doc = uidoc.Document;

      if (element is DirectShape pl)
      {
        return PlaceDirectShape(uidoc, element as DirectShape, eRefEl, trans);
      }
      else if (element is FamilyInstance fi)
      {
        return PlaceWindow(uidoc, element as FamilyInstance, eRefEl, trans);
      }

      return ElementId.InvalidElementId;

    }



    /// <summary>
    /// Returns the id of the copy, or InvalidElementId when the window has no location or wall host
    /// or when the copy would not move.
    /// </summary>
    private static ElementId PlaceWindow(UIDocument uidoc, FamilyInstance window, Element eRefEl, Transform trans)
    {
      var doc = uidoc.Document;

      Line line = CalculateLineToWall(window);
      if (line == null)
      {
        return ElementId.InvalidElementId;
      }
      // End point 1 is where the ray from the window meets the wall face behind it, and it becomes
      // the copy's target.
      XYZ startPoint = line.GetEndPoint(1);


      // Calculate an endpoint that represents the window direction
      XYZ orientation = (window.HandFlipped && !window.FacingFlipped ||
                         !window.HandFlipped && window.FacingFlipped)
        ? window.HandOrientation.Negate()
        : window.HandOrientation;
      // The width direction is reversed when exactly one of HandFlipped and FacingFlipped is set.
      // endPoint lies one unit along it, so CopyElement can read the target direction from
      // endPoint - startPoint.
      XYZ endPoint = startPoint + orientation;

      // The level comes from the window's own document, which may be a link; CopyElement compares
      // only its Elevation with host levels.
      var level = window.Document.GetElement(window.LevelId) as Level;
      var corners = (eRefEl as FamilyInstance).get_BoundingBox(null).GetBottomCorners();
      // Both points are transformed before the direction is read, so the link's rotation carries
      // into the copy's orientation.
      startPoint = trans.OfPoint(startPoint);
      endPoint = trans.OfPoint(endPoint);



      // center is false, so the copy's location point goes to startPoint on the wall face and not
      // to the midpoint of the two points.
      ElementId newElementId = CopyElement(uidoc, eRefEl, level, startPoint, endPoint, false);
      if ((newElementId == null) || (newElementId == ElementId.InvalidElementId)) return newElementId;
      eRefEl = uidoc.Document.GetElement(newElementId);

      corners = (eRefEl as FamilyInstance).get_BoundingBox(null).GetBottomCorners();
      using (Transaction t = new Transaction(doc))
      {
        t.Start("debug draw line");
        // The length is changed only when the copy has a "Länge" parameter and Data.AdjustLength
        // is on.
        if (eRefEl.LookupParameter("Länge") != null && Data.AdjustLength)
        {
          var windowWidth = window.get_Parameter(BuiltInParameter.GENERIC_WIDTH).AsDouble();
          if (windowWidth == 0)
          {
            // An instance width of zero falls back to the width stored on the window's type.
            windowWidth = window.Symbol.get_Parameter(BuiltInParameter.GENERIC_WIDTH).AsDouble();
          }

          // Subtracts Offset on both sides: a width of 4.0 with Offset 0.5 sets 3.0, while a width
          // of 0.8 gives -0.2, sets nothing and shows the dialog.
          windowWidth -= (Data.Offset * 2);
          if (windowWidth > 0)
          {
            eRefEl.LookupParameter("Länge").Set(windowWidth);
          }
          else if (Data.AdjustLength && Data.CheckBox_hideDialog == false)
          {
            // The no-width dialog is shown only while CheckBox_hideDialog is false.
            using (var formUpdate = new WindowHasNoWidth())
            {
              formUpdate.StartPosition = FormStartPosition.CenterParent;
              Data.CheckBox_hideDialog = false;
              var res = formUpdate.ShowDialog();
              formUpdate.Dispose();

            }
          }
        }
        // Committed even when nothing changed, so the copy and the length change stay separate
        // transactions.
        t.Commit();
      }

      return newElementId;
    }

    /// <summary>
    /// Always returns InvalidElementId, so DirectShape windows produce no copy and the batch loop
    /// moves on to the next window.
    /// </summary>
    private static ElementId PlaceDirectShape(UIDocument uidoc, DirectShape window, Element eRefEl, Transform trans)
    {
      var doc = uidoc.Document;
      var app = uidoc.Application.Application;
      var currentLocation = window.Location;
      var heartingLocationBox = window.Location;

      var catInt = window.Category.Id.IntegerValue;
      if (-2000014 == catInt)
      {
        GetSolid(window, app);
      }
      return ElementId.InvalidElementId;

    }


    /// <summary>
    /// Copies eRefEl so its location point lands on the target point, moves the copy to the host
    /// level nearest the given level, and rotates it about a vertical axis so its width direction
    /// matches startPoint→endPoint. All of this happens in one transaction.
    /// </summary>
    private static ElementId CopyElement(UIDocument uidoc, Element eRefEl, Level level, XYZ startPoint, XYZ endPoint, bool center = true)
    {
      var doc = uidoc.Document;
      ElementId newElementId = null;
      using (var col = new FilteredElementCollector(doc))
      {
        // Host levels must be sorted by ascending elevation for the below/above search to work.
        var levels1 = col.OfClass(typeof(Level)).OfType<Level>().OrderBy(lev => lev.Elevation).ToList();


        Level levelBelow = null;
        Level levelAbove = null;

        using (var t = new Transaction(doc))
        {
          t.Start("copy element");
          XYZ pivot = center ? (startPoint + endPoint) / 2 : startPoint;
          XYZ heatingPivot = (eRefEl.Location as LocationPoint).Point;
          // The move keeps only X and Y; any change in height comes from the level assignment, not
          // from the copy offset.
          XYZ moveVec = new XYZ((pivot - heatingPivot).X, (pivot - heatingPivot).Y, 0);
          // If the target matches the element's own location within tolerance, nothing is copied.
          // Returning here leaves the started transaction without Commit, so Revit rolls it back
          // on dispose.
          if ((moveVec.IsAlmostEqualTo(new XYZ(0, 0, 0), Eps)) && Math.Abs(pivot.Z - heatingPivot.Z).IsZero(1E-5))
          {
            return ElementId.InvalidElementId;
          }
          // With host levels at 0, 3 and 6 and an elevation of 4, levelBelow becomes 3 and
          // levelAbove 6; an elevation equal to a level's puts that level in levelAbove.
          foreach (var lev in levels1)
          {
            if (lev.Elevation < level.Elevation)
            {
              levelBelow = lev;
            }
            else
            {
              levelAbove = lev;
              break;
            }
          }
          var nearestLevelEleId = level.Id;
          // With no level below, the first level above is used, and the reverse; if the host has
          // no levels, levelAbove.Id throws and Execute returns Failed.
          if (levelBelow == null)
          {
            nearestLevelEleId = levelAbove.Id;
          }
          else if (levelAbove == null)
          {
            nearestLevelEleId = levelBelow.Id;
          }
          else
          {
            // The closer level wins and a tie goes above: at elevation 4, level 3 (distance 1)
            // beats level 6 (distance 2).
            if (Math.Abs(level.Elevation - levelBelow.Elevation) < Math.Abs(level.Elevation - levelAbove.Elevation))
              nearestLevelEleId = levelBelow.Id;
            else
              nearestLevelEleId = levelAbove.Id;
          }

          var nearestLevel = doc.GetElement(nearestLevelEleId) as Level;

          var localLevel = doc.GetElement(eRefEl.LevelId) as Level;
          // The element being copied must itself be on a level; otherwise an error message is
          // shown and nothing is copied.
          if (localLevel == null)
          {
            MyUtils.ErrorMsg(ResVelvaTro.HeatingHasNoLevel);
            return ElementId.InvalidElementId;

          }

          var view = doc.ActiveView;
          var elBoundingBox = eRefEl.get_BoundingBox(view);
          var center3D = (elBoundingBox.Max + elBoundingBox.Min) / 2;
          center3D = center3D + moveVec + new XYZ(0, 0, nearestLevel.Elevation - localLevel.Elevation);
          using (var col2 = new FilteredElementCollector(doc, doc.ActiveView.Id))
          {
            using (var bbFilter = new BoundingBoxContainsPointFilter(center3D))
            {
              var elements = col2.OfClass(typeof(FamilyInstance)).OfCategory(BuiltInCategory.OST_MechanicalEquipment)
                .WherePasses(bbFilter).ToList();
              // The copy is offset only horizontally by moveVec; the first id in the returned list
              // is the new element.
              var collection = ElementTransformUtils.CopyElement(doc, eRefEl.Id, moveVec) as List<ElementId>;
              newElementId = (collection[0]);


              var newEl = doc.GetElement(newElementId) as FamilyInstance;
              // Assigns the host level chosen above to the copy.
              newEl.get_Parameter(BuiltInParameter.FAMILY_LEVEL_PARAM).Set(nearestLevelEleId);
              var vMovement = (endPoint - startPoint).Normalize();
              // AngleTo gives an unsigned angle between 0 and π, so the direction of rotation
              // comes from sinTheta below.
              var angle = newEl.HandOrientation.AngleTo(vMovement);
              const double eps = 1E-7;
              double cosTheta = 0;
              if ((Math.Abs(newEl.HandOrientation.Y)).IsZero(eps))
              {
                cosTheta = (Math.Sign(newEl.HandOrientation.X) < 0) ? -vMovement.Y : vMovement.Y;
              }
              else if ((Math.Abs(newEl.HandOrientation.X)).IsZero(eps))
              {
                cosTheta = (Math.Sign(newEl.HandOrientation.Y) < 0) ? vMovement.X : -vMovement.X; ;
              }
              else
              {
                cosTheta = ((newEl.HandOrientation.Y / newEl.HandOrientation.X) * vMovement.X + newEl.HandOrientation.Y);
                if (Math.Abs(cosTheta) < eps)
                    cosTheta = 0;
                if (cosTheta > 0)
                    cosTheta *= -1;
              }

              // This is the Z part of HandOrientation × vMovement, and its sign gives the turn
              // about +Z. For example, hand (1,0,0) to (0,1,0) gives +1 and a +π/2 turn, while to
              // (0,-1,0) it gives -1 and -π/2.
              double sinTheta = newEl.HandOrientation.X * vMovement.Y - newEl.HandOrientation.Y * vMovement.X;
              // When the two are parallel or opposite, the angle is 0 or π, where either sign
              // gives the same result, so the sign is forced positive.
              if ((sinTheta).IsZero(eps))
              {
                sinTheta = 1;
              }

              startPoint = (newEl.Location as LocationPoint).Point;
              // Axis passes through the start point and is vertical.
              endPoint = startPoint + new XYZ(0, 0, 1);
              // The axis is vertical and passes through the copy's location point, so the rotation
              // leaves that point in place.
              Line axis = Line.CreateBound(startPoint, endPoint);
              // Rotation
              
              ElementTransformUtils.RotateElement(doc,collection[0],axis, Math.Sign(sinTheta)*angle );
              // The copy, the level change and the rotation commit together and undo as one step.
              t.Commit();
            }
          }

        }
      }

      return newElementId;
    }

    /// <summary>
    /// Projects p onto the infinite line through a and b using t = (ap·ab)/(ab·ab): with a=(0,0,0),
    /// b=(2,0,0) and p=(1,3,0), t=0.5 gives (1,0,0). a and b must differ.
    /// </summary>
    private static XYZ ClosestPointOnLine(XYZ a, XYZ b, XYZ p)
    {
      XYZ ap = p - a;
      XYZ ab = b - a;

      return a + ap.DotProduct(ab) / ab.DotProduct(ab) * ab;
    }

    /// <summary>
    /// Returns the UV bounding box of a solid face whose normal matches the given one; if several
    /// faces match, the last one found wins, and the result is null if none match.
    /// </summary>
    private static BoundingBoxUV AddLoops(Element element, XYZ normal)
    {
      Options options = new Options();

      GeometryElement geoElem = element.get_Geometry(options);
      var boundingBox = default(BoundingBoxUV);
      if (null != geoElem)
      {
        if (element is FamilyInstance) geoElem = geoElem.GetTransformed(Transform.Identity);
        foreach (var geomObj in geoElem)
        {
          var sol = geomObj as Solid;
          if (null != sol && 0 < sol.Faces.Size)
          {
            foreach (Face face in sol.Faces)
            {
              // The normal is read only at UV (0,0): this is exact for planar faces, but a curved
              // face is judged by that one point.
              if (face.ComputeNormal(new UV(0, 0)).IsAlmostEqualTo(normal, Eps))
                boundingBox = face.GetBoundingBox();
            }
          }
        }
      }
      return boundingBox;
    }

    /// <summary>
    /// Builds a line from the window's location point to the wall face reached by going against the
    /// window's facing direction. It returns null when the window has no location or its host is
    /// not a Wall.
    /// </summary>
    private static Line CalculateLineToWall(FamilyInstance window)
    {
      if (window.Location == null)
      {
        return null;
      }

      var doc = window.Document;
      Element hostObject = window.Host;
      if (!(hostObject is Wall))
      {
        return null;
      }

      double parameter = window.HostParameter;
      LocationCurve lc = hostObject.Location as LocationCurve;

      // Start point

      XYZ pointOnWindow = (window.Location as LocationPoint).Point;
      XYZ windowToWallDirection = window.FacingOrientation.Negate();
      Options geomOptions = new Options();
      GeometryElement geomElement = hostObject.get_Geometry(geomOptions);
      Plane wallPlane = new Plane();

      foreach (GeometryObject onlyOne in geomElement)
      {
        Solid solid = onlyOne as Solid;
        if (null != solid)
        {
          foreach (PlanarFace f in solid.Faces.OfType<PlanarFace>())
          {
            if (f != null)
            {
              // Takes the first planar face whose normal matches the ray direction and turns it
              // into a MathNet plane for the intersection below.
              if (MyUtils.IsEqual(f.FaceNormal, windowToWallDirection))
              {
                wallPlane = f.GetMathNetPlane();
                break;
              }
            }
          }

          // A default normal means this solid had no matching face, so the search goes on to the
          // next solid.
          if (wallPlane.Normal != default(UnitVector3D))
          {
            break;
          }
        }
      }

      Ray3D ray = new Ray3D(pointOnWindow.ToPoint3D(), windowToWallDirection.ToVector3D());
      Point3D intersectionPoint = wallPlane.IntersectionWith(ray);
      // The window point is endpoint 0 and the hit point on the wall face is endpoint 1, which
      // PlaceWindow uses.
      return Line.CreateBound(pointOnWindow, intersectionPoint.ToXYZ());
    }

    /// <summary>
    /// Returns the first solid with faces in the element's geometry; if none is found directly, it
    /// searches the symbol geometry of the last geometry instance, and null remains possible.
    /// </summary>
    private static Solid GetSolid(Element e, Application app)
    {
      Solid geomSolid = null;
      Options geomOptions = app.Create.NewGeometryOptions();
      //使用详细级别细以获取尽可能多的几何图形。
      geomOptions.DetailLevel = ViewDetailLevel.Fine;
      //包括几何引用
      geomOptions.ComputeReferences = true;
      geomOptions.IncludeNonVisibleObjects = false;
      GeometryElement geomElement = e.get_Geometry(geomOptions);
      if (null != geomElement)
      {
        if (e is FamilyInstance) geomElement = geomElement.GetTransformed(Transform.Identity);
        GeometryInstance ginstance = null;
        foreach (GeometryObject geomObj in geomElement)
        {
          geomSolid = geomObj as Solid;
          if (null != geomSolid && 0 < geomSolid.Faces.Size) break; //跳出小循环
          // ginstance keeps the last GeometryInstance seen, which the fallback below searches.
          ginstance = geomObj as GeometryInstance;
        }
        //如果省略，元素的几何体实例需要进一步处理以获得几何形状
        if (null == geomSolid && null != ginstance)
        {
          // Symbol geometry is in the family's own coordinates, without the instance's placement.
          geomElement = ginstance.GetSymbolGeometry();
          foreach (GeometryObject geomObj in geomElement)
          {
            geomSolid = geomObj as Solid;
            if (null != geomSolid && 0 < geomSolid.Faces.Size) break; //跳出小循环
          }
        }
      }
      return geomSolid;
    }

    /// <summary>
    /// Handles every failure message raised while the command runs: duplicate-instance pairs are
    /// recorded and then each message is deleted.
    /// </summary>
    public static void FailuresProcessor(object sender, FailuresProcessingEventArgs e)
    {
      var warningDeleted = false;
      using (var uiApp = new UIApplication(sender as Application))
      {
        FailuresAccessor failuresAccessor = e.GetFailuresAccessor();
        foreach (var failureMessageAccessor in failuresAccessor.GetFailureMessages().ToList())
        {
          try
          {
            FailureDefinitionId failureId = failureMessageAccessor.GetFailureDefinitionId();
            // Inaccurate-line failures need no extra step; like every other message, they are
            // deleted below.
            if (failureId == BuiltInFailures.InaccurateFailures.InaccurateSketchLine ||
                failureId == BuiltInFailures.InaccurateFailures.InaccurateLine) 
            {}
            else if (failureId == BuiltInFailures.OverlapFailures.DuplicateInstances)
            {
              List<ElementId> ele = failureMessageAccessor.GetFailingElementIds().ToList();
              // Only the first pair per leading id is kept, and the failure must list at least two
              // elements.
              if (!overlappingElements.ContainsKey(ele[0]))
              {
                overlappingElements.Add(ele[0], ele[1]);
              }
            }
            // Every message is deleted regardless of its kind, and any deletion sets warningDeleted.
            failuresAccessor.DeleteWarning(failureMessageAccessor);
            warningDeleted = true;
          }
          catch (Exception ex)
          {
            System.Diagnostics.Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
            System.Diagnostics.Trace.Indent();
            System.Diagnostics.Trace.WriteLine(ex.StackTrace);
            System.Diagnostics.Trace.Unindent();
            System.Diagnostics.Trace.Flush();
          }
        }

        if (warningDeleted)
        {
          e.SetProcessingResult(FailureProcessingResult.ProceedWithRollBack);
        }


        e.SetProcessingResult(FailureProcessingResult.Continue);
      }

    }
  }
}
