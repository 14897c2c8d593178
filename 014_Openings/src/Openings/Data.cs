/*
 * Holds the add-in's shared state as static members: the active Revit document, the chosen start
 * and stop levels, and the opening families and types, grouped as straight-wall WD, curved-wall WD
 * and DD. ObtainData fills this state from the document and from openingData.xml next to the
 * add-in assembly. It keeps earlier choices while the same document is passed and clears them when
 * a different one arrives. The Choose methods let a caller switch family and type by name, and a
 * family must be chosen before its type, because the type tables are filled by the family choice.
 * Step lists read from the XML round opening sizes to a stock size, and LoadWallandFamilies loads
 * any listed template family the model lacks, temporarily renaming its .prb file to .rfa.
 */
using System;
using System.Collections;
using System.Globalization;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System.Diagnostics;
using System.IO;
using System.Collections.Generic;
using System.Security.Cryptography;
using log4net;
using System.Reflection;
using System.Xml.Linq;
using System.Runtime.InteropServices;

// ReSharper disable once CheckNamespace
namespace Openings
{
    /// <summary>
    /// Every member is static, so all callers share one set of selections, and values persist
    /// between command runs for as long as the class stays loaded.
    /// </summary>
    public class Data
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(Data));

        /// <summary>
        /// Length of one foot in metres; the step conversion below uses the matching figure of
        /// 304.8 millimetres per foot.
        /// </summary>
        private const double METERS_IN_FEET = 0.3048;

        /// <summary>
        /// The numeric values are explicit: RevitOpening is 0 and HlsOpening is 1.
        /// OpeningSelectionType starts at RevitOpening.
        /// </summary>
        public enum OpeningType
        {
            RevitOpening = 0,
            HlsOpening = 1
        };

        /// <summary>
        /// One entry of the XML PathList: the folder the template files sit in, the default family
        /// name, and the template file names listed under NamesList.
        /// </summary>
        public class ArchFamiliesObject
        {
            public string TemplatePath { get; private set; }
            public string DefaultName { get; private set; }
            /// <summary>
            /// Names keep their .prb extension; ObtainData appends .prb to family names and
            /// LoadWallandFamilies strips it, so both compare against these entries as stored.
            /// </summary>
            public List<string> TemplateNames { get; private set; }

            public ArchFamiliesObject(string templatePath, string defaultName)
            {
                TemplatePath = templatePath;
                DefaultName = defaultName;
                TemplateNames = new List<string>();
            }

            /// <summary>
            /// Appends without checking for duplicates and always returns true.
            /// </summary>
            public bool AddName(string name)
            {
                TemplateNames.Add(name);
                return true;
            }
        }

        /// <summary>
        /// Location of the assembly that holds App; openingData.xml and the template paths are
        /// resolved against its folder.
        /// </summary>
        private static readonly string AddInPath = typeof(App).Assembly.Location;
        private static readonly string AddinDirectory = Path.GetDirectoryName(AddInPath);

        /// <summary>
        /// Hash of the document seen by the last ObtainData call, compared with the next call's
        /// document to decide whether selections are reset.
        /// </summary>
        private static int m_docHash;

        /// <summary>
        /// Set by ObtainData to the document it last read; while it is still null, the first call
        /// skips the reset check.
        /// </summary>
        public static Document Doc { get; set; }
        public static CultureInfo Language { get; set; }
        public static bool CurvedWall { get; set; }
        public static bool LinkedWalls { get; set; }
        public static bool Between2Levels { get; set; }
        public static bool LevelAndHeight { get; set; }
        public static bool GroundPlanWall { get; set; }
        public static int GroundPlanSelectionType { get; set; }
        public static bool LinkedDirectShapes { get; set; }

        public static string StartLevelNameWD { get; set; }
        public static string StopLevelNameWD { get; set; }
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

        public static Family OpeningsFamily_WD_straightWall { get; set; }

        public static Family OpeningsFamily_WD_curvedWall { get; set; }


        /// <summary>
        /// Keyed by family name with the Family as value; ObtainData replaces these tables with new
        /// instances on each pass through its family stage, and the Choose methods read them.
        /// </summary>
        public static Hashtable OpeningsFamilies_WD_straightWall { get; set; } = new Hashtable();
        public static Hashtable OpeningsFamilies_WD_curvedWall { get; set; } = new Hashtable();
        public static Hashtable OpeningsFamilies_DD { get; set; } = new Hashtable();

        /// <summary>
        /// Family names in the order the collector returned them; the first one is the fallback
        /// default when the XML default name is not among the model's families.
        /// </summary>
        public static List<string> OpeningsFamilyNames_WD_straightWall { get; set; }
        public static List<string> OpeningsFamilyNames_WD_curvedWall { get; set; }
        public static bool WD_round { get; set; }

        /// <summary>
        /// Switches the straight-wall WD family and rebuilds its type table and name list from the
        /// family's own document, leaving the chosen type unchanged, so a type should be picked
        /// afterwards with ChooseOpeningFamilySymbol_WD_straightWall. An unknown name changes
        /// nothing; a null name makes Hashtable.ContainsKey throw ArgumentNullException.
        /// </summary>
        public static void ChooseOpeningFamily_WD_straightWall(string familyName)
        {
            if (OpeningsFamilies_WD_straightWall != null)
            {
                if (OpeningsFamilies_WD_straightWall.ContainsKey(familyName))
                {
                    OpeningsFamily_WD_straightWall = OpeningsFamilies_WD_straightWall[familyName] as Family;

                    FamilySymbolFilter familySymbolFilter = new FamilySymbolFilter(OpeningsFamily_WD_straightWall.Id);
                    using (FilteredElementCollector familySymbols = new FilteredElementCollector(OpeningsFamily_WD_straightWall.Document))
                    {
                        familySymbols.WherePasses(familySymbolFilter);

                        // The existing table and list are cleared in place rather than replaced,
                        // so anything holding a reference to them sees the new contents.
                        if (OpeningsFamilySymbols_WD_straightWall == null)
                            OpeningsFamilySymbols_WD_straightWall = new Hashtable();
                        else
                            OpeningsFamilySymbols_WD_straightWall.Clear();

                        if (OpeningsFamilySymbolNames_WD_straightWall == null)
                            OpeningsFamilySymbolNames_WD_straightWall = new List<string>();
                        else
                            OpeningsFamilySymbolNames_WD_straightWall.Clear();

                        // Types are keyed by name for lookup, while the name list keeps collector
                        // order.
                        foreach (FamilySymbol symbol in familySymbols)
                        {
                            OpeningsFamilySymbols_WD_straightWall.Add(symbol.Name.ToString(), symbol);
                            OpeningsFamilySymbolNames_WD_straightWall.Add(symbol.Name.ToString());
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same steps as the straight-wall version, applied to the curved-wall tables.
        /// </summary>
        public static void ChooseOpeningFamily_WD_curvedWall(string familyName)
        {
            if (OpeningsFamilies_WD_curvedWall != null)
            {
                if (OpeningsFamilies_WD_curvedWall.ContainsKey(familyName))
                {
                    OpeningsFamily_WD_curvedWall = OpeningsFamilies_WD_curvedWall[familyName] as Family;

                    FamilySymbolFilter familySymbolFilter = new FamilySymbolFilter(OpeningsFamily_WD_curvedWall.Id);
                    using (FilteredElementCollector familySymbols = new FilteredElementCollector(OpeningsFamily_WD_curvedWall.Document))
                    {
                        familySymbols.WherePasses(familySymbolFilter);

                        if (OpeningsFamilySymbols_WD_curvedWall == null)
                            OpeningsFamilySymbols_WD_curvedWall = new Hashtable();
                        else
                            OpeningsFamilySymbols_WD_curvedWall.Clear();

                        if (OpeningsFamilySymbolNames_WD_curvedWall == null)
                            OpeningsFamilySymbolNames_WD_curvedWall = new List<string>();
                        else
                            OpeningsFamilySymbolNames_WD_curvedWall.Clear();

                        foreach (FamilySymbol symbol in familySymbols)
                        {
                            OpeningsFamilySymbols_WD_curvedWall.Add(symbol.Name.ToString(), symbol);
                            OpeningsFamilySymbolNames_WD_curvedWall.Add(symbol.Name.ToString());
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Filled by the family choice in ObtainData or by a ChooseOpeningFamily method; the
        /// ChooseOpeningFamilySymbol methods only look names up here.
        /// </summary>
        public static Hashtable OpeningsFamilySymbols_WD_straightWall { get; set; } = new Hashtable();
        public static Hashtable OpeningsFamilySymbols_WD_curvedWall { get; set; } = new Hashtable();
        public static FamilySymbol OpeningsFamilySymbol_WD_straightWall { get; set; }

        public static FamilySymbol OpeningsFamilySymbol_WD_curvedWall { get; set; }

        /// <summary>
        /// Sets the straight-wall type only when the name exists in the table built for the current
        /// family; otherwise the previous type stays selected.
        /// </summary>
        public static void ChooseOpeningFamilySymbol_WD_straightWall(string familySymbolName)
        {
            if (OpeningsFamilySymbols_WD_straightWall != null)
            {
                if (OpeningsFamilySymbols_WD_straightWall.ContainsKey(familySymbolName))
                {
                    OpeningsFamilySymbol_WD_straightWall = OpeningsFamilySymbols_WD_straightWall[familySymbolName] as FamilySymbol;
                }
            }
        }

        /// <summary>
        /// Same lookup as the straight-wall version, against the curved-wall type table.
        /// </summary>
        public static void ChooseOpeningFamilySymbol_WD_curvedWall(string familySymbolName)
        {
            if (OpeningsFamilySymbols_WD_curvedWall != null)
            {
                if (OpeningsFamilySymbols_WD_curvedWall.ContainsKey(familySymbolName))
                {
                    OpeningsFamilySymbol_WD_curvedWall = OpeningsFamilySymbols_WD_curvedWall[familySymbolName] as FamilySymbol;
                }
            }
        }

        /// <summary>
        /// Stock opening sizes in feet, in the order they appear in the XML, filled by
        /// FillOpeningStepsList and searched by the step methods below.
        /// </summary>
        private static List<double> m_openingsHeightSteps = new List<double>();
        private static List<double> m_openingsWidthSteps = new List<double>();

        public static Family OpeningsFamily_DD { get; set; }
        public static List<string> OpeningsFamilyNames_DD { get; set; }
        public static bool DD_round { get; set; }

        /// <summary>
        /// DD counterpart of the WD family choice: picks the family from OpeningsFamilies_DD and
        /// refills the DD type table and name list in place, leaving OpeningsFamilySymbol_DD as it
        /// was.
        /// </summary>
        public static void ChooseOpeningFamily_DD(string familyName)
        {
            if (OpeningsFamilies_DD != null)
            {
                if (OpeningsFamilies_DD.ContainsKey(familyName))
                {
                    OpeningsFamily_DD = OpeningsFamilies_DD[familyName] as Family;

                    FamilySymbolFilter familySymbolFilter = new FamilySymbolFilter(OpeningsFamily_DD.Id);
                    using (FilteredElementCollector familySymbols = new FilteredElementCollector(OpeningsFamily_DD.Document))
                    {
                        familySymbols.WherePasses(familySymbolFilter);

                        if (OpeningsFamilySymbols_DD == null)
                            OpeningsFamilySymbols_DD = new Hashtable();
                        else
                            OpeningsFamilySymbols_DD.Clear();

                        if (OpeningsFamilySymbolNames_DD == null)
                            OpeningsFamilySymbolNames_DD = new List<string>();
                        else
                            OpeningsFamilySymbolNames_DD.Clear();

                        foreach (FamilySymbol symbol in familySymbols)
                        {
                            OpeningsFamilySymbols_DD.Add(symbol.Name.ToString(), symbol);
                            OpeningsFamilySymbolNames_DD.Add(symbol.Name.ToString());
                        }
                    }
                }
            }
        }

        public static Hashtable OpeningsFamilySymbols_DD { get; set; } = new Hashtable();
        public static FamilySymbol OpeningsFamilySymbol_DD { get; set; }

        /// <summary>
        /// Sets the DD type only if the name is in the table of the current DD family; an unknown
        /// name leaves the prior type selected.
        /// </summary>
        public static void ChooseOpeningFamilySymbol_DD(string familySymbolName)
        {
            log.Debug("Start logging ChooseOpeningFamilySymbol");

            if (OpeningsFamilySymbols_DD != null)
            {
                if (OpeningsFamilySymbols_DD.ContainsKey(familySymbolName))
                {
                    OpeningsFamilySymbol_DD = OpeningsFamilySymbols_DD[familySymbolName] as FamilySymbol;
                }
            }
        }

        /// <summary>
        /// ObtainData swaps these for new lists, while the Choose methods clear and refill the
        /// current ones.
        /// </summary>
        public static List<string> OpeningsFamilySymbolNames_WD_straightWall { get; set; } = new List<string>();
        public static List<string> OpeningsFamilySymbolNames_WD_curvedWall { get; set; } = new List<string>();
        public static List<string> OpeningsFamilySymbolNames_DD { get; set; } = new List<string>();

        public static double OpeningOffsetX_WD { get; set; }
        public static double OpeningOffsetY_WD { get; set; }
        public static double OpeningOffsetX_DD { get; set; }
        public static double OpeningOffsetY_DD { get; set; }

        public static OpeningType OpeningSelectionType { get; set; } = OpeningType.RevitOpening;
        public static int OpeningCommonType { get; set; } = 1;

        public static DisplayUnitType Unit { get; set; }
        public static double OpeningHeight = 0.0;
        /// <summary>
        /// Level items for the current document, highest elevation first; ObtainData clears and
        /// refills this same list on each call that reaches its level stage.
        /// </summary>
        public static List<ListItem> ValueList = new List<ListItem>();

        public static bool FirstStart { get; set; }
        public static bool Autoupdate { get; set; }
        /// <summary>
        /// Maps a group name to key and value pairs from the XML ParameterSet. It is loaded by the
        /// first ObtainData call that reaches it and then reused for every later document.
        /// </summary>
        public static Dictionary<string, List<Tuple<string, string>>> FamilyParameters { get; private set; }

        /// <summary>
        /// Reads the document of the active UI document, so a document must be active when this
        /// overload is used.
        /// </summary>
        public static bool ObtainData(ExternalCommandData commandData)
        {
            return ObtainData(commandData.Application.ActiveUIDocument.Document);
        }

        /// <summary>
        /// After a reset check, five guarded stages run in order: default family names, family
        /// parameters, levels, families and types, and step lists. Each stage catches its own
        /// exceptions, writes them to Trace and returns false. A failure therefore skips all later
        /// stages and leaves the results of earlier ones in place, and true means every stage
        /// finished.
        /// </summary>
        public static bool ObtainData(Document doc)
        {
            string wdStraightWallDefaultFamilyName = null;
            string wdCurvedWallDefaultFamilyName = null;
            string ddDefaultFamilyName = null;

            log.Debug("Start logging ObtainData");

            //Check if form opened with new document
            if (Doc != null)
            {
                // A hash that differs from the previous call's counts as a different document, so
                // level and family selections from the old document are dropped; the family tables
                // are rebuilt below either way.
                int hash = doc.GetHashCode();
                if (m_docHash != hash)
                {
                    StartLevelWD = null;
                    StopLevelWD = null;
                    StartLevelDD = null;
                    StopLevelDD = null;
                    StartLevelNameWD = null;
                    StopLevelNameWD = null;
                    StartLevelNameDD = null;
                    StopLevelNameDD = null;
                    OpeningsFamily_WD_straightWall = null;
                    OpeningsFamily_WD_curvedWall = null;
                    OpeningsFamilySymbol_WD_straightWall = null;
                    OpeningsFamilySymbol_WD_curvedWall = null;
                    OpeningsFamily_DD = null;
                    OpeningsFamilySymbol_DD = null;
                }
            }
            // Stored after the check so the next call compares against this document.
            Doc = doc;
            m_docHash = Doc.GetHashCode();

            // получение имени выбираемой начально в комбо-боксах категории семейства "Проем стены", "Проем дальнего вида" 
            try
            {
                // Default names are read only while no straight-wall family is chosen. Otherwise
                // all three locals stay null, and any group still without a chosen family falls
                // back to its first family name below.
                if (OpeningsFamily_WD_straightWall == null)
                {
                    XDocument xmlD = XDocument.Load(Path.Combine(AddinDirectory, "openingData.xml"));
                    // Each query takes the first ArchObject whose archName is one of the three
                    // keys. First throws when none matches, and a missing archName or
                    // defaultObjName attribute makes Value throw; either ends ObtainData with
                    // false.
                    wdStraightWallDefaultFamilyName = (from item in xmlD.Descendants("ArchObject")
                                                       where (item.Attribute("archName").Value == "HLS-Bauteile_WD_straightWall" ||
                                                              item.Attribute("archName").Value == "Mechanical Equipment_WD_straightWall" ||
                                                              item.Attribute("archName").Value == "Equipement de génie climatique_WD_straightWall")
                                                       select item.Attribute("defaultObjName").Value).First();
                    wdCurvedWallDefaultFamilyName = (from item in xmlD.Descendants("ArchObject")
                                                     where (item.Attribute("archName").Value == "HLS-Bauteile_WD_curvedWall" ||
                                                            item.Attribute("archName").Value == "Mechanical Equipment_WD_curvedWall" ||
                                                            item.Attribute("archName").Value == "Equipement de génie climatique_WD_curvedWall")
                                                     select item.Attribute("defaultObjName").Value).First();
                    ddDefaultFamilyName = (from item in xmlD.Descendants("ArchObject")
                                           where (item.Attribute("archName").Value == "HLS-Bauteile_DD" ||
                                                  item.Attribute("archName").Value == "Mechanical Equipment_DD" ||
                                                  item.Attribute("archName").Value == "Equipement de génie climatique_DD")
                                           select item.Attribute("defaultObjName").Value).First();
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return false;
            }

            // получение параметров семейства
            try
            {
                // Runs only while FamilyParameters is null, so the parameter sets are read from
                // the XML at most once while the class is loaded.
                if (FamilyParameters == null)
                {
                    XDocument xml = XDocument.Load(Path.Combine(AddinDirectory, "openingData.xml"));

                    FamilyParameters = new Dictionary<string, List<Tuple<string, string>>>();

                    // Each child node of a ParameterSet is treated as a group element; a
                    // non-element child such as an XML comment casts to null and throws, which
                    // ends ObtainData with false.
                    foreach (XNode archObj in from item in xml.Descendants("ParameterSet").Nodes() select item)
                    {
                        string groupName = (archObj as XElement).Attribute("GroupName").Value.ToString();
                        // When a GroupName repeats, the first group wins and the later group's
                        // parameters are skipped entirely.
                        if (!FamilyParameters.ContainsKey(groupName))
                        {
                            FamilyParameters.Add(groupName, new List<Tuple<string, string>>());

                            // Pairs keep XML order, and a key repeated within one group is kept
                            // twice, because the group holds a list rather than a dictionary.
                            foreach (XNode pSet in from item in (archObj as XElement).Descendants("ParameterList").Nodes() select item)
                            {
                                string parameterKey = (pSet as XElement).Attribute("ParameterKey").Value.ToString();
                                string parameterValue = (pSet as XElement).Attribute("ParameterValue").Value.ToString();
                                FamilyParameters[groupName].Add(new Tuple<string, string>(parameterKey, parameterValue));
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return false;
            }


            // Получение текущего уровня
            try
            {
                // With no levels at all, Count() - 1 is -1 and ElementAt throws, so ObtainData
                // returns false before families are read.
                using (FilteredElementCollector fec = new FilteredElementCollector(doc))
                {
                    // Levels are ordered highest first, so the last element is the lowest level
                    // and the one before it is the second lowest. A model with a single level
                    // uses that level as both start and stop.
                    IEnumerable<Level> levels = fec.OfClass(typeof(Level)).Cast<Level>().OrderByDescending(l => l.Elevation);

                    // Names are filled only when empty, so a chosen level name survives calls on
                    // the same document; a document change nulled them above.
                    if (StartLevelNameWD == null || StartLevelNameWD == string.Empty)
                        StartLevelNameWD = levels.ElementAt(levels.Count() - 1).Name;

                    // For three levels at elevations 6, 3 and 0, the ordered indexes are 0, 1 and
                    // 2, so the start gets index 2 (elevation 0) and the stop gets index 1
                    // (elevation 3).
                    if (StopLevelNameWD == null || StopLevelNameWD == string.Empty)
                        StopLevelNameWD = levels.ElementAt(Math.Max(levels.Count() - 2, 0)).Name;

                    if (StartLevelNameDD == null || StartLevelNameDD == string.Empty)
                        StartLevelNameDD = levels.ElementAt(levels.Count() - 1).Name;

                    if (StopLevelNameDD == null || StopLevelNameDD == string.Empty)
                        StopLevelNameDD = levels.ElementAt(Math.Max(levels.Count() - 2, 0)).Name;

                    ValueList.Clear();
                    foreach (Level level in levels)
                    {
                        ListItem _v = new ListItem(level.Name.ToString(), level.Id);
                        // Items are created anew on each call and matched by name; if a stored
                        // name matches no level, the corresponding item keeps its earlier value.
                        if (_v.Name == StartLevelNameWD) StartLevelWD = _v;
                        if (_v.Name == StopLevelNameWD) StopLevelWD = _v;
                        if (_v.Name == StartLevelNameDD) StartLevelDD = _v;
                        if (_v.Name == StopLevelNameDD) StopLevelDD = _v;
                        ValueList.Add(_v);
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return false;
            }


            try
            {
                using (FilteredElementCollector fec = new FilteredElementCollector(doc))
                {
                    // Only families in the category with this built-in id are candidates; families
                    // of any other category are never grouped.
                    IEnumerable<Element> openingFamilies = fec.OfClass(typeof(Family)).Where(x => (x as Family).FamilyCategory.Id.IntegerValue == -2001140); // OST_MechanicalEquipment

                    // Tables are replaced with new instances here, so references to the old ones
                    // keep the old contents.
                    OpeningsFamilies_WD_straightWall = new Hashtable();
                    OpeningsFamilies_WD_curvedWall = new Hashtable();
                    OpeningsFamilyNames_WD_straightWall = new List<string>();
                    OpeningsFamilyNames_WD_curvedWall = new List<string>();

                    OpeningsFamilies_DD = new Hashtable();
                    OpeningsFamilies_DD = new Hashtable();
                    OpeningsFamilyNames_DD = new List<string>();

                    // The XML is read again here; a missing file throws inside this stage and
                    // clears every family and type selection in the catch below.
                    Dictionary<string, ArchFamiliesObject> archFamilies = LoadXmlFamilies();

                    if (openingFamilies.Any())
                    {
                        foreach (Family openingFamily in openingFamilies)
                        {
                            // Families in the model are matched to a group by their name plus
                            // ".prb", because the XML lists template file names with that
                            // extension. The HLS-Bauteile keys, or their English or French
                            // counterparts, are read here, so those three entries must exist in
                            // the XML or the indexer throws and every selection is reset in the catch.
                            string prb = openingFamily.Name + ".prb";

                            // Checks run straight wall, then curved wall, then DD, so a file
                            // listed in several groups lands only in the first matching one, and a
                            // family listed in none is ignored.
                            if (GetArchFamilies(archFamilies, "_WD_straightWall").TemplateNames.Contains(prb))
                            {
                                OpeningsFamilies_WD_straightWall.Add(openingFamily.Name.ToString(), openingFamily);
                                OpeningsFamilyNames_WD_straightWall.Add(openingFamily.Name.ToString());
                            }
                            else if (GetArchFamilies(archFamilies, "_WD_curvedWall").TemplateNames.Contains(prb))
                            {
                                OpeningsFamilies_WD_curvedWall.Add(openingFamily.Name.ToString(), openingFamily);
                                OpeningsFamilyNames_WD_curvedWall.Add(openingFamily.Name.ToString());
                            }
                            else if (GetArchFamilies(archFamilies, "_DD").TemplateNames.Contains(prb))
                            {
                                OpeningsFamilies_DD.Add(openingFamily.Name.ToString(), openingFamily);
                                OpeningsFamilyNames_DD.Add(openingFamily.Name.ToString());
                            }
                        }
                    }

                    // A group with no matching families is skipped entirely, leaving its chosen
                    // family and type as they were, which after a document change means null.
                    if (OpeningsFamilies_WD_straightWall.Count > 0)
                    {
                        if (OpeningsFamily_WD_straightWall == null)
                        {
                            // The Hashtable indexer returns null for a missing key instead of
                            // throwing, so this test also covers a default name that is absent
                            // from the model.
                            if ((wdStraightWallDefaultFamilyName != null) && (OpeningsFamilies_WD_straightWall[wdStraightWallDefaultFamilyName] != null))
                            {
                                OpeningsFamily_WD_straightWall = OpeningsFamilies_WD_straightWall[wdStraightWallDefaultFamilyName] as Family;
                            }
                            else
                            {
                                // Falls back to the first name in collector order; the Count check
                                // above guarantees the list is not empty.
                                OpeningsFamily_WD_straightWall = OpeningsFamilies_WD_straightWall[OpeningsFamilyNames_WD_straightWall.First()] as Family;
                            }
                        }

                        // Types are collected from doc itself, whereas the Choose methods use the
                        // family's own document.
                        FamilySymbolFilter familySymbolFilter_WD_straightWall = new FamilySymbolFilter(OpeningsFamily_WD_straightWall.Id);
                        using (FilteredElementCollector familySymbols = new FilteredElementCollector(doc))
                        {
                            familySymbols.WherePasses(familySymbolFilter_WD_straightWall);

                            OpeningsFamilySymbols_WD_straightWall = new Hashtable();
                            OpeningsFamilySymbolNames_WD_straightWall = new List<string>();

                            foreach (FamilySymbol symbol in familySymbols)
                            {
                                OpeningsFamilySymbols_WD_straightWall.Add(symbol.Name.ToString(), symbol);
                                OpeningsFamilySymbolNames_WD_straightWall.Add(symbol.Name.ToString());
                            }

                            // A type kept from an earlier call on the same document stays
                            // selected; otherwise the first collected type is taken, or null if
                            // the family has none.
                            if (OpeningsFamilySymbol_WD_straightWall == null)
                                OpeningsFamilySymbol_WD_straightWall = familySymbols.FirstElement() as FamilySymbol;
                        }
                    }

                    // The curved-wall and DD blocks repeat the straight-wall steps, each with its
                    // own default name, tables and selections.
                    if (OpeningsFamilies_WD_curvedWall.Count > 0)
                    {
                        if (OpeningsFamily_WD_curvedWall == null)
                        {
                            if ((wdCurvedWallDefaultFamilyName != null) && (OpeningsFamilies_WD_curvedWall[wdCurvedWallDefaultFamilyName] != null))
                            {
                                OpeningsFamily_WD_curvedWall = OpeningsFamilies_WD_curvedWall[wdCurvedWallDefaultFamilyName] as Family;
                            }
                            else
                            {
                                OpeningsFamily_WD_curvedWall = OpeningsFamilies_WD_curvedWall[OpeningsFamilyNames_WD_curvedWall.First()] as Family;
                            }
                        }

                        FamilySymbolFilter familySymbolFilter_WD_curvedWall = new FamilySymbolFilter(OpeningsFamily_WD_curvedWall.Id);
                        using (FilteredElementCollector familySymbols = new FilteredElementCollector(doc))
                        {
                            familySymbols.WherePasses(familySymbolFilter_WD_curvedWall);

                            OpeningsFamilySymbols_WD_curvedWall = new Hashtable();
                            OpeningsFamilySymbolNames_WD_curvedWall = new List<string>();

                            foreach (FamilySymbol symbol in familySymbols)
                            {
                                OpeningsFamilySymbols_WD_curvedWall.Add(symbol.Name.ToString(), symbol);
                                OpeningsFamilySymbolNames_WD_curvedWall.Add(symbol.Name.ToString());
                            }

                            if (OpeningsFamilySymbol_WD_curvedWall == null)
                                OpeningsFamilySymbol_WD_curvedWall = familySymbols.FirstElement() as FamilySymbol;
                        }
                    }

                    if (OpeningsFamilies_DD.Count > 0)
                    {
                        if (OpeningsFamily_DD == null)
                        {
                            if ((ddDefaultFamilyName != null) && (OpeningsFamilies_DD[ddDefaultFamilyName] != null))
                            {
                                OpeningsFamily_DD = OpeningsFamilies_DD[ddDefaultFamilyName] as Family;
                            }
                            else
                            {
                                OpeningsFamily_DD = OpeningsFamilies_DD[OpeningsFamilyNames_DD.First()] as Family;
                            }
                        }

                        FamilySymbolFilter familySymbolFilter_DD = new FamilySymbolFilter(OpeningsFamily_DD.Id);
                        using (FilteredElementCollector familySymbols = new FilteredElementCollector(doc))
                        {
                            familySymbols.WherePasses(familySymbolFilter_DD);

                            OpeningsFamilySymbols_DD = new Hashtable();
                            OpeningsFamilySymbolNames_DD = new List<string>();

                            foreach (FamilySymbol symbol in familySymbols)
                            {
                                OpeningsFamilySymbols_DD.Add(symbol.Name.ToString(), symbol);
                                OpeningsFamilySymbolNames_DD.Add(symbol.Name.ToString());
                            }

                            if (OpeningsFamilySymbol_DD == null)
                                OpeningsFamilySymbol_DD = familySymbols.FirstElement() as FamilySymbol;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                // A failure anywhere in the family stage clears every chosen family and type, so
                // no partly rebuilt selection remains.
                OpeningsFamily_WD_straightWall = null;
                OpeningsFamily_WD_curvedWall = null;
                OpeningsFamilySymbol_WD_straightWall = null;
                OpeningsFamilySymbol_WD_curvedWall = null;
                OpeningsFamily_DD = null;
                OpeningsFamilySymbol_DD = null;
                return false;
            }


            // Steps are loaded last; they use nothing from the earlier stages and are read only by
            // the size methods.
            try
            {
                XDocument xmlD2 = XDocument.Load(Path.Combine(AddinDirectory, "openingData.xml"));
                // Height steps come from the children of heightSteps elements and width steps from
                // the children of widthSteps elements, each appended to its list.
                FillOpeningStepsList(xmlD2, "heightSteps", ref m_openingsHeightSteps);
                FillOpeningStepsList(xmlD2, "widthSteps", ref m_openingsWidthSteps);
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns the group for the first prefix whose key exists; for the suffix _DD it tries
        /// HLS-Bauteile_DD, then Mechanical Equipment_DD, then the third prefix.
        /// </summary>
        private static ArchFamiliesObject GetArchFamilies(Dictionary<string, ArchFamiliesObject> archFamilies, string suffix)
        {
            foreach (string prefix in new[] { "HLS-Bauteile", "Mechanical Equipment", "Equipement de génie climatique" })
            {
                if (archFamilies.TryGetValue(prefix + suffix, out ArchFamiliesObject obj))
                    return obj;
            }
            // Reached only when none of the three keys exists, so this indexer throws
            // KeyNotFoundException, which the family stage in ObtainData catches.
            return archFamilies["HLS-Bauteile" + suffix];
        }

        /// <summary>
        /// Every child node of every element with the given name is parsed as a length in
        /// millimetres and added to the list in feet.
        /// </summary>
        private static void FillOpeningStepsList(XDocument xmlDoc, string name, ref List<double> list)
        {
            log.Debug("Start logging fillOpeningStepsList");

            IEnumerable<XNode> stepList = from item in xmlDoc.Descendants(name).Nodes() select item;

            // A fixed dot separator makes parsing independent of the current culture, so 12.5
            // reads as twelve and a half even where the comma is the decimal mark.
            var numberFormatInfo = new NumberFormatInfo
            {
                NumberDecimalSeparator = "."
            };

            foreach (XNode stepListElement in stepList)
            {
                // Dividing by 304.8 turns millimetres into feet: 200 becomes about 0.656, and
                // 304.8 becomes exactly 1. A non-numeric value throws FormatException, which
                // ObtainData catches.
                double currentStep = Double.Parse((stepListElement as XElement).Value, numberFormatInfo) / 304.8;
                list.Add(currentStep);
            }
        }


        /// <summary>
        /// Walks the steps in list order and returns the first that lies within 0.01 of the height
        /// or is larger. This yields the smallest fitting step only when the XML lists steps in
        /// ascending order, and a height above every step is returned unchanged.
        /// </summary>
        public static double getOpeningHeightStep(double height)
        {
            log.Debug("Start logging getOpeningHeightStep");

            foreach (double heightStep in m_openingsHeightSteps)
            {
                // The tolerance is 0.01 feet, about 3 mm. With steps of 150 and 200 mm, a height
                // of 160 mm passes 150 (smaller and 0.033 ft away) and returns 200. A height of
                // 151 mm is 0.0033 ft from 150 and returns 150, which gives a slightly negative
                // offset.
                if (Math.Abs(heightStep - height) < 0.01 || heightStep > height)
                {
                    return heightStep;
                }
            }
            return height;
        }

        /// <summary>
        /// This takes the step that getOpeningHeightStep chooses. For example, a
        /// height of 150 mm against a 200 mm step gives an offset of 25 mm on each side. It returns
        /// 0 when nothing fits.
        /// </summary>
        public static double GetOpeningHeightOffset(double height)
        {
            log.Debug("Start logging getOpeningHeightOffset");

            return (getOpeningHeightStep(height) - height) / 2;
        }

        /// <summary>
        /// Same search as the height step, over the width list and with the same 0.01 foot
        /// tolerance.
        /// </summary>
        public static double GetOpeningWidthStep(double width)
        {
            log.Debug("Start logging getOpeningWidthStep");

            foreach (double widthStep in m_openingsWidthSteps)
            {
                if (Math.Abs(widthStep - width) < 0.01 || widthStep > width)
                {
                    return widthStep;
                }
            }
            return width;
        }

        /// <summary>
        /// Returns half of the gap between the width and the first step that is not smaller than
        /// it, so the rounded opening stays centred. The step is the one GetOpeningWidthStep chooses,
        /// so a width slightly over a step keeps that step.
        /// </summary>
        public static double GetOpeningWidthOffset(double width)
        {
            log.Debug("Start logging getOpeningWidthOffset");

            return (GetOpeningWidthStep(width) - width) / 2;
        }

        /// <summary>
        /// Always returns null.
        /// </summary>
        public static string[] get_hashData()
        {
            return null;
        }

        /// <summary>
        /// Reduces the exception's HRESULT to its low 16 bits and compares them with two codes.
        /// </summary>
        private static bool IsFileLocked(IOException exception)
        {
            log.Debug("Start logging IsFileLocked");

            // The mask (1 << 16) - 1 equals 0xFFFF; for example, an HRESULT of 0x80070020 leaves
            // 0x20, which is 32.
            int errorCode = Marshal.GetHRForException(exception) & ((1 << 16) - 1);
            return errorCode == 32 || errorCode == 33;
        }

        /// <summary>
        /// Always returns false.
        /// </summary>
        public static bool get_encryptedValue()
        {
            return false;
        }

        /// <summary>
        /// Has an empty body, so calling it has no effect.
        /// </summary>
        public static void decrementTrials()
        {
        }

        /// <summary>
        /// Only writes a debug log entry.
        /// </summary>
        private static void WriteXmlFile(string filename)
        {
            log.Debug("Start logging WriteXmlFile");
        }

        /// <summary>
        /// For each XML group and each template file it lists, loads the file through LoadFamily
        /// when no family in the model has both the group's category name and the file's name
        /// without .prb.
        /// </summary>
        public static void LoadWallandFamilies(Document doc)
        {
            log.Debug("Start logging loadWallandFamilies");

            Dictionary<string, ArchFamiliesObject> archFamilies = LoadXmlFamilies();

            using (Transaction t = new Transaction(doc))
            {
                FilteredElementCollector collector = new FilteredElementCollector(doc)
                    .OfClass(typeof(Family));

                foreach (KeyValuePair<string, ArchFamiliesObject> pair in archFamilies)
                {
                    foreach (string fileName in pair.Value.TemplateNames)
                    {
                        // The category name is the key up to its first underscore: Mechanical
                        // Equipment_WD_curvedWall gives Mechanical Equipment, and a template file
                        // A.prb matches family A. A key with no underscore makes IndexOf return
                        // -1, and Substring then throws.
                        int countInstancesOfFamilyByName = collector.Cast<Family>()
                            .Where(f => f.FamilyCategory.Name == pair.Key.Substring(0, pair.Key.IndexOf('_')) &&
                                        f.Name == fileName.Replace(".prb", ""))
                            .Count();

                        if (countInstancesOfFamilyByName == 0)
                        {
                            // TemplatePath is joined to the file name by plain concatenation, so
                            // it must end with a directory separator for the combined path to be
                            // right.
                            string path = Path.Combine(AddinDirectory, pair.Value.TemplatePath + fileName);
                            LoadFamily(doc, path);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Builds a map from group name to ArchFamiliesObject out of the children of PathList
        /// elements, attaching each NamesList child's value as a template file name.
        /// </summary>
        public static Dictionary<string, ArchFamiliesObject> LoadXmlFamilies()
        {
            log.Debug("Start logging loadWallandFamilies");

            // The load sits outside the try, so a missing or unreadable file propagates to the
            // caller.
            XDocument xml = XDocument.Load(Path.Combine(AddinDirectory, "openingData.xml"));
            // Child nodes are cast to XElement; a non-element child such as a comment becomes null
            // and throws NullReferenceException, which the IOException handler does not catch.
            IEnumerable<XNode> archObjects = from item in xml.Descendants("PathList").Nodes() select item;

            Dictionary<string, ArchFamiliesObject> result = new Dictionary<string, ArchFamiliesObject>();

            try
            {
                foreach (XNode archObj in archObjects)
                {
                    IEnumerable<XNode> templates = from item in (archObj as XElement).Descendants("NamesList").Nodes() select item;
                    string archName = (archObj as XElement).Attribute("archName").Value.ToString();
                    string templatePath = (archObj as XElement).Attribute("templatePath").Value.ToString();
                    XAttribute defaultObjName = (archObj as XElement).Attribute("defaultObjName");
                    // An entry is added to the result only when it carries defaultObjName; the
                    // NamesList children of an entry without it are skipped. A repeated archName
                    // makes Add throw, which the IOException handler does not catch.
                    if (defaultObjName != null)
                    {
                        string defaultName = defaultObjName.Value.ToString();
                        result.Add(archName, new ArchFamiliesObject(templatePath, defaultName));
                    }
                    foreach (XNode temp in templates)
                    {
                        if (result.ContainsKey(archName))
                            result[archName].AddName((temp as XElement).Value.ToString());
                    }

                }
            }
            catch (IOException ex)
            {
                // Only an IOException is logged here; the method then returns whatever entries
                // were added before it.
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }

            return result;
        }

        /// <summary>
        /// Loads a family file into doc in its own committed transaction and returns the result of
        /// Document.LoadFamily; any exception is written to Trace and yields false. A .prb file is
        /// renamed to .rfa for the load and renamed back afterwards.
        /// </summary>
        public static bool LoadFamily(Document doc, string fileName)
        {
            string tmpPath = fileName;
            bool result = false;

            try
            {
                // A file A.prb is moved to A.rfa in the same folder; a path with another
                // extension, or a .prb that does not exist, is passed to Revit unchanged.
                if (Path.GetExtension(tmpPath) == ".prb" && File.Exists(tmpPath))
                {
                    fileName = tmpPath.Replace(".prb", ".rfa");
                    File.Move(tmpPath, fileName);
                }

                // The transaction is started and committed here, so this method cannot run while
                // another transaction on doc is open.
                using (Transaction trans = new Transaction(doc))
                {
                    trans.Start("load family");

                    // Only the boolean result of Document.LoadFamily is kept as the return value.
                    result = doc.LoadFamily(fileName, out Family toBeLoadedFamily);
                    trans.Commit();
                }

            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
            finally
            {
                // Runs even when loading throws, so the template gets its .prb name back whenever
                // the renamed .rfa file exists.
                if (Path.GetExtension(tmpPath) == ".prb" && File.Exists(fileName))
                {
                    File.Move(fileName, tmpPath);
                }
            }
            return result;
        }
    }
}
