/*
 * Holds add-in wide static data and a Win32 helper that writes text into the status bar of a given
 * window, and defines a Revit dynamic model updater for position numbers. On each triggered
 * change, Execute first fills the plant parameter of added elements from
 * ManagePosNumbers.ReverseSystemNameDict. It then walks the modified elements: elements recorded
 * in ManagePosNumbers.ReverseElementIdDict get their plant name refreshed and are checked against
 * the plant stored for them, while other MEP curves with an empty system name get a name built
 * from their system abbreviation. A plant mismatch shows one message through App.MyForm and, after
 * the loop, rebuilds the ManagePosNumbers data and refreshes the dialog. MakeRequest hands work to
 * the add-in's external event handler, which Revit runs later in an API context.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using PositionNumbers.Resources;
using static System.Double;
using Document = Autodesk.Revit.DB.Document;

namespace PositionNumbers
{
    public class Data
    {
        /// <summary>
        /// Full path of the assembly that contains App, read once when Data is first used.
        /// </summary>
        private static readonly String AddInPath = typeof(App).Assembly.Location;
        /// <summary>
        /// Folder of the add-in assembly; static initializers run in declaration order, so
        /// AddInPath is already set when this one runs.
        /// </summary>
        private static readonly string AddinDirectory = System.IO.Path.GetDirectoryName(AddInPath);
        /// <summary>
        /// Culture for the add-in; Data only stores it and does not set it itself.
        /// </summary>
        public static System.Globalization.CultureInfo Language { get; set; }

        /// <summary>
        /// Meters per foot (1 ft = 0.3048 m), for converting Revit's internal foot values to
        /// meters.
        /// </summary>
        private const double METERS_IN_FEET = 0.3048;

        /// <summary>
        /// Win32 call that replaces a window's text; CharSet.Auto marshals the string as Unicode on
        /// current Windows.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        static extern int SetWindowText(IntPtr hWnd, string lpString);

        /// <summary>
        /// Win32 call that finds a child window of hwndParent by class name and window title; a
        /// null argument matches any value.
        /// </summary>
        [DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);
        /// <summary>
        /// Looks for a direct child of mainWindow with the common-controls status bar class and
        /// sets its text; when there is no such child the call does nothing. FindWindowEx searches
        /// only direct children, so a status bar nested deeper is not found.
        /// </summary>
        public static void SetStatusText(IntPtr mainWindow, string text)
        {
            // Find the StatusBar
            IntPtr hwndStatusBar = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);

            if (hwndStatusBar != IntPtr.Zero)
            {
                // The result of SetWindowText is ignored, so a failed write stays silent.
                SetWindowText(hwndStatusBar, text);
            }
        }
    }
    /// <summary>
    /// A class which represents the Updater for element changes
    /// </summary>
    public class ElementUpdater_PosNumbers : IUpdater
    {

        #region Private Fields

        /// <summary>
        /// Add-in identity passed in at construction, used only to build m_UpdaterId.
        /// </summary>
        private readonly AddInId m_AddinId;
        /// <summary>
        /// Identity under which Revit registers this updater and attaches its triggers.
        /// </summary>
        private readonly UpdaterId m_UpdaterId;

        #endregion

        #region Constructor

        /// <summary>
        /// The constructor ElementUpdater
        /// </summary>
        public ElementUpdater_PosNumbers(AddInId id)
        {
            m_AddinId = id;
            // The fixed GUID keeps the updater's identity the same in every session; a new GUID
            // each time would make Revit see a different updater.
            m_UpdaterId = new UpdaterId(m_AddinId, new Guid("AE5149F6-4281-46FC-A048-96F5304D8296"));
        }

        #endregion


        #region Public Methods
        /// <summary>
        /// The method Execute in which the receiver performs the necessary actions
        /// </summary>
        public void Execute(UpdaterData data)
        {
            var doc = data.GetDocument();
            var addedElements = data.GetAddedElementIds();
            // For new elements, the plant name parameter is filled from the first plant recorded
            // for the element's system name. An element without a system name is passed over.
            if (addedElements.Any())
            {
                // One exception ends the loop over the remaining added elements; it is only
                // traced, so the modified-element step below still runs and the transaction is not
                // cancelled.
                try
                {
                    foreach (var elemId in addedElements)
                    {
                        var elem = doc.GetElement(elemId);
                        // The null-conditional yields null when the element has no system name
                        // parameter, which the condition below treats as no system name.
                        var systemName = elem.get_Parameter(BuiltInParameter.RBS_SYSTEM_NAME_PARAM)?.AsString();
                        var plantNameParam = elem.LookupParameter(Resources.VelvaTro.PlantParamName);
                        if (ManagePosNumbers.ReverseSystemNameDict.Any()
                            && plantNameParam != null && systemName != null
                            && ManagePosNumbers.ReverseSystemNameDict.ContainsKey(systemName))
                        {
                            // Only the first plant recorded under the system name is written;
                            // later plants for the same name are never used here.
                            plantNameParam.Set(ManagePosNumbers.ReverseSystemNameDict[systemName].First());
                        }
                    }

                }
                catch (Exception e)
                {
                    Trace.WriteLine(e.Message);
                    Trace.WriteLine(e.StackTrace);
                    Trace.Flush();
                }

            }

            // Materialized once so Any and the loop see the same ids.
            var objectModified = data.GetModifiedElementIds().ToList();
            if (objectModified.Any())
            {
                // As above, the first exception stops the remaining modified elements and is only
                // traced.
                try
                {
                    string posNumber = string.Empty;
                    bool notBelongs = false;
                    // Keeps the mismatch message to at most one per Execute call, even when many
                    // elements mismatch.
                    bool showErrorMsg = false;
                    foreach (var changedElemId in objectModified)
                    {
                        var isSystemChanged = data.IsChangeTriggered(changedElemId, Element.GetChangeTypeParameter(new ElementId((BuiltInParameter.RBS_SYSTEM_NAME_PARAM))));
                        Element MEPElement = data.GetDocument().GetElement(changedElemId);
                        // Elements already recorded by ManagePosNumbers take this branch; any
                        // other modified element goes to the else branch.
                        if (ManagePosNumbers.ReverseElementIdDict.ContainsKey(changedElemId))
                        {
                            var lastStoredsystemName = MEPElement.get_Parameter(BuiltInParameter.RBS_SYSTEM_NAME_PARAM).AsString();
                            var systemName = MEPElement.get_Parameter(BuiltInParameter.RBS_SYSTEM_NAME_PARAM).AsString();
                            // Values recorded for this element when the ManagePosNumbers data was
                            // last built, compared below with the current state.
                            var storedsystemName = ManagePosNumbers.ReverseElementIdDict[changedElemId].SystemName;
                            string storedplantName = ManagePosNumbers.ReverseElementIdDict[changedElemId].PlantName;

                            var plantNameParam = MEPElement.LookupParameter(Resources.VelvaTro.PlantParamName);
                            // Same rule as for added elements: the plant parameter follows the
                            // first plant recorded for the current system name.
                            if (plantNameParam != null
                                && ManagePosNumbers.ReverseSystemNameDict.Any()
                                && ManagePosNumbers.ReverseSystemNameDict.ContainsKey(systemName)
                                )
                            {
                                plantNameParam.Set(ManagePosNumbers.ReverseSystemNameDict[systemName].First());
                            }

                            if (ManagePosNumbers.ReverseSystemNameDict.ContainsKey(storedsystemName))
                            {
                                // A mismatch means the first plant now recorded for the stored
                                // system name differs from the plant stored for this element; for
                                // example stored plant "A" while that system name now lists "B"
                                // first.
                                if (!ManagePosNumbers.ReverseSystemNameDict[storedsystemName].First().Equals(storedplantName) && !showErrorMsg)
                                {
                                    DisplayMessage($"{"Der Systemname '"}{systemName}{"' existiert bereits in der Anlage '"}{ManagePosNumbers.ReverseSystemNameDict[systemName].First()}{"'"}");
                                    showErrorMsg = true;
                                    // Marks that the ManagePosNumbers data must be rebuilt once
                                    // the loop ends.
                                    notBelongs = true;
                                }
                            }

                        }
                        else
                        {
                            var systemAbbrev = MEPElement.get_Parameter(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM).AsString();
                            var systemName = MEPElement.get_Parameter(BuiltInParameter.RBS_SYSTEM_NAME_PARAM)?.AsString();
                            var PosNumber = MEPElement.get_Parameter(BuiltInParameter.RBS_SYSTEM_NAME_PARAM)?.AsString();
                            // An empty system name has no last word: the new name is then the
                            // abbreviation and the space. An element without a system name is passed over.
                            var partsNameArr = PosNumber?.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                            // Keeps the abbreviation and the last word of the current name; for
                            // example abbreviation "HZ" and name "Heizung 12" give "HZ 12".
                            var systemPosNumber = systemAbbrev + " " + partsNameArr?.LastOrDefault();

                            // Only MEP curves such as pipes and ducts are renamed; other elements
                            // in this branch stay as they are.
                            if (MEPElement is MEPCurve sysElem)
                            {
                                // Only an empty string qualifies; a null name, from a missing
                                // parameter, does not match and nothing is set.
                                if (PosNumber == string.Empty)
                                {
                                    // The name is written on the curve's MEP system element, so it
                                    // applies to the system rather than to this curve alone.
                                    sysElem.MEPSystem.get_Parameter(BuiltInParameter.RBS_SYSTEM_NAME_PARAM).Set(systemPosNumber);
                                }
                            }
                        }
                    }
                    // Runs once after all modified elements, not per element.
                    if (notBelongs)
                    {
                        // The UIApplication wrapper is disposed when the block ends.
                        using (UIApplication app = new UIApplication(doc.Application))
                        {
                            // Rebuilds the ManagePosNumbers data first, then refreshes the dialog.
                            ManagePosNumbers.UpdateMainDict(app);
                            UpdateDialog(posNumber);
                        }
                    }
                }
                catch (Exception e)
                {
                    Trace.WriteLine(e.Message);
                    Trace.WriteLine(e.StackTrace);
                    Trace.Flush();

                }
            }
        }

        // The dialog is reached only through these methods: where WPF is missing (Mono) they fail
        // when called, and the updater itself still compiles and runs.
        private static void DisplayMessage(string message)
        {
            // Forwards the text to the form held by App.MyForm.
            App.MyForm.DisplayMessage(message);
        }

        private static void UpdateDialog(string posNumber)
        {
            // The dialog is refreshed only while PosNumbers reports a live instance.
            if (PosNumbers.IsInstance)
            {
                App.MyForm.updateDialog(posNumber, null);
            }
        }

        /// <summary>
        /// Returns the method names
        /// </summary>
        public string GetAdditionalInformation()
        {
            return "ElementUpdater Posnumbers: updates all modified MEPCurves";
        }

        /// <summary>
        /// The method returns the priority
        /// </summary>
        public ChangePriority GetChangePriority()
        {
            // Revit runs updaters grouped by change priority; Views puts this updater in that
            // group.
            return ChangePriority.Views;
        }

        /// <summary>
        /// The method returns the UpdaterId
        /// </summary>
        public UpdaterId GetUpdaterId()
        {
            return m_UpdaterId;
        }

        /// <summary>
        /// The method returns the Updater names
        /// </summary>
        public string GetUpdaterName()
        {
            return "ElementUpdater Posnumbers";
        }
        /// <summary>
        /// Stores the request in the handler, then raises the external event so Revit calls the
        /// handler when the API is available; with no handler the request is dropped.
        /// </summary>
        public static void MakeRequest(ExchangeRequest request)
        {
            if (App.MyApp.Handler != null)
            {
                App.MyApp.Handler.Request.MakeXRequest(request);
                App.MyApp.ExEvent.Raise();
            }
        }


        #endregion
    }
}
