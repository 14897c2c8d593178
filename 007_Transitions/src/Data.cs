/*
 * Holds shared static state for the add-in (a display culture and a log4net logger) and writes
 * text into a host window's status bar through two Win32 calls. SetStatusText looks up the first
 * child window of the common-controls status-bar class under the given main window and replaces
 * its text only when such a child is found. The ExternalCommandData overload of ObtainData takes
 * the document from the active UI document and forwards it to the Document overload.
 */
using System;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Media.Media3D;

using Autodesk.Revit;
using Autodesk.Revit.UI;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI.Events;

using log4net;


namespace Transitions
{
    public class Data
    {
        [DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        extern static int SetWindowText(IntPtr hWnd, string lpString);
        [DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);

        /// <summary>
        /// Static, so one culture is shared by every caller in the process until it is set again.
        /// </summary>
        public static CultureInfo Language { get; set; }
        static log4net.ILog log = LogManager.GetLogger(typeof(Data));

        public static bool ObtainData(ExternalCommandData commandData)
        {
            Document doc = commandData.Application.ActiveUIDocument.Document;
            return ObtainData(doc);
        }
        public static bool ObtainData(Document doc)
        {
            return true;
        }
        public static void SetStatusText(IntPtr mainWindow, string text)
        {
            // Passing null as the window name matches a child of that class whatever its current
            // text is.
            IntPtr statusBar = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);
            // When the main window has no status-bar child, the call returns without doing
            // anything.
            if (statusBar != IntPtr.Zero)
            {
                SetWindowText(statusBar, text);
            }
        }



 
    }
}
