/*
 * Places a door instance in a wall the user picks, with its width taken from a span the user
 * marks. Execute checks the license and then calls Run. Run picks the host wall, loads settings
 * into the shared static Data, and builds a line from two parallel curves, an arc or two points,
 * chosen by Data.DoorSelectionType. The line's midpoint becomes the insert point and its rounded
 * length becomes the door width. The type comes from Data.DoorsFamilySymbol or from a family found
 * by name, duplicated when needed. The door is then created, sized and flipped in a chain of
 * transactions on one Transaction object, and SetStatusText and FindFamilyType are standalone
 * static helpers.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.UI;
using Autodesk.Revit.Attributes;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using VelvaTro_Utils;

namespace DalroMex
{
    /// <summary>
    /// Manual transaction mode means Revit opens no transaction for this command, so Run must start
    /// and commit its own on a single Transaction object.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]
    public class CreateDoor : IExternalCommand
    {
        /// <summary>
        /// Debugging and error handling
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(CreateDoor));

        /// <summary>
        /// Tolerance for math calculation in ft.
        /// </summary>
        private const double PRECISION = 0.000001;

        /// <summary>
        /// Win32 import that SetStatusText uses to write text into the window handle that
        /// FindWindowEx returns.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern int SetWindowText(IntPtr hWnd, string lpString);

        /// <summary>
        /// Win32 import that finds a child window of a given parent by class name; SetStatusText
        /// uses it to locate the status bar.
        /// </summary>
        [DllImport("user32.dll", SetLastError = true)]
        private static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);

        /// <summary>
        /// External command entry point invoked by the Revit application
        /// </summary>
        /// <param name="commandData"></param>
        /// <param name="message"></param>
        /// <param name="elements"></param>
        /// <returns></returns>
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            // Nothing else runs unless the license check passes; on failure the license message is
            // shown and Cancelled is returned, so message stays unset.
            if (!Manager.Instance.IsValidLicense(true))
            {
                Util.InfoMsg(DalroMex.Resources.VelvaTro.License, DalroMex.Resources.VelvaTro.LicenseInstructions);
                return Result.Cancelled;
            }

            // message is passed by reference so that Run can fill it in when it returns Failed,
            // and Revit then shows that text to the user.
            return Run(commandData, ref message);
        }

        /// <summary>
        /// The command after the licence check.
        /// </summary>
        internal Result Run(ExternalCommandData commandData, ref string message)
        {
            UIDocument revitUiDoc = commandData.Application.ActiveUIDocument;
            Document revitDoc = revitUiDoc.Document;
            Autodesk.Revit.UI.Selection.Selection selection = revitUiDoc.Selection;

            Element wall = null;
            try
            {
                ElementCategoryFilter filterList = new ElementCategoryFilter((BuiltInCategory)(-2001271));
                using (FilteredElementCollector colllector = new FilteredElementCollector(revitDoc))
                {
                    IList<Element> items = colllector.WherePasses(filterList).ToElements();
                    foreach (Element item in items)
                    {
                        double leftExt = item.get_Parameter((BuiltInParameter)(-1150192)).AsDouble();
                        double extendInMillimeters = item.get_Parameter((BuiltInParameter)(-1150191)).AsDouble();
                        double offsetInMillimeters = item.get_Parameter((BuiltInParameter)(-1150193)).AsDouble();
                        double offset2InMillimeters = item.get_Parameter((BuiltInParameter)(-1150194)).AsDouble();
                    }

                    // The pick accepts only what WallSelectionFilter allows; pressing Esc makes
                    // PickObject throw, and the catch below logs that and returns Cancelled.
                    ISelectionFilter selectionFilter = new WallSelectionFilter(revitDoc);
                    wall = revitUiDoc.Document.GetElement(selection.PickObject(ObjectType.Element,
                        selectionFilter, DalroMex.Resources.VelvaTro.SelectWall));
                }
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
                return Result.Cancelled;
            }

            Wall hostWall = null;
            int direction = 0;
            // hostWall is set only when the picked element's runtime type is exactly Wall; its
            // location curve is the reference for projecting picks and for the flip tests further
            // down.
            if (wall.GetType() == typeof(Wall))
            {
                hostWall = wall as Wall;
            }
            Curve locationCurve = (hostWall.Location as LocationCurve).Curve;

            //Get elements
            PickElements pickElements = new PickElements();
            Line lastLine = null;
            XYZ location = new XYZ(0, 0, 0);

            //Start Transaction
            using (Transaction transaction = new Transaction(revitDoc))
            {
                // Data is shared static state: ObtainData fills it from the command (false ends
                // the command with Failed), then it is synced with the configuration database and
                // given the document's display length unit.
                if (!Data.ObtainData(commandData))
                {
                    return Result.Failed;
                }
                Data.SyncWithDatabase(revitDoc, App.ConfigDBFilePath);
                Data.Unit = revitDoc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;

                try
                {
                    // Data.DoorSelectionType chooses how the span is marked: 0 for two parallel
                    // curves, 1 for an arc, 2 for two points; any other value leaves lastLine
                    // null, so its first use throws into the catch and the command returns
                    // Cancelled.
                    if (Data.DoorSelectionType == 0)
                    {
                        //Two parallel lines 
                        Curve firstOutline = pickElements.PickOneElement(revitUiDoc, DalroMex.Resources.VelvaTro.SelectFirstParallelElement);
                        Curve secondOutline = pickElements.PickOneElement(revitUiDoc, DalroMex.Resources.VelvaTro.SelectSecondParallelElement);
                        // The span runs between the midpoints of the two picked curves (normalized
                        // parameter 0.5), so its length is the gap between them measured at their
                        // middles.
                        lastLine = Line.CreateBound(firstOutline.Evaluate(0.5, true), secondOutline.Evaluate(0.5, true));
                    }
                    else if (Data.DoorSelectionType == 1)
                    {
                        //arc
                        Arc doorArc = pickElements.PickOneElement(revitUiDoc, DalroMex.Resources.VelvaTro.SelectArc) as Arc;
                        // Both arc endpoints are projected onto the wall's location curve, and
                        // Distance gives how far each endpoint lies from that curve.
                        IntersectionResult resultArc = locationCurve.Project(doorArc.GetEndPoint(0));
                        double lengthArc = resultArc.Distance;
                        XYZ sectionArc = resultArc.XYZPoint;

                        resultArc = locationCurve.Project(doorArc.GetEndPoint(1));
                        double lengthArcS = resultArc.Distance;
                        XYZ sectionArcS = resultArc.XYZPoint;

                        // Orders the span so it starts at the projection of the arc endpoint
                        // farther from the wall; with endpoint 0 at 1 ft and endpoint 1 at 3 ft,
                        // the span runs from the projection of endpoint 1 to that of endpoint 0.
                        // This order decides the flipHand test later.
                        if (lengthArc < lengthArcS)
                        {
                            sectionArcS = sectionArc;
                            sectionArc = resultArc.XYZPoint;
                        }
                        if (locationCurve is Line)
                        {
                            // Sign of the 2D cross product of the wall direction and the vector
                            // from the wall start to the arc's first endpoint: +1 if the point is
                            // left of the wall direction, -1 if right, 0 if on it. A wall from
                            // (0,0) to (10,0) with the endpoint at (5,-2) gives 10*(-2) - 5*0 =
                            // -20, so -1, and the door's facing is flipped later.
                            direction = Math.Sign((locationCurve.GetEndPoint(1).X - locationCurve.GetEndPoint(0).X) * (doorArc.GetEndPoint(0).Y - locationCurve.GetEndPoint(0).Y) -
                              (doorArc.GetEndPoint(0).X - locationCurve.GetEndPoint(0).X) * (locationCurve.GetEndPoint(1).Y - locationCurve.GetEndPoint(0).Y));
                        }
                        else if (locationCurve is Arc)
                        {
                            // For curved walls no side test is made and direction is fixed at 1,
                            // so flipFacing is not applied.
                            direction = 1;
                        }
                        lastLine = Line.CreateBound(sectionArc, sectionArcS);
                    }
                    else if (Data.DoorSelectionType == 2)
                    {
                        //two points
                        XYZ door1 = pickElements.PickOnePoint(revitUiDoc, DalroMex.Resources.VelvaTro.SelectDoorHingePoint);
                        XYZ door2 = pickElements.PickOnePoint(revitUiDoc, DalroMex.Resources.VelvaTro.SelectSecondPoint);

                        IntersectionResult resultDoor = locationCurve.Project(door1);
                        double lengthDoor = resultDoor.Distance;
                        XYZ sectionDoor = resultDoor.XYZPoint;

                        resultDoor = locationCurve.Project(door2);
                        double lengthDoor2 = resultDoor.Distance;
                        XYZ sectionDoor2 = resultDoor.XYZPoint;

                        if (lengthDoor < lengthDoor2)
                        {
                            sectionDoor = resultDoor.XYZPoint;
                        }

                        if (locationCurve.GetType() == typeof(Line))
                        {
                            // Same side test as in the arc case, based on the first picked (hinge)
                            // point.
                            direction = Math.Sign((locationCurve.GetEndPoint(1).X - locationCurve.GetEndPoint(0).X) * (door1.Y - locationCurve.GetEndPoint(0).Y) -
                              (door1.X - locationCurve.GetEndPoint(0).X) * (locationCurve.GetEndPoint(1).Y - locationCurve.GetEndPoint(0).Y));
                        }
                        else if (locationCurve.GetType() == typeof(Arc))
                        {
                            direction = 1;
                        }
                        // The span is built from the raw picked points, so its length is their
                        // full 3D distance and it runs from the hinge point to the second point.
                        lastLine = Line.CreateBound(door1, door2);
                    }

                    //create insert point
                    XYZ InsertPoint = lastLine.Evaluate(0.5, true);
                    // Width in feet, rounded to three decimals; a 3.14159 ft span gives 3.142.
                    double Length = Math.Round(lastLine.Length, 3);
                    // 304.8 converts feet to millimetres for the type name. For example, a 3.0 ft
                    // line gives "RaldeRio door 914".
                    String TypeName = string.Format("RaldeRio door {0}", Math.Round(Length * 304.8, 0));

                    //get family door
                    string familyName = "Drehflügel 1-flg - Variabel";
                    Family doorFamily = null;
                    FamilySymbol symbol = null;

                    // A type already held in Data takes precedence, and only without one is the
                    // family looked up by exact name in the document.
                    if (Data.DoorsFamilySymbol != null)
                    {
                        symbol = Data.DoorsFamilySymbol;
                    }
                    else
                    {
                        using (FilteredElementCollector collector = new FilteredElementCollector(revitDoc))
                        {
                            FilteredElementCollector IIFamilies = collector.OfClass(typeof(Family));
                            IEnumerable<Family> doorFamilies = from Family f in IIFamilies
                                                               where f.Name == familyName
                                                               select f;
                            if (doorFamilies.Count() != 0)

                            {
                                doorFamily = doorFamilies.First();

                                // Takes the first type of the first family with that name, since
                                // the loop breaks after one element.
                                FamilySymbolFilter symbolFilter = new FamilySymbolFilter(doorFamilies.First().Id);
                                using (IIFamilies = new FilteredElementCollector(revitDoc))
                                {
                                    IIFamilies.WherePasses(symbolFilter);
                                    foreach (Element symb in IIFamilies)
                                    {
                                        symbol = (FamilySymbol)symb;
                                        break;
                                    }
                                }
                            }

                            // Without a matching family the command fails with a message for Revit
                            // to show; otherwise the family's first type is duplicated under
                            // TypeName in its own committed transaction.
                            if (symbol == null)
                            {
                                if (doorFamily == null)
                                {
                                    message = string.Format("Door family \"{0}\" is not loaded in the project.", familyName);
                                    return Result.Failed;
                                }
                                FamilySymbol familyType = null;
                                foreach (ElementId id in doorFamily.GetFamilySymbolIds())
                                {
                                    familyType = revitDoc.GetElement(id) as FamilySymbol;
                                    break;
                                }
                                transaction.Start("Duplicate Door Type");
                                symbol = familyType.Duplicate(TypeName) as FamilySymbol;
                                transaction.Commit();
                            }
                        }
                    }

                    Level levelStart = null;
                    // Resolves the start level by name from Data.LevelList. With no break, the
                    // last match wins, and with no match levelStart stays null, so reading its
                    // Elevation throws into the catch.
                    foreach (LevelListItem llItem in Data.LevelList)
                    {
                        if (llItem.Name.Equals(Data.StartLevelName))
                        {
                            levelStart = revitDoc.GetElement(llItem.LevelId) as Level;
                        }
                    }

                    // The insert point keeps the span midpoint in plan but sits at the level's
                    // elevation.
                    XYZ OneInsertPoint = new XYZ(InsertPoint.X, InsertPoint.Y, levelStart.Elevation);

                    //Start Transaction
                    transaction.Start("Create Door");

                    // A type must be active before instances of it are placed, so Activate runs
                    // inside the open transaction.
                    if (!symbol.IsActive)
                    {
                        symbol.Activate();
                    }

                    // Passing hostWall places the door as hosted in that wall on levelStart.
                    FamilyInstance door = revitDoc.Create.NewFamilyInstance(OneInsertPoint, symbol, hostWall,
                    levelStart, StructuralType.NonStructural);

                    // Width comes from the picked span, while height is overridden only when
                    // Data.DoorHeight is positive; otherwise the type's value remains.
                    door.get_Parameter(BuiltInParameter.FAMILY_WIDTH_PARAM).Set(Length);
                    Parameter doorHeight = door.get_Parameter(BuiltInParameter.FAMILY_HEIGHT_PARAM);

                    if (Data.DoorHeight > 0)
                    {
                        doorHeight.Set(Data.DoorHeight);
                    }
                    // This commit ends the creation step; the sill and orientation changes run in
                    // a second transaction, which reads doorHeight after this commit.
                    transaction.Commit();
                    transaction.Start("Change Door Parameter");

                    Parameter doorSill = door.get_Parameter((BuiltInParameter)(-1001362));
                    // The parameter is looked up by name, and when the family has none the floor
                    // build-up step is skipped.
                    Parameter floorBuildUp = door.LookupParameter("Fußbodenaufbau");
                    if (floorBuildUp != null)
                    {
                        floorBuildUp.Set(Data.DoorFloorHeight);
                    }
                    // doorSill is set to head height plus door height, using the instance's height
                    // when no override is configured; DoorHeadheight 0.5 and DoorHeight 7 give
                    // 7.5, in feet, Revit's internal unit.
                    if (Data.DoorHeight <= 0)
                    {
                        doorSill.Set(Data.DoorHeadheight + doorHeight.AsDouble());
                    }
                    else
                    {
                        doorSill.Set(Data.DoorHeadheight + Data.DoorHeight);
                    }

                    // Both directions are normalized, so IsAlmostEqualTo compares orientation
                    // only: when the span runs the same way as the wall's start-to-end direction,
                    // the door's hand is flipped.
                    XYZ primaryXYZ = (lastLine.GetEndPoint(1) - lastLine.GetEndPoint(0)).Normalize();
                
                    XYZ wallXYZ = (locationCurve.GetEndPoint(1) - locationCurve.GetEndPoint(0)).Normalize();
                    if (primaryXYZ.IsAlmostEqualTo(wallXYZ))
                    {
                        door.flipHand();
                    }
                    // Only a span on the right of the wall direction (-1) flips the facing; 0 and
                    // +1 leave it as it is.
                    if (direction == -1)
                    {
                        door.flipFacing();
                    }
                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    log.Error("Error: ", ex);
                    // Only the transaction open at the time of failure is rolled back, so a
                    // duplicated type or a door created in an earlier commit stays in the
                    // document.
                    if (transaction.HasStarted())
                    {
                        transaction.RollBack();
                    }
                    return Result.Cancelled;
                }
                return Result.Succeeded;
            }
        }

        /// <summary>
        /// Set status bar text
        /// </summary>
        /// <param name="mainWindow"></param>
        /// <param name="text"></param>
        public static void SetStatusText(IntPtr mainWindow, string text)
        {
            // Looks for the first direct child of mainWindow with the standard Win32 status bar
            // class; if there is none, nothing is written.
            IntPtr hwndStatus = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);
            if (hwndStatus != IntPtr.Zero)
            {
                SetWindowText(hwndStatus, text);
            }
        }

        /// <summary>
        /// Returns the first element of targetType whose name equals targetTypeName and whose
        /// family name parameter equals targetFamilyName, narrowed to targetCategory when one is
        /// given; with no match, or after a logged exception, it returns null.
        /// </summary>
        public static Element FindFamilyType(Document rvtDoc, Type targetType, string targetFamilyName, string targetTypeName, Nullable<BuiltInCategory> targetCategory)
        {
            using (FilteredElementCollector collector = new FilteredElementCollector(rvtDoc))
            {
                FilteredElementCollector doorCollector = collector.OfClass(targetType);

                try
                {
                    if (targetCategory != null)
                    {
                        // OfCategory narrows the same collector in place, so its return value need
                        // not be kept.
                        doorCollector.OfCategory((BuiltInCategory)targetCategory);
                    }
                    // return the FamilySymbol whose Family name and Type Name match the given parameters

                    IList<Element> familyTypes = doorCollector.Where(element => element.Name.Equals(targetTypeName)
                     && element.get_Parameter(BuiltInParameter.ELEM_FAMILY_PARAM).AsString().Equals(targetFamilyName)).ToList();
                    if (familyTypes.Count > 0)
                    {
                        return familyTypes[0];
                    }
                }
                catch (Exception ex)
                {
                    log.Error("Error: ", ex);
                }
                return null;
            }
        }


    }
}
