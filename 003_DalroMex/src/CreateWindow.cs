/*
 * Places a window instance in a wall the user picks, with its width taken from a span the user
 * marks. Execute checks the license and calls Run, which picks the host wall and loads settings
 * into the shared static Data. Run then builds a line from two parallel curves, a centre line
 * projected onto the wall, or two points, chosen by Data.WindowSelectionType. The line's midpoint
 * is the insert point and its rounded length the window width, and the type comes from
 * Data.WindowsFamilySymbol or from a family looked up by name. Creation and sizing, then sill
 * height and flips, run as two transactions on one Transaction object, and on an exception only
 * the open one is rolled back.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.UI;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using VelvaTro_Utils;

namespace DalroMex
{
    /// <summary>
    /// Manual transaction mode leaves Run to start and commit its own transactions.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]
    public class CreateWindow : IExternalCommand
    {
        /// <summary>
        /// Debugging and error handling
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(CreateWindow));

        /// <summary>
        /// Tolerance for math calculation in ft.
        /// </summary>
        private const double PRECISION = 0.000001;

        /// <summary>
        /// Win32 import that SetStatusText uses to set the status bar's text.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern int SetWindowText(IntPtr hWnd, string lpString);

        /// <summary>
        /// Win32 import that finds a child window by class name, used to locate the status bar.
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
            // A failed license check shows the license message and ends the command with
            // Cancelled.
            if (!Manager.Instance.IsValidLicense(true))
            {
                Util.InfoMsg(DalroMex.Resources.VelvaTro.License, DalroMex.Resources.VelvaTro.LicenseInstructions);
                return Result.Cancelled;
            }

            // Unlike the door command, no message is passed through, so a failed run reports no
            // text to Revit.
            return Run(commandData);
        }

        /// <summary>
        /// The command after the licence check.
        /// </summary>
        internal Result Run(ExternalCommandData commandData)
        {
            UIDocument revitUiDoc = commandData.Application.ActiveUIDocument;
            Document revitDoc = revitUiDoc.Document;
            Autodesk.Revit.UI.Selection.Selection selection = revitUiDoc.Selection;

            Element wall = null;
            try
            {
                // Any exception from the pick, including the one Esc raises, returns Cancelled
                // without being logged.
                ISelectionFilter selectionFilter = new WallSelectionFilter(revitDoc);
                wall = revitUiDoc.Document.GetElement(selection.PickObject(ObjectType.Element,
                    selectionFilter, DalroMex.Resources.VelvaTro.SelectWall));
            }
            catch (Exception)
            {
                return Result.Cancelled;
            }

            Wall hostWall = null;
            int direction = 0;
            // hostWall is set only when the picked element's runtime type is exactly Wall; its
            // location curve drives the projections and flip tests.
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
                // ObtainData fills the shared static Data (false ends the command with Failed),
                // which is then synced with the configuration database and given the document's
                // display length unit.
                if (!Data.ObtainData(commandData))
                {
                    return Result.Failed;
                }
                Data.SyncWithDatabase(revitDoc, App.ConfigDBFilePath);
                Data.Unit = revitDoc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;

                try
                {
                    // Data.WindowSelectionType chooses the marking mode: 0 for two parallel
                    // curves, 1 for a centre line, 2 for two points.
                    if (Data.WindowSelectionType == 0)
                    {
                        //Two parallel lines 
                        Curve firstOutline = pickElements.PickOneElement(revitUiDoc, DalroMex.Resources.VelvaTro.SelectFirstParallelElement);
                        Curve secondOutline = pickElements.PickOneElement(revitUiDoc, DalroMex.Resources.VelvaTro.SelectSecondParallelElement);
                        // The span joins the midpoints of the two picked curves, so its length is
                        // their spacing measured at the middle.
                        lastLine = Line.CreateBound(firstOutline.Evaluate(0.5, true), secondOutline.Evaluate(0.5, true));
                    }
                    else if (Data.WindowSelectionType == 1)
                    {
                        Curve centerLine = pickElements.PickOneElement(revitUiDoc, DalroMex.Resources.VelvaTro.SelectCenterLine);
                        // Both centre-line endpoints are projected onto the wall's curve and then
                        // ordered so the span starts at the projection of the endpoint farther
                        // away; with ends at 0.2 ft and 0.6 ft, it starts at the projection of the
                        // 0.6 ft end.
                        IntersectionResult result = locationCurve.Project(centerLine.GetEndPoint(0));
                        double length = result.Distance;
                        XYZ section = result.XYZPoint;

                        result = locationCurve.Project(centerLine.GetEndPoint(1));
                        double length2 = result.Distance;
                        XYZ section2 = result.XYZPoint;

                        if (length < length2)
                        {
                            section2 = section;
                            section = result.XYZPoint;
                        }

                        // 2D cross-product side test using the centre line's first endpoint, made
                        // for any wall curve type; a wall from (0,0) to (4,0) with the endpoint at
                        // (1,1) gives 4*1 - 1*0 = 4, so +1 and no facing flip.
                        direction = Math.Sign((locationCurve.GetEndPoint(1).X - locationCurve.GetEndPoint(0).X) *
                                              (centerLine.GetEndPoint(0).Y - locationCurve.GetEndPoint(0).Y) -
                                              (centerLine.GetEndPoint(0).X - locationCurve.GetEndPoint(0).X) *
                                              (locationCurve.GetEndPoint(1).Y - locationCurve.GetEndPoint(0).Y));
                        lastLine = Line.CreateBound(section, section2);
                    }
                    else if (Data.WindowSelectionType == 2)
                    {
                        //two points 
                        XYZ point1 = pickElements.PickOnePoint(revitUiDoc, DalroMex.Resources.VelvaTro.SelectFirstPoint);
                        XYZ point2 = pickElements.PickOnePoint(revitUiDoc, DalroMex.Resources.VelvaTro.SelectSecondPoint);
                        // No side test is made here, so direction stays 0 and facing is never
                        // flipped; only the first-to-second point order affects the hand flip.
                        lastLine = Line.CreateBound(point1, point2);
                    }
                    //create insert point
                    XYZ InsertPoint = lastLine.Evaluate(0.5, true);

                    // Width in feet, rounded to three decimals; a 4.1234567 ft span gives 4.123.
                    double Length = Math.Round(lastLine.Length, 3);
                    // Feet to millimetres for the type name. For example, 4.0 ft gives "RaldeRio
                    // window 1219".
                    String TypeName = string.Format("RaldeRio window {0}", Math.Round(Length * 304.8));

                    //get family window
                    string familyName = "Fenster 1-flg - Variabel";
                    using (FilteredElementCollector collector = new FilteredElementCollector(revitDoc))
                    {
                        FilteredElementCollector IIFamilies = collector.OfClass(typeof(Family));
                        IEnumerable<Family> windowFamilies = from Family f in IIFamilies
                                                             where f.Name == familyName

                                                             select f;
                        Family windowFamily = null;
                        FamilySymbol symbol = null;

                        // A type held in Data takes precedence; otherwise the first type of the
                        // first family with the exact name is used.
                        if (Data.WindowsFamilySymbol != null)
                        {
                            symbol = Data.WindowsFamilySymbol;
                        }
                        else
                        {
                            if (windowFamilies.Count() != 0)
                            {
                                windowFamily = windowFamilies.First();
                                FamilySymbolFilter symbolFilter = new FamilySymbolFilter(windowFamilies.First().Id);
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
                            if (symbol == null)
                            {
                                FamilySymbol familyType = null;
                                foreach (ElementId id in windowFamily.GetFamilySymbolIds())
                                {
                                    familyType = revitDoc.GetElement(id) as FamilySymbol;
                                    break;
                                }
                                symbol = familyType.Duplicate(TypeName) as FamilySymbol;
                            }
                        }

                        foreach (Parameter p in symbol.Parameters)
                        {
                        }

                        Level levelStart = null;

                        // The level is resolved by name from Data.LevelList; with no break, the
                        // last match wins.
                        foreach (LevelListItem llItem in Data.LevelList)
                        {
                            if (llItem.Name.Equals(Data.StartLevelName))
                            {
                                levelStart = revitDoc.GetElement(llItem.LevelId) as Level;
                            }
                        }
                        XYZ OneInsertPoint = new XYZ(InsertPoint.X, InsertPoint.Y, 0);

                        //Start Transaction
                        transaction.Start("Create Window");


                        if (!symbol.IsActive)
                        {
                            symbol.Activate();
                        }


                        // The window is placed at the span midpoint itself, including its Z, and
                        // hosted in hostWall on levelStart.
                        FamilyInstance windowInstance = revitDoc.Create.NewFamilyInstance(InsertPoint, symbol, hostWall,
                        levelStart, StructuralType.NonStructural);

                        foreach (Parameter p in windowInstance.Parameters)
                        {
                            if (StorageType.Double == p.StorageType)
                            {
                                try
                                {
                                }
                                catch (Exception ex)
                                {
                                    log.Error("Error: ", ex);
                                }
                            }
                        }

                        // Width comes from the picked span.
                        windowInstance.get_Parameter(BuiltInParameter.FAMILY_WIDTH_PARAM).Set(Length);
                        Parameter windowHeight = windowInstance.get_Parameter(BuiltInParameter.FAMILY_HEIGHT_PARAM);
                        // When the instance height reads zero, windowHeight switches to the type's
                        // height parameter, so the override and the sill calculation below use the
                        // type's value, which all instances of that type share.
                        if (windowHeight.AsDouble() == 0)
                        {
                            windowHeight = symbol.get_Parameter(BuiltInParameter.FAMILY_HEIGHT_PARAM);
                        }
                        if (Data.WindowHeight > 0)
                        {
                            windowHeight.Set(Data.WindowHeight);
                        }
                        // Creation is committed first, and the sill and flips follow in a second
                        // transaction that reads windowHeight after this commit.
                        transaction.Commit();
                        transaction.Start("Change Parameter");

                        Parameter windowSill = windowInstance.get_Parameter((BuiltInParameter)(-1001362));
                        // windowSill is set to head height plus window height; WindowHeadheight 3
                        // and WindowHeight 4 give 7, in feet.
                        if (Data.WindowHeight <= 0)
                        {
                            windowSill.Set(Data.WindowHeadheight + windowHeight.AsDouble());
                        }
                        else
                        {
                            windowSill.Set(Data.WindowHeadheight + Data.WindowHeight);
                        }


                        // When the span runs the same way as the wall's start-to-end direction,
                        // the window's hand is flipped.
                        XYZ primaryXYZ = (lastLine.GetEndPoint(1) - lastLine.GetEndPoint(0)).Normalize();
                        XYZ wallXYZ = (locationCurve.GetEndPoint(1) - locationCurve.GetEndPoint(0)).Normalize();
                        if (primaryXYZ.IsAlmostEqualTo(wallXYZ))
                        {
                            windowInstance.flipHand();
                        }
                        // Only a span on the right of the wall direction (-1) flips the facing.
                        if (direction == -1)
                        {
                            windowInstance.flipFacing();
                        }
                        transaction.Commit();
                    }
                }
                catch (Exception ex)
                {
                    log.Error("Error: ", ex);
                    // Only the transaction still open is rolled back; a window committed in the
                    // first transaction stays in the document.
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
            // Writes text only when mainWindow has a direct child with the standard Win32 status
            // bar class; otherwise it does nothing.
            IntPtr hwndStatus = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);
            if (hwndStatus != IntPtr.Zero)
            {
                SetWindowText(hwndStatus, text);
            }
        }
    }
}
