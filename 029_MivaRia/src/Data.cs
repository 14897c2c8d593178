/*
 * Keeps the add-in's session state in static members: the active Revit document, the chosen start
 * and stop levels, and the opening families and types for the WD straight-wall, WD curved-wall and
 * DD groups. It also holds the size steps read from an openingData XML file that sits next to the
 * add-in. ObtainData must run first, after Language is set. It clears selections when the document
 * changes, reads default names and parameter groups from the XML, fills the level list, sorts
 * mechanical-equipment families into the three groups by name, picks defaults and loads the steps.
 * The Choose methods then switch selections using the tables ObtainData built, the step methods
 * round sizes up, and LoadWallandFamilies loads families named in the XML that the document lacks.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using System.IO;
using System.Runtime.InteropServices;
using Autodesk.Revit.DB;
using System.Windows;
using Autodesk.Revit.UI;
using System.Diagnostics;
using System.Globalization;
using System.Windows.Interop;
using Autodesk.Revit.DB.Structure;
using log4net;
using EvroTix;

namespace MivaRia
{
    /// <summary> Data class - holds all needed information during session time </summary>
    public class Data
    {
        /// <summary>
        /// Win32 call that SetStatusText uses to replace the caption text of the status bar window
        /// it has found.
        /// </summary>
        [DllImport("user32.dll", CharSet=CharSet.Auto, SetLastError = true)]
        static extern int SetWindowText(IntPtr hWnd, string lpString);

        /// <summary>
        /// Win32 lookup of a child window by class name; SetStatusText uses it to find the status
        /// bar under the main window.
        /// </summary>
        [DllImport("user32.dll", SetLastError=true)]
        static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);
        private static readonly ILog log = LogManager.GetLogger(typeof(Data));

        /// <summary>
        /// Metres per foot, the same factor as the 304.8 mm divisor used in FillOpeningStepsList.
        /// </summary>
        private const double METERS_IN_FEET = 0.3048;

        /// <summary>
        /// Hash of the document last passed to ObtainData. It is 0 until the first call. ObtainData
        /// compares it with the new document's hash to decide whether the old selections must be
        /// cleared.
        /// </summary>
        private static int m_docHash = 0;

        /// <summary>
        /// Set by ObtainData. It is null only before the first call, which is why the first call
        /// skips the selection reset.
        /// </summary>
        public static Document Doc { get; set; }
        /// <summary>
        /// Its Name picks the XML file. For example, de-DE gives openingData_de-DE.xml. It must be
        /// set before ObtainData or LoadWallandFamilies run; if it is null, ObtainData ends in a
        /// caught exception and returns false.
        /// </summary>
        public static CultureInfo Language { get; set; }
        public static bool CurvedWall { get; set; }
        public static bool LinkedWalls { get; set; }
        public static bool Between2Levels { get; set; }
        public static bool LevelAndHeight { get; set; }
        public static bool GroundPlanWall { get; set; }
        public static int GroundPlanSelectionType { get; set; }
        public static bool LinkedDirectShapes { get; set; }

        /// <summary>
        /// These level names survive a document switch, while the ListItem selections below are
        /// cleared. ObtainData fills in the empty names and then matches the names against the new
        /// document's levels.
        /// </summary>
        public static string StartLevelNameWD { get; set; }
        public static string StopLevelNameWD { get; set; }
        /// <summary>
        /// The ValueList entry whose name equals StartLevelNameWD. It stays null after a document
        /// switch if no level in the new model has that name.
        /// </summary>
        public static ListItem StartLevelWD { get; set; }
        public static ListItem StopLevelWD { get; set; }
        public static string StartLevelNameDD { get; set; }
        public static string StopLevelNameDD { get; set; }
        public static ListItem StartLevelDD { get; set; }
        public static ListItem StopLevelDD { get; set; }

        public static string OpeningsFamilyName_WD_straightWall { get; set; }
        public static string OpeningsFamilyName_WD_curvedWall { get; set; }
        public static string OpeningsFamilyName_DD { get; set; }
        public static string OpeningsFamilySymbolName_WD_straightWall { get; set; }
        public static string OpeningsFamilySymbolName_WD_curvedWall { get; set; }
        public static string OpeningsFamilySymbolName_DD { get; set; }

        /// <summary>
        /// The currently chosen straight-wall family. While it is null, ObtainData reads the
        /// default family names from the XML again.
        /// </summary>
        public static Family OpeningsFamily_WD_straightWall { get; set; }
        public static Family OpeningsFamily_WD_curvedWall { get; set; }
        /// <summary>
        /// Family names in the order the collector returned them. ObtainData uses the first entry
        /// when the XML default name is not in the model.
        /// </summary>
        public static List<string> OpeningsFamilyNames_WD_straightWall { get; set; }
        public static List<string> OpeningsFamilyNames_WD_curvedWall { get; set; }
        public static bool WD_round { get; set; }

        /// <summary>
        /// Switches the straight-wall family to the one named in the table filled by ObtainData,
        /// then rebuilds that group's type table and type-name list from the family's types. The
        /// selected type is not changed here, so callers pick one afterwards with
        /// ChooseOpeningFamilySymbol_WD_straightWall.
        /// </summary>
        public static void ChooseOpeningFamily_WD_straightWall(string familyName)
        {
            // A null table or an unknown name leaves the family, the type table and the names
            // untouched.
            if (OpeningsFamilies_WD_straightWall != null && OpeningsFamilies_WD_straightWall.ContainsKey(familyName))
            {
                OpeningsFamily_WD_straightWall = OpeningsFamilies_WD_straightWall[familyName] as Family;
                FamilySymbolFilter filter = new FamilySymbolFilter(OpeningsFamily_WD_straightWall.Id);
                // The collector is built on the family's own document rather than on Doc.
                using (FilteredElementCollector famsyback = new FilteredElementCollector(OpeningsFamily_WD_straightWall.Document))
                {
                    famsyback.WherePasses(filter);
                    // The existing collections are cleared in place, so any reference already
                    // handed out to the same list or table sees the new contents.
                    if (OpeningsFamilySymbols_WD_straightWall == null)
                        OpeningsFamilySymbols_WD_straightWall = new Hashtable();
                    else
                        OpeningsFamilySymbols_WD_straightWall.Clear();
                    if (OpeningsFamilySymbolNames_WD_straightWall == null)
                        OpeningsFamilySymbolNames_WD_straightWall = new List<string>();
                    else
                        OpeningsFamilySymbolNames_WD_straightWall.Clear();

                    // Hashtable.Add throws ArgumentException on a repeated type name, and nothing
                    // in this method catches it.
                    foreach (FamilySymbol fs in famsyback)
                    {
                        OpeningsFamilySymbols_WD_straightWall.Add(fs.Name.ToString(), fs);
                        OpeningsFamilySymbolNames_WD_straightWall.Add(fs.Name.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// Same steps as the straight-wall version, applied to the curved-wall table, family and
        /// type collections.
        /// </summary>
        public static void ChooseOpeningFamily_WD_curvedWall(string familyName)
        {
            if (OpeningsFamilies_WD_curvedWall != null && OpeningsFamilies_WD_curvedWall.ContainsKey(familyName))
            {
                OpeningsFamily_WD_curvedWall = OpeningsFamilies_WD_curvedWall[familyName] as Family;
                FamilySymbolFilter filter = new FamilySymbolFilter(OpeningsFamily_WD_curvedWall.Id);
                using (FilteredElementCollector famsyback = new FilteredElementCollector(OpeningsFamily_WD_curvedWall.Document))
                {
                    famsyback.WherePasses(filter);
                    if (OpeningsFamilySymbols_WD_curvedWall == null)
                        OpeningsFamilySymbols_WD_curvedWall = new Hashtable();
                    else
                        OpeningsFamilySymbols_WD_curvedWall.Clear();
                    if (OpeningsFamilySymbolNames_WD_curvedWall == null)
                        OpeningsFamilySymbolNames_WD_curvedWall = new List<string>();
                    else
                        OpeningsFamilySymbolNames_WD_curvedWall.Clear();

                    foreach (FamilySymbol fs in famsyback)
                    {
                        OpeningsFamilySymbols_WD_curvedWall.Add(fs.Name.ToString(), fs);
                        OpeningsFamilySymbolNames_WD_curvedWall.Add(fs.Name.ToString());
                    }
                }
            }
        }

        public static FamilySymbol OpeningsFamilySymbol_WD_straightWall { get; set; }
        public static FamilySymbol OpeningsFamilySymbol_WD_curvedWall { get; set; }

        /// <summary>
        /// Selects a type from the table built by ChooseOpeningFamily_WD_straightWall or
        /// ObtainData. An unknown name or a null table keeps the current selection.
        /// </summary>
        public static void ChooseOpeningFamilySymbol_WD_straightWall(string familySymbolName)
        {
            if (OpeningsFamilySymbols_WD_straightWall != null && OpeningsFamilySymbols_WD_straightWall.ContainsKey(familySymbolName))
                OpeningsFamilySymbol_WD_straightWall = OpeningsFamilySymbols_WD_straightWall[familySymbolName] as FamilySymbol;
        }

        /// <summary>
        /// Same lookup as the straight-wall version, against the curved-wall type table.
        /// </summary>
        public static void ChooseOpeningFamilySymbol_WD_curvedWall(string familySymbolName)
        {
            if (OpeningsFamilySymbols_WD_curvedWall != null && OpeningsFamilySymbols_WD_curvedWall.ContainsKey(familySymbolName))
                OpeningsFamilySymbol_WD_curvedWall = OpeningsFamilySymbols_WD_curvedWall[familySymbolName] as FamilySymbol;
        }

        public static Family OpeningsFamily_DD { get; set; }
        public static List<string> OpeningsFamilyNames_DD { get; set; }
        public static bool DD_round { get; set; }

        /// <summary>
        /// Same steps as ChooseOpeningFamily_WD_straightWall, applied to the DD family table and
        /// the DD type collections. The selected DD type stays as it was.
        /// </summary>
        public static void ChooseOpeningFamily_DD(string familyName)
        {
            if (OpeningsFamilies_DD != null && OpeningsFamilies_DD.ContainsKey(familyName))
            {
                OpeningsFamily_DD = OpeningsFamilies_DD[familyName] as Family;
                FamilySymbolFilter filter = new FamilySymbolFilter(OpeningsFamily_DD.Id);
                using (FilteredElementCollector famsyback = new FilteredElementCollector(OpeningsFamily_DD.Document))
                {
                    famsyback.WherePasses(filter);
                    if (OpeningsFamilySymbols_DD == null)
                        OpeningsFamilySymbols_DD = new Hashtable();
                    else
                        OpeningsFamilySymbols_DD.Clear();
                    if (OpeningsFamilySymbolNames_DD == null)
                        OpeningsFamilySymbolNames_DD = new List<string>();
                    else
                        OpeningsFamilySymbolNames_DD.Clear();

                    foreach (FamilySymbol fs in famsyback)
                    {
                        OpeningsFamilySymbols_DD.Add(fs.Name.ToString(), fs);
                        OpeningsFamilySymbolNames_DD.Add(fs.Name.ToString());
                    }
                }
            }
        }

        public static FamilySymbol OpeningsFamilySymbol_DD { get; set; }

        /// <summary>
        /// Selects a DD type by name. An unknown name keeps the previous selection.
        /// </summary>
        public static void ChooseOpeningFamilySymbol_DD(string familySymbolName)
        {
            log.Debug("Start logging ChooseOpeningFamilySymbol");
            if (OpeningsFamilySymbols_DD != null && OpeningsFamilySymbols_DD.ContainsKey(familySymbolName))
                OpeningsFamilySymbol_DD = OpeningsFamilySymbols_DD[familySymbolName] as FamilySymbol;
        }

        public static bool Autoupdate { get; set; }
        /// <summary>
        /// Maps each GroupName from the XML ParameterSet to its list of (ParameterKey,
        /// ParameterValue) pairs. It is filled only while null, so it is read once per session.
        /// </summary>
        public static Dictionary<string, List<Tuple<string, string>>> FamilyParameters { get; private set; }
        public static double OpeningOffsetX_WD { get; set; }
        public static double OpeningOffsetY_WD { get; set; }
        public static double OpeningOffsetX_DD { get; set; }
        public static double OpeningOffsetY_DD { get; set; }
        public static DisplayUnitType Unit { get; set; }
        public static bool FirstStart { get; set; }

        /// <summary>
        /// Convenience overload that forwards the active UI document of the running command.
        /// </summary>
        public static bool ObtainData(ExternalCommandData commandData)
        {
            return ObtainData(commandData.Application.ActiveUIDocument.Document);
        }

        /// <summary>
        /// Refreshes all session state for the given document in five stages, each with its own
        /// try/catch: XML default names, parameter groups, levels, opening families and types, and
        /// size steps. The first stage that throws writes the message and stack trace to Trace and
        /// makes the method return false, so the later stages do not run. A result of true means
        /// every stage finished.
        /// </summary>
        public static bool ObtainData(Document doc)
        {
            string baudkOpeningFamilyName = null;
            string baudkCurvedOpeningFamilyName = null;
            string domOpeningFamilyName = null;
            log.Debug("Start logging ObtainData");
            // The reset runs only when a previous document exists and its hash differs from the
            // new one. Calling again with the same document keeps the earlier choices.
            if (Doc != null)
            {
                int docHash = doc.GetHashCode();
                if (m_docHash != docHash)
                {
                    StartLevelWD = null;
                    StopLevelWD = null;
                    StartLevelDD = null;
                    StopLevelDD = null;
                    OpeningsFamily_WD_straightWall = null;
                    OpeningsFamily_WD_curvedWall = null;
                    OpeningsFamilySymbol_WD_straightWall = null;
                    OpeningsFamilySymbol_WD_curvedWall = null;
                    OpeningsFamily_DD = null;
                    OpeningsFamilySymbol_DD = null;
                }
            }
            Doc = doc;
            // Recorded after the comparison, so the next call compares against this document.
            m_docHash = doc.GetHashCode();

            try
            {
                // Default names are read only while the straight-wall family is unset. When that
                // family is kept, the curved and DD default names stay null too, and those groups
                // fall back to the first family in their lists.
                if (OpeningsFamily_WD_straightWall == null)
                {
                    XDocument a = XDocument.Load(Path.Combine(AddinDirectory, "openingData_" + Language.Name + ".xml"));
                    // For each group, three archName spellings are accepted and the first match
                    // supplies defaultObjName. First() throws when nothing matches, and the catch
                    // below then returns false.
                    baudkOpeningFamilyName = a.Descendants("ArchObject")
                       .Where(item => item.Attribute("archName").Value == "HLS-Bauteile_WD_straightWall" || item.Attribute("archName").Value == "Mechanical Equipment_WD_straightWall" || item.Attribute("archName").Value == "Equipement de génie climatique_WD_straightWall")
                       .Select(item => item.Attribute("defaultObjName").Value).First();
                    baudkCurvedOpeningFamilyName = a.Descendants("ArchObject")
                       .Where(item => item.Attribute("archName").Value == "HLS-Bauteile_WD_curvedWall" || item.Attribute("archName").Value == "Mechanical Equipment_WD_curvedWall" || item.Attribute("archName").Value == "Equipement de génie climatique_WD_curvedWall")
                       .Select(item => item.Attribute("defaultObjName").Value).First();
                    domOpeningFamilyName = a.Descendants("ArchObject")
                       .Where(item => item.Attribute("archName").Value == "HLS-Bauteile_DD" || item.Attribute("archName").Value == "Mechanical Equipment_DD" || item.Attribute("archName").Value == "Equipement de génie climatique_DD")
                       .Select(item => item.Attribute("defaultObjName").Value).First();
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return false;
            }

            // The XML is loaded again here because this block is independent of the one above and
            // may run on its own.
            if (FamilyParameters == null)
            {
                try
                {
                    XDocument a = XDocument.Load(Path.Combine(AddinDirectory, "openingData_" + Language.Name + ".xml"));
                    FamilyParameters = new Dictionary<string, List<Tuple<string, string>>>();
                    // Each child of a ParameterSet element is one group. A repeated GroupName
                    // keeps the pairs of the first occurrence and ignores the later ones.
                    foreach (var xn in a.Descendants("ParameterSet").Nodes())
                    {
                        var groupName = (xn as XElement).Attribute("GroupName").Value.ToString();
                        if (!FamilyParameters.ContainsKey(groupName))
                        {
                            FamilyParameters.Add(groupName, new List<Tuple<string, string>>());
                            foreach (var ap in (xn as XElement).Descendants("ParameterList").Nodes())
                            {
                                var KeyName = (ap as XElement).Attribute("ParameterKey").Value.ToString();
                                var ValueName = (ap as XElement).Attribute("ParameterValue").Value.ToString();
                                FamilyParameters[groupName].Add(new Tuple<string, string>(KeyName, ValueName));
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                    Trace.Indent();
                    Trace.WriteLine(ex.StackTrace);
                    Trace.Unindent();
                    Trace.Flush();
                    return false;
                }
            }

            try
            {
                using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                {
                    // Sorted highest elevation first. The query is deferred, so each Count and
                    // ElementAt below re-runs it. With no levels, ElementAt(-1) throws and the
                    // method returns false.
                    IEnumerable<Level> collection = collector.OfClass(typeof(Level)).Cast<Level>().OrderByDescending(l => l.Elevation);
                    // An empty name falls back to the lowest level as start and the second lowest
                    // as stop. A model with a single level uses that level as both.
                    if (StartLevelNameWD == null || StartLevelNameWD == String.Empty)
                        StartLevelNameWD = collection.ElementAt(collection.Count() - 1).Name;
                    if (StopLevelNameWD == null || StopLevelNameWD == String.Empty)
                        StopLevelNameWD = collection.ElementAt(Math.Max(collection.Count() - 2, 0)).Name;

                    if (StartLevelNameDD == null || StartLevelNameDD == String.Empty)
                        StartLevelNameDD = collection.ElementAt(collection.Count() - 1).Name;
                    if (StopLevelNameDD == null || StopLevelNameDD == String.Empty)
                        StopLevelNameDD = collection.ElementAt(Math.Max(collection.Count() - 2, 0)).Name;

                    // Rebuilt in place with one entry per level, highest first, so the level list
                    // is always in elevation order.
                    ValueList.Clear();

                    foreach (Level l in collection)
                    {
                        ListItem item = new ListItem(l.Name.ToString(), l.Id);
                        // If two levels share a name, the later (lower) one in the loop is the one
                        // selected.
                        if (item.Name == StartLevelNameWD)
                            StartLevelWD = item;
                        if (item.Name == StopLevelNameWD)
                            StopLevelWD = item;

                        if (item.Name == StartLevelNameDD)
                            StartLevelDD = item;
                        if (item.Name == StopLevelNameDD)
                            StopLevelDD = item;

                        ValueList.Add(item);
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return false;
            }

            try
            {
                using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                {
                    // Only families whose category is Mechanical Equipment are considered as
                    // opening families.
                    IEnumerable<Element> oFamilies = collector.OfClass(typeof(Family)).Where(x => ((Family)x).FamilyCategory.Id.IntegerValue == (int)BuiltInCategory.OST_MechanicalEquipment);

                    // New instances replace the old tables, unlike the Choose methods, which clear
                    // in place. References to the previous tables keep the old contents.
                    OpeningsFamilies_WD_straightWall = new Hashtable();
                    OpeningsFamilies_WD_curvedWall = new Hashtable();
                    OpeningsFamilyNames_WD_straightWall = new List<string>();
                    OpeningsFamilyNames_WD_curvedWall = new List<string>();

                    OpeningsFamilies_DD = new Hashtable();
                    OpeningsFamilies_DD = new Hashtable();
                    OpeningsFamilyNames_DD = new List<string>();

                    if (oFamilies.Any())
                    {
                        foreach (Family f in oFamilies)
                        {
                            // " WD" is tested first, so a name containing both " WD" and " DD"
                            // goes to a WD group. Within WD, "_RuWand_" marks curved-wall
                            // families. Names with none of these markers are ignored.
                            if (f.Name.Contains(" WD"))
                            {
                                if (f.Name.Contains("_RuWand_"))
                                {
                                    // A repeated family name makes Add throw, which ends in the
                                    // catch below with all selections cleared.
                                    OpeningsFamilies_WD_curvedWall.Add(f.Name.ToString(), f);
                                    OpeningsFamilyNames_WD_curvedWall.Add(f.Name.ToString());
                                }
                                else
                                {
                                    OpeningsFamilies_WD_straightWall.Add(f.Name.ToString(), f);
                                    OpeningsFamilyNames_WD_straightWall.Add(f.Name.ToString());
                                }
                            }
                            else if (f.Name.Contains(" DD") || f.Name.Contains(" DS"))
                            {
                                OpeningsFamilies_DD.Add(f.Name.ToString(), f);
                                OpeningsFamilyNames_DD.Add(f.Name.ToString());
                            }
                        }
                    }

                    // A group with no families keeps whatever family and type it had, and its type
                    // tables are not rebuilt.
                    if (OpeningsFamilies_WD_straightWall.Count > 0)
                    {
                        if (OpeningsFamily_WD_straightWall == null)
                        {
                            // The null check comes first because a Hashtable indexer throws on a
                            // null key. For a missing key it returns null, which selects the first
                            // family in the list.
                            if (baudkOpeningFamilyName != null && OpeningsFamilies_WD_straightWall[baudkOpeningFamilyName] != null)
                                OpeningsFamily_WD_straightWall = OpeningsFamilies_WD_straightWall[baudkOpeningFamilyName] as Family;
                            else
                                OpeningsFamily_WD_straightWall = OpeningsFamilies_WD_straightWall[OpeningsFamilyNames_WD_straightWall.First()] as Family;
                        }

                        // The type table is rebuilt even when the family was kept from an earlier
                        // call, so it matches the current document.
                        FamilySymbolFilter filter = new FamilySymbolFilter(OpeningsFamily_WD_straightWall.Id);
                        using (FilteredElementCollector famsyback = new FilteredElementCollector(doc))
                        {
                            famsyback.WherePasses(filter);
                            OpeningsFamilySymbols_WD_straightWall = new Hashtable();
                            OpeningsFamilySymbolNames_WD_straightWall = new List<string>();

                            foreach (FamilySymbol fs in famsyback)
                            {
                                OpeningsFamilySymbols_WD_straightWall.Add(fs.Name.ToString(), fs);
                                OpeningsFamilySymbolNames_WD_straightWall.Add(fs.Name.ToString());
                            }

                            // An earlier type choice is kept. Otherwise the first type the
                            // collector returns becomes the default.
                            if (OpeningsFamilySymbol_WD_straightWall == null)
                                OpeningsFamilySymbol_WD_straightWall = famsyback.FirstElement() as FamilySymbol;
                        }
                    }

                    // Same defaulting as the straight-wall block, using the curved-wall default
                    // name and tables.
                    if (OpeningsFamilies_WD_curvedWall.Count > 0)
                    {
                        if (OpeningsFamily_WD_curvedWall == null)
                        {
                            if (baudkCurvedOpeningFamilyName != null && OpeningsFamilies_WD_curvedWall[baudkCurvedOpeningFamilyName] != null)
                                OpeningsFamily_WD_curvedWall = OpeningsFamilies_WD_curvedWall[baudkCurvedOpeningFamilyName] as Family;
                            else
                                OpeningsFamily_WD_curvedWall = OpeningsFamilies_WD_curvedWall[OpeningsFamilyNames_WD_curvedWall.First()] as Family;
                        }

                        FamilySymbolFilter filter = new FamilySymbolFilter(OpeningsFamily_WD_curvedWall.Id);
                        using (FilteredElementCollector famsyback = new FilteredElementCollector(doc))
                        {
                            famsyback.WherePasses(filter);
                            OpeningsFamilySymbols_WD_curvedWall = new Hashtable();
                            OpeningsFamilySymbolNames_WD_curvedWall = new List<string>();

                            foreach (FamilySymbol fs in famsyback)
                            {
                                OpeningsFamilySymbols_WD_curvedWall.Add(fs.Name.ToString(), fs);
                                OpeningsFamilySymbolNames_WD_curvedWall.Add(fs.Name.ToString());
                            }

                            if (OpeningsFamilySymbol_WD_curvedWall == null)
                                OpeningsFamilySymbol_WD_curvedWall = famsyback.FirstElement() as FamilySymbol;
                        }
                    }

                    // Same defaulting for the DD group, using the DD default name from the XML.
                    if (OpeningsFamilies_DD.Count > 0)
                    {
                        if (OpeningsFamily_DD == null)
                        {
                            if (domOpeningFamilyName != null && OpeningsFamilies_DD[domOpeningFamilyName] != null)
                                OpeningsFamily_DD = OpeningsFamilies_DD[domOpeningFamilyName] as Family;
                            else
                                OpeningsFamily_DD = OpeningsFamilies_DD[OpeningsFamilyNames_DD.First()] as Family;
                        }

                        FamilySymbolFilter filter = new FamilySymbolFilter(OpeningsFamily_DD.Id);
                        using (FilteredElementCollector famsyback = new FilteredElementCollector(doc))
                        {
                            famsyback.WherePasses(filter);
                            OpeningsFamilySymbols_DD = new Hashtable();
                            OpeningsFamilySymbolNames_DD = new List<string>();

                            foreach (FamilySymbol fs in famsyback)
                            {
                                OpeningsFamilySymbols_DD.Add(fs.Name.ToString(), fs);
                                OpeningsFamilySymbolNames_DD.Add(fs.Name.ToString());
                            }

                            if (OpeningsFamilySymbol_DD == null)
                                OpeningsFamilySymbol_DD = famsyback.FirstElement() as FamilySymbol;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                // Clearing the selections makes the next successful call choose defaults from
                // scratch instead of keeping values that may be half set.
                OpeningsFamily_WD_straightWall = null;
                OpeningsFamily_WD_curvedWall = null;
                OpeningsFamilySymbol_WD_straightWall = null;
                OpeningsFamilySymbol_WD_curvedWall = null;
                OpeningsFamily_DD = null;
                OpeningsFamilySymbol_DD = null;
                return false;
            }

            try
            {
                XDocument a = XDocument.Load(Path.Combine(AddinDirectory, "openingData_" + Language.Name + ".xml"));
                // Both lists only grow. Because the lookups return the first qualifying step, a
                // repeated run of the same values leaves their results unchanged.
                FillOpeningStepsList(a, "heightSteps", ref m_openingsHeightSteps);
                FillOpeningStepsList(a, "widthSteps", ref m_openingsWidthSteps);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return false;
            }

            return true;
        }

        /// <summary>
        /// Parses every child of the named XML elements as millimetres and appends each value in
        /// feet to the list, in XML order. The list is not cleared first.
        /// </summary>
        private static void FillOpeningStepsList(XDocument xmlDoc, string name, ref List<double> list)
        {
            log.Debug("Start logging fillOpeningStepsList");
            IEnumerable<XNode> nodes = xmlDoc.Descendants(name).Nodes();

            // The decimal separator is fixed to ".", so "152.4" reads as 152.4 in any UI culture
            // and becomes 152.4 / 304.8 = 0.5 ft.
            System.Globalization.NumberFormatInfo invC = new System.Globalization.NumberFormatInfo()
            {
                NumberDecimalSeparator = "."
            };

            foreach (XNode xn in nodes)
            {
                // converts the step value from mm into feet required by revit
                double step = double.Parse((xn as XElement).Value, invC) / 304.8;
                list.Add(step);
            }
        }

        /// <summary>
        /// Returns the first step that lies within 0.01 ft (about 3 mm) of the height or above it.
        /// If no step qualifies, the height itself is returned. With ascending steps of 100, 150
        /// and 200 mm (0.328, 0.492 and 0.656 ft), a height of 0.4 skips 0.328 and returns 0.492.
        /// </summary>
        public static double getOpeningHeightStep(double height)
        {
            log.Debug("Start logging getOpeningHeightStep");
            foreach (double step in m_openingsHeightSteps)
            {
                // The tolerance also accepts a step slightly below the height. For example, a
                // height of 0.495 returns 0.492, because the difference of 0.003 is under 0.01, so
                // the matching offset is -0.0015.
                if (Math.Abs(step - height) < 0.01 || step > height)
                    return step;
            }
            return height;
        }

        public static double GetOpeningHeightOffset(double height)
        {
            log.Debug("Start logging getOpeningHeightOffset");
            // This returns half the gap between the step that getOpeningHeightStep chooses and the
            // real height, so the enlarged opening stays centred. For example, (0.492 - 0.4) / 2 =
            // 0.046 ft. If none fits, that step is the height itself and the offset is 0.
            return (getOpeningHeightStep(height) - height) / 2;
        }

        /// <summary>
        /// Applies the same first-match rule and 0.01 ft tolerance to the width steps. A width of 0
        /// returns the first step, or 0 if the list is empty.
        /// </summary>
        public static double GetOpeningWidthStep(double width)
        {
            log.Debug("Start logging getOpeningWidthStep");
            foreach (double step in m_openingsWidthSteps)
            {
                if (Math.Abs(step - width) < 0.01 || step > width)
                    return step;
            }
            return width;
        }

        public static double GetOpeningWidthOffset(double width)
        {
            log.Debug("Start logging getOpeningWidthOffset");
            // Half of the widening to the step that GetOpeningWidthStep chooses, so the opening
            // grows equally on both sides. If the width exceeds every step, the offset is 0.
            return (GetOpeningWidthStep(width) - width) / 2;
        }

        public static string[] get_hashData()
        {
                return null;
        }

        #region Classes

        /// <summary>
        /// Holds one PathList entry from the XML: the template folder, the default object name, and
        /// the template file names listed under NamesList.
        /// </summary>
        private class ArchFamiliesObject
        {
            public string TemplatePath { get; private set; }
            public string DefaultName { get; private set; }
            public List<string> TemplateNames { get; private set; }
            public ArchFamiliesObject(string templatePath, string defaultName)
            {
                TemplatePath = templatePath;
                DefaultName = defaultName;
                TemplateNames = new List<string>();
            }
            /// <summary>
            /// Appends without checking for duplicates and returns true in every case.
            /// </summary>
            public bool addName(string name)
            {
                TemplateNames.Add(name);
                return true;
            }
        }

        #endregion
        public static void decrementTrials()
        {

        }

        private static void WriteXmlFile(string filename)
        {
            log.Debug("Start logging WriteXmlFile");
        }

        #region HELPERS

        /// <summary>
        /// Keeps the low 16 bits of the exception's HRESULT and compares them with 32 and 33. For
        /// example, 0x80070020 masks to 0x20, which is 32, so the result is true.
        /// </summary>
        private static bool IsFileLocked(IOException exception)
        {
            log.Debug("Start logging IsFileLocked");
            int errorCode = Marshal.GetHRForException(exception) & ((1 << 16) - 1);
            return errorCode == 32 || errorCode == 33;
        }

        public static bool get_encryptedValue()
        {
                return false;
        }

        #endregion
        /// <summary> Method loads needed family files</summary>
        public static void LoadWallandFamilies(Document doc)
        {
            // Reads the PathList section of the XML and, for each listed template, loads the
            // family into doc unless a family of the same category and name already exists. Each
            // load runs in its own transaction, so one failure rolls back only that family.
            log.Debug("Start logging loadWallandFamilies");
            // The XML is loaded outside the try block, so a missing or unreadable file is passed
            // on to the caller.
            IEnumerable<XNode> nodes = XDocument.Load(Path.Combine(AddinDirectory, "openingData_" + Language.Name + ".xml")).Descendants("PathList").Nodes();

            Dictionary<string, ArchFamiliesObject> objectList = new Dictionary<string, ArchFamiliesObject>();

            try
            {
                foreach (XNode xn in nodes)
                {
                    IEnumerable<XNode> futureNodes = (xn as XElement).Descendants("NamesList").Nodes();
                    // Key is Name of kind GROUP-Name (WD_) combined with Type
                    string key = (xn as XElement).Attribute("archName").Value.ToString();
                    // Path setting
                    string path = (xn as XElement).Attribute("templatePath").Value.ToString();
                    // Entries without defaultObjName are not registered, and the check at 614 then
                    // drops their NamesList names as well.
                    XAttribute attr = (xn as XElement).Attribute("defaultObjName");
                    if (attr != null)
                    {
                        string defaultName = attr.Value.ToString();
                        // A repeated archName makes Dictionary.Add throw ArgumentException. The
                        // catch below handles only IOException, so that exception leaves the
                        // method.
                        objectList.Add(key, new ArchFamiliesObject(path, defaultName));
                    }
                    foreach (XNode futureN in futureNodes)
                    {
                        if (objectList.ContainsKey(key))
                            objectList[key].addName((futureN as XElement).Value.ToString());
                    }
                }
            }
            catch (IOException ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }

            // One Transaction object is reused. It is started and committed once per family that
            // needs loading.
            using (Transaction trans = new Transaction(doc))
            {
                string fNam;

                // A single collector of all families is queried again for each template name.
                FilteredElementCollector c = new FilteredElementCollector(doc).OfClass(typeof(Family));

                foreach (KeyValuePair<string, ArchFamiliesObject> kvp in objectList)
                {
                    foreach (string templateN in kvp.Value.TemplateNames)
                    {
                        // The category is the text before the first underscore, for example
                        // "Mechanical Equipment_WD_straightWall" gives "Mechanical Equipment". A
                        // key without an underscore makes Substring throw.
                        string sub = kvp.Key.Substring(0, kvp.Key.IndexOf('_'));

                        // Every ".prb" is removed, so "X.prb" is compared against families named
                        // "X".
                        fNam = templateN.Replace(".prb", "");
                        if (c.Where(f => ((f as Family).FamilyCategory.Name == sub) && f.Name == fNam).Count() == 0)
                        {
                            // The template path and file name are joined directly, so templatePath
                            // needs its own trailing separator.
                            string w = Path.Combine(AddinDirectory, kvp.Value.TemplatePath + templateN);
                            Family family;

                            string tempFp = w;
                            try
                            {
                                // A .prb template is renamed to .rfa and LoadFamily receives the
                                // new path. The original path stays in tempFp so the rename can be
                                // reversed in the finally block.
                                if (System.IO.Path.GetExtension(tempFp) == ".prb" && File.Exists(tempFp))
                                {
                                    w = tempFp.Replace(".prb", ".rfa");
                                    File.Move(tempFp, w);
                                }

                                trans.Start("Load family");
                                // The boolean LoadFamily returns is not checked, and the
                                // transaction is committed either way.
                                doc.LoadFamily(w, out family);
                                trans.Commit();
                            }
                            catch (Exception ex)
                            {
                                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                                Trace.Indent();
                                Trace.WriteLine(ex.StackTrace);
                                Trace.Unindent();
                                Trace.Flush();
                                // HasStarted guards against failures that occur before Start, such
                                // as a failed File.Move, when there is no transaction to roll
                                // back.
                                if (trans.HasStarted())
                                {
                                    trans.RollBack();
                                }
                            }
                            finally
                            {
                                // Runs whether or not the load succeeded. If the renamed .rfa
                                // exists, it is moved back to its .prb name. If the .prb was never
                                // found, w still equals tempFp and nothing is moved.
                                if (System.IO.Path.GetExtension(tempFp) == ".prb" && File.Exists(w))
                                    File.Move(w, tempFp);
                            }
                        }
                    }
                }
            }
        }

        /// <summary> Sets the text of the status bar of the given main window</summary>
        public static void SetStatusText(IntPtr mainWindow, string text)
        {
            // Only direct children of mainWindow are searched, and the first window of the
            // standard status bar class is used. Nothing happens if none is found.
            IntPtr statusBarPtr = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);

            if (statusBarPtr != IntPtr.Zero)
            {
                SetWindowText(statusBarPtr, text);
            }
        }

        #region Member variables & properties
        /// <summary>
        /// Location of the assembly that contains App; its folder is where the XML files and
        /// templates are looked up.
        /// </summary>
        private static readonly string AddInPath = typeof(App).Assembly.Location;
        private static readonly string AddinDirectory = System.IO.Path.GetDirectoryName(AddInPath);
        #endregion

        /// <summary>
        /// Size steps in feet, in XML order, appended by ObtainData through FillOpeningStepsList.
        /// </summary>
        private static List<double> m_openingsHeightSteps = new List<double>();
        private static List<double> m_openingsWidthSteps = new List<double>();

        /// <summary> Enumeration type of different Openings</summary>
        public enum OpeningType
        {
            /// <summary>
            /// Revit Opening
            /// </summary>
            RevitOpening, 
            /// <summary>
            /// Hls Opening
            /// </summary>
            HlsOpening
        };
        /// <summary> Stores opening type for OpeningByPoint form</summary>
        public static OpeningType OpeningSelectionType { get; set; } = OpeningType.RevitOpening;
        /// <summary>
        /// Opening height
        /// </summary>
        public static double OpeningHeight = 0;
        public static int OpeningCommonType { get; set; } = (int)ApplicationMode.Magic;

        /// <summary>
        /// One entry per level of the current document, highest first. ObtainData clears and
        /// refills it in place.
        /// </summary>
        public static List<ListItem> ValueList = new List<ListItem>();

        /// <summary> Gets opening family hashtable </summary>
        public static Hashtable OpeningsFamilies_WD_straightWall { get; set; } = new Hashtable();
        /// <summary> Gets opening family hashtable </summary>
        public static Hashtable OpeningsFamilies_WD_curvedWall { get; set; } = new Hashtable();
        /// <summary> Gets opening family hashtable </summary>
        public static Hashtable OpeningsFamilies_DD { get; set; } = new Hashtable();

        /// <summary> Gets opening family symbol hashtable</summary>
        public static Hashtable OpeningsFamilySymbols_WD_straightWall { get; set; } = new Hashtable();
        /// <summary> Gets opening family symbol hashtable</summary>
        public static Hashtable OpeningsFamilySymbols_WD_curvedWall { get; set; } = new Hashtable();
        /// <summary> Gets opening family symbol hashtable</summary>
        public static Hashtable OpeningsFamilySymbols_DD { get; set; } = new Hashtable();

        /// <summary> The Family Symbol Names which can be used for the Opening for Ui</summary>
        public static List<string> OpeningsFamilySymbolNames_WD_straightWall { get; set; } = new List<string>();
        /// <summary> The Family Symbol Names which can be used for the Opening for Ui</summary>
        public static List<string> OpeningsFamilySymbolNames_WD_curvedWall { get; set; } = new List<string>();
        /// <summary> The Family Symbol Names which can be used for the Opening for Ui</summary>
        public static List<string> OpeningsFamilySymbolNames_DD { get; set; } = new List<string>();



    }
}
