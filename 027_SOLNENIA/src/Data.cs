/*
 * Holds the add-in's shared static state: the document, the option flags edited by ConfigHZK, the
 * offset in feet and the bypass family table. ObtainData records the document, reloads the table
 * from HZKData.xml in the add-in folder and reports success as a boolean. SetStatusText writes
 * text into the status bar control of a given native window through user32 calls.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Interop;
using System.Xml.Linq;

using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;

using log4net;

namespace SOLNENIA
{
    public class Data
    {
        private const double METERS_IN_FEET = 0.3048;
        private static readonly ILog log = LogManager.GetLogger(typeof(Data));

        #region local variables

        #endregion local variables

        #region Dialog data

        #endregion Dialog data

        #region local variables
        /// <summary>
        /// ObtainData sets this together with its hash code; Doc below is a separate property that
        /// ObtainData does not set.
        /// </summary>
        static Document m_doc;
        static int m_docHash;
        readonly static private string AddInPath = typeof(App).Assembly.Location;
        readonly static private string AddinDirectory = Path.GetDirectoryName(AddInPath);
        #endregion local variables

        #region propertise
        public static Document Doc { get; set; }

        public static CultureInfo Language { get; set; }

        public static bool SelectMultiple { get; set; }

        public static bool LinkedWindows { get; set; }

        public static bool SelectAllWindows { get; set; }

        public static bool AdjustLength { get; set; }

        public static bool AutoFindPipe { get; set; }

        public static bool ConnectMultiselect { get; set; }

        public static bool WithBypass { get; set; }

        public static bool BypassOnTop { get; set; }

        public static bool CheckBox_hideDialog { get; set; }

        public static string SelectedBypassFamilyName { get; set; }

        /// <summary>
        /// Stored in feet; ConfigHZK converts it to and from the document's metric display unit.
        /// </summary>
        public static double Offset { get; set; } = 0;

        /// <summary>
        /// Initialized so the dialog can iterate over and clear it before anything has been saved.
        /// </summary>
        public static List<string> SelectedFamilyNames { get; set; } = new List<string>();

        /// <summary>
        /// Maps family name to template path; it stays null until ObtainData runs.
        /// </summary>
        public static Dictionary<string, string> BypassFamilyNames;

        [DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        static extern int SetWindowText(IntPtr hWnd, string lpString);

        [DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);
        #endregion propertise

        #region functions
        public bool ObtainData(ExternalCommandData commandData)
        {
            // Uses the active document of the running application.
            return ObtainData(commandData.Application.ActiveUIDocument.Document);
        }

        public static bool ObtainData(Document doc)
        {
            log.Debug("Start logging ObtainData");
            m_doc = doc;
            m_docHash = m_doc.GetHashCode();
            try
            {
				//Read Extension Settings from  xml data
				XDocument xdoc = XDocument.Load(Path.Combine(AddinDirectory, "HZKData.xml"));
				// The table is replaced before reading, so a failure part way through leaves only
				// the entries read so far.
				BypassFamilyNames = new Dictionary<string, string>();				    
				// Each child node of each PathList element becomes one entry, FamilyName to
				// templatePath, and a repeated family name keeps its first path. For example, two
				// nodes with FamilyName "A" and paths p1 and p2 give A → p1.
				foreach (var item in xdoc.Descendants("PathList").Nodes().Select(item => item))
				{
				    string _famNAME, _templatePath;
				    _famNAME = (item as XElement).Attribute("FamilyName").Value.ToString();
				    if (BypassFamilyNames.ContainsKey(_famNAME)) continue;
				    _templatePath = (item as XElement).Attribute("templatePath").Value.ToString();
				    BypassFamilyNames.Add(_famNAME, _templatePath);
				}
			}
			catch (Exception e)
            {
                // Any failure, including a missing file or attribute, is traced and reported as
                // false.
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
                Trace.Indent();
                Trace.WriteLine(e.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return false;
            }

            return true;
        }

        public static string[] get_hashData()
        {
            return null;
        }

        public static void SetStatusText(IntPtr mainWindow, string text)
        {
            // Searches only the direct children of mainWindow for the standard Win32 status bar
            // class, with any title. If none is found, nothing changes.
            IntPtr statusBar = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);
            if (statusBar != IntPtr.Zero)
                SetWindowText(statusBar, text);
        }
        #endregion functions
    }
}
