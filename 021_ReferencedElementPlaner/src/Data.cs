using Autodesk.Revit.DB;
using System;
using System.Globalization;
using System.Runtime.InteropServices;

namespace Referenced_Element_Planer
{
    /// <summary>
    /// Holds settings shared across commands in static members; Align decides whether Copy and Move
    /// also rotate the element.
    /// </summary>
    public class Data
    {
        #region STATIC METHODS
        [DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        static extern int SetWindowText(IntPtr hWnd, string lpString);
        [DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);
        #endregion
        #region STATIC FIELDS
        private static Document m_doc;  // Current active document in Revit

        private static int m_docHash;  // Hash code of Current active document in Revit  

        private static string m_language;
        #endregion

        #region PROPERTIES
        /// <summary>
        /// Instance property that reads and writes a static field, so every Data object sees the
        /// same document.
        /// </summary>
        public Document Doc {
            get {return m_doc;}
            set {m_doc = value;}
        }
        public static CultureInfo Language
        {
            get;
            set;
        }
        public static bool Align
        {
            get;
            set;
        }
        public static double Distance
        {
            get;
            set;
        }

        #endregion

        #region METHODS
        /// <summary>
        /// Stores the active document of the running command.
        /// </summary>
        public bool ObtainData(Autodesk.Revit.UI.ExternalCommandData commandData)
        {
            var doc = commandData.Application.ActiveUIDocument.Document;
            return ObtainData(doc);
        }

        public bool ObtainData(Document doc)
        {
            if (m_doc != null)
            {
                var docHash = doc.GetHashCode();
                var m_docHash1 = m_docHash;
            }
            // Obtains the Active document from within Revit
            m_doc = doc;

            // Obtains the hash code of eventual Active document from within Revit
            m_docHash = m_doc.GetHashCode();

            return true;
        }

        public static string[] get_hashData()
        {
            return default;
        }

        /// <summary>
        /// Writes text into the first child window of class msctls_statusbar32, whatever its text,
        /// under the given window; if none is found, nothing happens.
        /// </summary>
        public static void SetStatusText(IntPtr mainWindow, string text)
        {
            IntPtr hwndChild = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);
            if (hwndChild != IntPtr.Zero)
            {
                SetWindowText(hwndChild, text);
            }
        }
        #endregion
    }
}
