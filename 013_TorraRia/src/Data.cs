/*
 * Holds add-in-wide static state: the current Revit document, the UI culture, a display unit, and
 * family parameter groups. The groups are loaded once from a language-specific XML file next to
 * the add-in assembly. ObtainData refreshes Doc on every call but loads the XML only while
 * FamilyParameters is null, and it builds the file name from Language, so Language must be set
 * beforehand. SetStatusText writes text into a status-bar child window through Win32 calls.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using log4net;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace TorraRia
{
    public class Data
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(Data));
        /// <summary>
        /// The directory of the assembly containing App is where the XML parameter file is looked
        /// up.
        /// </summary>
        private static readonly string AddInPath = typeof(App).Assembly.Location;
        private static readonly string AddinDirectory = Path.GetDirectoryName(AddInPath);
        private static int m_docHash;

        public static Document Doc { get; set; }
        public static System.Globalization.CultureInfo Language { get; set; }
        public static Dictionary<string, List<Tuple<string, string>>> FamilyParameters { get; private set; }
        public static string SqliteDbFile { get; set; }

        public static DisplayUnitType Unit { get; set; }

        public static bool ObtainData(ExternalCommandData commandData)
        {
            return (ObtainData(commandData.Application.ActiveUIDocument.Document));
        }

        public static bool ObtainData(Document doc)
        {
            log.Debug("Start logging ObtainData");

            if (Doc != null)
            {
                int hash1 = doc.GetHashCode();
                int hash2 = m_docHash;
            }
            // Doc is replaced on every call, whether or not the document changed.
            Doc = doc;
            m_docHash = Doc.GetHashCode();

            // Loaded once: later calls keep the first result even if Language has changed since.
            if (FamilyParameters == null)
            {
                // get opening parameters
                try
                {
                    // For example, Language "de-DE" gives "openingData_de-DE.xml". A null Language
                    // or a missing file throws, is caught below, and makes the method return
                    // false.
                    XDocument file = XDocument.Load(Path.Combine(AddinDirectory, "openingData_" + Data.Language.Name + ".xml"));

                    FamilyParameters = new Dictionary<string, List<Tuple<string, string>>>();
                    // Each child node of ParameterSet must be an element with a GroupName
                    // attribute and a ParameterList whose child nodes carry ParameterKey and
                    // ParameterValue. A comment node or a missing attribute causes a
                    // NullReferenceException.
                    foreach (XNode node in file.Descendants("ParameterSet").Nodes().Select(item => item))
                    {
                        string key = (node as XElement).Attribute("GroupName").Value.ToString();
                        var value = (node as XElement).Descendants("ParameterList").Nodes().Select(item => item);

                        // A repeated GroupName makes Add throw, which fails the whole load.
                        FamilyParameters.Add(key, new List<Tuple<string, string>>());
                        foreach (XNode item in value)
                        {
                            string itemKey = (item as XElement).Attribute("ParameterKey").Value.ToString();
                            string itemValue = (item as XElement).Attribute("ParameterValue").Value.ToString();
                            FamilyParameters[key].Add(new Tuple<string, string>(itemKey, itemValue));
                        }
                    }
                }
                catch (Exception e)
                {
                    log.Error("Error: ", e);
                    // Discards any partly filled dictionary, so the next call retries the whole
                    // load.
                    FamilyParameters = null;
                    return false;
                }
            }
            return true;
        }

        [DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern int SetWindowText(IntPtr hWnd, string lpString);

        [DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);

        public static string[] Get_hashData()
        {
            return null; 
        }

        public static void SetStatusText(IntPtr mainWindow, string text)
        {
            // Searches only the direct children of mainWindow for the first window of class
            // msctls_statusbar32. If none is found, nothing is changed.
            IntPtr statusbarWindow = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);

            if (statusbarWindow != IntPtr.Zero)
            {
                SetWindowText(statusbarWindow, text);
            }
        }
    }
}
