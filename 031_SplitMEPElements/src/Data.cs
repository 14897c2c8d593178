#region Namespaces
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.IO;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using log4net;
#endregion

namespace SplitMEPElements
{
    /// <summary>
    /// Settings live in static members, and the instance properties only wrap static fields. Every
    /// instance therefore shares one document, language and unit, and the split settings keep their
    /// values for the whole session.
    /// </summary>
    public class Data
    {
        // Fields for logging with log4net, in particular we initialize the private static field 
        // log that will be used to write down log records.
        // Theese fields are associated with the class and not particular instances of a class.
        // Locate path and directory information of the addin dll
        private static readonly ILog log = LogManager.GetLogger(typeof(Data));
        /// <summary>
        /// The add-in dll path comes from the assembly that holds the App type, and the directory
        /// is taken from that path.
        /// </summary>
        private static readonly string AddInPath = typeof(App).Assembly.Location;
        private static readonly string AddinDirectory = Path.GetDirectoryName(AddInPath);

        // store the status whether the first point of the curve is used
        // to determine whether the mep element is split to exactly a given length in direction of the curve
        public static bool FromStartPoint { get; set; } = true;

        // store the latest used length for Kanal in this session
        public static double LuftKanalSlaenge { get; set; } = 1500.0;
        // store the latest used min length for Kanal in this session
        public static double LuftKanalSlaengeMin { get; set; } = 200.0;
        // store the status whether Kanal shall be split or not
        public static bool LuftKanalActive { get; set; } = true;

        // store the latest used length for Luftrohr in this session
        public static double LuftRohrSlaenge { get; set; } = 1500.0;
        // store the latest used min length for Luftrohr in this session
        public static double LuftRohrSlaengeMin { get; set; } = 200.0;
        // store the status whether Luftrohr shall be split or not
        public static bool LuftRohrActive { get; set; } = true;

        // store the latest used length for Wasserrohr in this session
        public static double WasserRohrSlaenge { get; set; } = 1500.0;
        // store the latest used min length for Wasserrohr in this session
        public static double WasserRohrSlaengeMin { get; set; } = 200.0;
        // store the status whether Wasserrohr shall be split or not
        public static bool WasserRohrActive { get; set; } = true;

        // store the latest used length for Kabelkanal in this session
        public static double KabelKanalSlaenge { get; set; } = 1500.0;
        // store the latest used min length for Kabelkanal in this session
        public static double KabelKanalSlaengeMin { get; set; } = 200.0;
        // store the status whether Kabelkanal shall be split or not
        public static bool KabelKanalActive { get; set; } = true;

        // store the latest used length for Kabeldurchfuehrung in this session
        public static double KabelDurchfSlaenge { get; set; } = 1500.0;
        // store the latest used min length for Kabeldurchfuehrung in this session
        public static double KabelDurchfSlaengeMin { get; set; } = 200.0;
        // store the status whether Kabeldurchfuehrung shall be split or not
        public static bool KabelDurchfActive { get; set; } = true;

        #region Private fields of the Data class

        // Store the document in a static field but hide the Document field behind
        // the property 'Doc' of the class Data.
        private static Document m_doc;

        // hash off the document to check if it has changed
        private static int m_docHash;

        // Store the language in a static field but hide the field behind
        // the property 'Language' of the class Data;
        // other language e.g. fr or por might be requested
        private static string m_language;

        // Store the unit in a static field but hide the field behind
        // the property 'Unit' of the class Data.
        private static DisplayUnitType m_unit;

        #endregion
        #region Convert Lenght from Metric (meters) to the current measurement system inch, feet ..
        /// <summary>
        /// This is the exact length of one foot in meters, so meters divided by it gives feet. For
        /// example, 1.5 m / 0.3048 ≈ 4.921 ft.
        /// </summary>
        private const double METERS_IN_FEET = 0.3048;
        #endregion
        #region Additional Functions to modify TaskDialogs appearance
        [DllImport("user32.dll", EntryPoint = "SetWindowText", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern int SetWindowText(IntPtr hWnd, string lpString);

        [DllImport("user32.dll", SetLastError = true)]
        private static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);

        // Set the TaskDialogs StatusBar text
        public static void SetStatusText(IntPtr mainWindow, string text)
        {
            // This looks for the first child of the given window that has class msctls_statusbar32,
            // whatever its text.
            var statusWindow = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);
            // When no status bar is found, the text is silently not set.
            if (statusWindow != IntPtr.Zero)
            {
                SetWindowText(statusWindow, text);
            }
        }
        #endregion

        /* Store the document in a static field but hide the Document field behind
        * the property 'Doc' of the class Data.
        */
        public Document Doc
        {
            get
            {
                return m_doc;
            }
            set
            {
                m_doc = value;
            }
        }

        /*
        * Store the language in a static field but hide the field behind
        * the property 'Language' of the class Data.
        */
        public string Language
        {
            get { return m_language; }
            set { m_language = value; }
        }

        /*
        * Store the unit in a static field but hide the field behind
        * the property 'Unit' of the class Data.
        */
        public DisplayUnitType Unit
        {
            get { return m_unit; }
            set { m_unit = value; }
        }

        #region Obtain Data from the Revit Application through commandData
        /* 
         * Use the command data to obtain the active document.
         * The ExternalCommandData is passed to our command 
         * (this is declared in the command function). 
         */
        public bool ObtainData(ExternalCommandData commandData)
        {
            // we need a reference to our document:
            Document document = commandData.Application.ActiveUIDocument.Document;

            // Only the active document is used here, and it then goes through the same path as a
            // document passed in directly.
            return ObtainData(document);
        }
        #endregion
        #region Function ObtainData is used to set the static and later accessible private fields of class Data
        /* 
         * obtain information about the environment
         */
        public bool ObtainData(Document doc)
        {
            log.Debug("Start logging ObtainData");

            // Assigning here replaces the shared document for every Data instance. The hash is
            // kept so that a later switch to another document can be detected.
            m_doc = doc;
            // A new hash value is to be calculated and stored for the new m_doc.
            m_docHash = m_doc.GetHashCode();

            // The result is always true, so callers cannot use it to detect a failure.
            return true;
        }
        #endregion

        #region Access functions for hash values
        /// <summary>
        /// This always returns null, so callers must handle a null array.
        /// </summary>
        public static string[] Get_hashData()
        {
            return null;
        }
        #endregion
    }
}
