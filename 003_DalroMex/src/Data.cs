/*
 * Holds the add-in's shared static selection state for a Revit document: levels, wall material,
 * door and window families with their types, heights and wall flags. This state is filled from
 * three sources: the document itself, the magicWallData.xml file beside the add-in assembly, and a
 * database row. ObtainData reads default names from the XML, lists the levels by elevation, and
 * rebuilds the material, door and window tables, picking defaults where the current choice is
 * missing or invalid. SyncWithDatabase first runs loadWallandFamilies, which copies a default wall
 * type and loads family files from template folders into the document, then applies the saved row
 * for the project's stored GUID through the Choose* methods. A family must be chosen before its
 * type, because choosing a family rebuilds the type table that the type lookup reads. Errors
 * caught inside the Obtain* try blocks are logged and turned into a false result.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using VelvaTro;
using DalroMex.Properties;

namespace DalroMex
{
    /// <summary>
    /// Every member is static, so the selections and cached tables are shared by all callers in the
    /// process until a method clears and refills them.
    /// </summary>
    public class Data
    {
        /// <summary>
        /// 0.3048 is the length of one foot in metres.
        /// </summary>
        const double METERS_IN_FEET = 0.3048;


        // change window text

        [System.Runtime.InteropServices.DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto, SetLastError = true)]
        static extern int SetWindowText(IntPtr hWnd, string lpString);
        /// <summary>
        /// With a null window name, FindWindowEx matches a child window by class name alone.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);

        /// <summary>
        /// The logger is named after the declaring type, so entries from every method here share
        /// one logger.
        /// </summary>
        private static readonly log4net.ILog log
            = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// The XML data file is read from the directory of the assembly that contains App.
        /// </summary>
        private static readonly string AddInPath = typeof(App).Assembly.Location;
        private static readonly string AddinDirectory = Path.GetDirectoryName(AddInPath);


        //read from db
        public static string DoorsFamilyName { get; set; }
        public static Autodesk.Revit.DB.FamilySymbol DoorsFamilySymbol { get; set; }
        public static Autodesk.Revit.DB.FamilySymbol WindowsFamilySymbol { get; set; }
        public static Autodesk.Revit.DB.Document Doc { get; set; }
        public static System.Globalization.CultureInfo Language { get; set; }
        /// <summary>
        /// When empty, ObtainData fills this with the lowest level's name; SyncWithDatabase
        /// overwrites it with the stored value.
        /// </summary>
        public static String StartLevelName { get; set; }
        /// <summary>
        /// When empty, ObtainData fills this with the second-lowest level's name.
        /// </summary>
        public static String StopLevelName { get; set; }

        /// <summary>
        /// Set to the LevelList entry whose name equals StartLevelName; if no level matches, the
        /// previous value stays.
        /// </summary>
        public static LevelListItem StartLevel { get; set; }
        public static LevelListItem StopLevel { get; set; }
        /// <summary>
        /// Preferred material name; ObtainMaterials uses it only when Material is null or no longer
        /// valid.
        /// </summary>
        public static string MaterialName { get; set; }
        /// <summary>
        /// Maps material name to Material, holding only names that appear both in the XML list and
        /// in the document. ObtainMaterials clears and refills it on each call.
        /// </summary>
        private static System.Collections.Hashtable Materials { get; set; } = new System.Collections.Hashtable();
        public static Autodesk.Revit.DB.Material Material { get; set; }


        // get current materials
        public static void ChooseMaterial(Autodesk.Revit.DB.Document doc, String materialName)
        {
            //create as hashtable
            if (Materials.Count == 0) { ObtainMaterials(doc); }
            // A name not in the table falls back to the first key the Hashtable enumerates, which
            // is not insertion order. If the table is still empty after loading, First throws
            // InvalidOperationException. The table is reused while non-empty, even if doc differs
            // from the document it was built from.
            if (!Materials.ContainsKey(materialName)) { materialName = Materials.Keys.Cast<string>().First(); }
            // The "as" cast yields null rather than throwing if the stored value is not a
            // Material.
            Material = Materials[materialName] as Autodesk.Revit.DB.Material;

        }
        /// <summary>
        /// Set by loadWallandFamilies from the InsideWallPrefix element under the XML root "data".
        /// </summary>
        public static string InsideWallPrefix { get; private set; }
        public static string OutsideWallPrefix { get; private set; }

        //get windows
        public static Hashtable WindowsFamilies { get; set; } = new Hashtable();
        /// <summary>
        /// Set from the database row in SyncWithDatabase before it is passed to ChooseWindowFamily.
        /// </summary>
        public static string WindowsFamilyName { get; set; }

        /// <summary>
        /// The selected window family; ObtainWindowFamilies sets it to null when its lookup fails.
        /// </summary>
        public static Autodesk.Revit.DB.Family WindowsFamily { get; set; }

        /// <summary>
        /// Maps type name to FamilySymbol for the currently selected window family only, kept
        /// parallel to WindowsFamilySymbolNames. Hashtable.Add throws ArgumentException on a
        /// repeated name.
        /// </summary>
        public static Hashtable WindowsFamilySymbols { get; set; } = new Hashtable();
        public static List<string> WindowsFamilySymbolNames { get; set; } = new List<string>();
        /// <summary>
        /// Selects a window family by name and rebuilds its type table. An unknown name leaves the
        /// family, the table and WindowsFamilySymbol unchanged. WindowsFamilySymbol is never
        /// reassigned here, so ChooseWindowFamilySymbol must follow.
        /// </summary>
        public static void ChooseWindowFamily(Autodesk.Revit.DB.Document doc, String familyName)
        {
            log.Debug("Start logging ChooseWindowFamily");

            // The family table is loaded lazily, without a default name, only while it is empty.
            if (WindowsFamilies.Count == 0) { ObtainWindowFamilies(doc); }
            if (WindowsFamilies.ContainsKey(familyName))
            {
                WindowsFamily = WindowsFamilies[familyName] as Autodesk.Revit.DB.Family;

                // The filter restricts the collector to the types (symbols) belonging to the
                // chosen family.
                FamilySymbolFilter fsFilter =
                        new FamilySymbolFilter(WindowsFamily.Id);

                using (FilteredElementCollector fTypeCollector = new FilteredElementCollector(doc))
                {
                    fTypeCollector.WherePasses(fsFilter);

                    // Both the table and the name list are cleared together so they stay parallel
                    // and Add does not hit names from a previous family.
                    WindowsFamilySymbols.Clear();
                    WindowsFamilySymbolNames.Clear();
                    foreach (FamilySymbol elem in fTypeCollector)
                    {
                        WindowsFamilySymbols.Add(elem.Name.ToString(), elem);
                        WindowsFamilySymbolNames.Add(elem.Name.ToString());
                    }
                }
            }

        }

        public static string WindowsFamilySymbolName { get; set; }
        /// <summary>
        /// Looks the name up only in the table built by the last family selection; an unknown name
        /// keeps the previous WindowsFamilySymbol.
        /// </summary>
        public static void ChooseWindowFamilySymbol( String familySymbolName)
        {
            if (WindowsFamilySymbols.ContainsKey(familySymbolName))
            {
                WindowsFamilySymbol = WindowsFamilySymbols[familySymbolName] as Autodesk.Revit.DB.FamilySymbol;
            }
        }

        //get Doors
        public static Hashtable DoorsFamilies { get; set; } = new Hashtable();
        /// <summary>
        /// Maps type name to FamilySymbol for the currently selected door family, parallel to
        /// DoorsFamilySymbolNames.
        /// </summary>
        public static Hashtable DoorsFamilySymbols { get; set; } = new Hashtable();
        public static Autodesk.Revit.DB.Family DoorsFamily { get; set; }
        /// <summary>
        /// Door counterpart of ChooseWindowFamily, with the same lazy loading and the same handling
        /// of unknown names.
        /// </summary>
        public static void ChooseDoorFamily(Autodesk.Revit.DB.Document doc, String familyName)
        {
            if (DoorsFamilies.Count == 0)
            {
                ObtainDoorFamilies(doc);
            }
            if (DoorsFamilies.ContainsKey(familyName))
            {
                DoorsFamily = DoorsFamilies[familyName] as Autodesk.Revit.DB.Family;

                FamilySymbolFilter fsFilter =
                        new FamilySymbolFilter(DoorsFamily.Id);

                using (FilteredElementCollector fTypeCollector = new FilteredElementCollector(doc))
                {
                    fTypeCollector.WherePasses(fsFilter);

                    // Clearing both collections first keeps them parallel and avoids duplicate-key
                    // exceptions from Hashtable.Add.
                    DoorsFamilySymbols.Clear();
                    DoorsFamilySymbolNames.Clear();
                    foreach (FamilySymbol elem in fTypeCollector)
                    {
                        DoorsFamilySymbols.Add(elem.Name.ToString(), elem);
                        DoorsFamilySymbolNames.Add(elem.Name.ToString());

                    }
                     
                }
            }

        }

        public static string DoorsFamilySymbolName { get; set; }
        /// <summary>
        /// An unknown name leaves DoorsFamilySymbol unchanged; only types of the last chosen door
        /// family can be found.
        /// </summary>
        public static void ChooseDoorFamilySymbol( String familySymbolName)
        {
            log.Debug("Start logging ChooseDoorFamilySymbol");

            if (DoorsFamilySymbols.ContainsKey(familySymbolName))
            {
                DoorsFamilySymbol = DoorsFamilySymbols[familySymbolName] as Autodesk.Revit.DB.FamilySymbol;
            }
        }


        /// <summary>
        /// Rebuilt by ObtainData in descending elevation order, so the highest level comes first.
        /// </summary>
        public static List<LevelListItem> LevelList = new List<LevelListItem>();

        /// <summary>
        /// Starts as the WallMaterials entries from the XML. ObtainMaterials then narrows it to the
        /// names that also exist as materials in the document.
        /// </summary>
        public static List<string> MaterialNames { get; set; } = new List<string>();
        public static List<string> WindowsFamilyNames { get; set; } = new List<string>();
        public static List<string> DoorsFamilyNames { get; set; } = new List<string>();
        public static List<string> DoorsFamilySymbolNames { get; set; } = new List<string>();

        public static int WallSelectionType { get; set; }
        public static int DoorSelectionType { get; set; }
        public static int WindowSelectionType { get; set; }
        public static double WallHeight { get; set; }
        public static double DoorHeight { get; set; }
        public static double DoorFloorHeight { get; set; }
        public static double WindowHeight { get; set; }
        public static double DoorHeadheight { get; set; }
        public static double WindowHeadheight { get; set; }
        public static Autodesk.Revit.DB.DisplayUnitType Unit { get; set; }

        /// <summary>
        /// Both flags default to true until a database row overrides them.
        /// </summary>
        public static bool InsideWall { get; set; } = true;
        public static bool OutsideWall { get; set; } = true;
        public static bool NoPolylines { get; set; }

        public static bool ObtainData(Autodesk.Revit.UI.ExternalCommandData commandData)
        {
            // Uses the document of the active UI document.
            Document doc = commandData.Application.ActiveUIDocument.Document;

            return ObtainData(doc);

        }
        public static bool ObtainData(Document doc)
        {

            // The default window and door names are looked up in the XML while no family is
            // chosen yet. A missing file, a missing entry or a missing attribute makes this method
            // return false. The names are passed on to the Obtain* calls below.
            string defaultWindowName = null;
            string defaultDoorName = null;
            // The XML is consulted only while a family is still unselected; otherwise both
            // defaults stay null and the Obtain* methods keep the current valid choices.
            if (WindowsFamily == null || DoorsFamily == null)
            {
                try
                {
                    XDocument xDoc = XDocument.Load(Path.Combine(AddinDirectory, "magicWallData.xml"));

                    // An ArchObject without an archName attribute makes the Where predicate throw,
                    // which is also caught below.
                    defaultWindowName = xDoc.Descendants("ArchObject").Where(item =>
                                      item.Attribute("archName").Value == "Fenster" ||
                                      item.Attribute("archName").Value == "Windows" ||
                                      item.Attribute("archName").Value == "Fenêtres")
                                      .Select(item => item.Attribute("defaultObjName").Value).First();

                    defaultDoorName = xDoc.Descendants("ArchObject").Where(item =>
                                      item.Attribute("archName").Value == "Türen" ||
                                      item.Attribute("archName").Value == "Doors" ||
                                      item.Attribute("archName").Value == "Portes")
                                      .Select(item => item.Attribute("defaultObjName").Value).First();
                }
                catch (System.Exception ex)
                {
                    log.Error("Error: ", ex);

                    return false;
                }

            }


            using (FilteredElementCollector l_Collector = new FilteredElementCollector(doc))
            {
                // OfClass narrows the same collector and returns it, so disposing l_Collector also
                // covers collector.
                FilteredElementCollector collector = l_Collector.OfClass(typeof(Autodesk.Revit.DB.Level));

                try
                {
                    // Descending order puts the lowest level last. For levels at elevations 0, 3
                    // and 6, the order is 6, 3, 0: the start default is the level at 0 and the
                    // stop default the level at 3.
                    IEnumerable<Autodesk.Revit.DB.Level> levels = collector.Cast<Level>().OrderByDescending(l => l.Elevation);

                    // Names are filled only when empty, so names restored by SyncWithDatabase
                    // survive. With a single level, Count()-2 is -1, ElementAt throws, and the
                    // method returns false.
                    if (StartLevelName == null || StartLevelName == String.Empty) { StartLevelName = levels.ElementAt(levels.Count() - 1).Name; }
                    if (StopLevelName == null || StopLevelName == String.Empty) { StopLevelName = levels.ElementAt(levels.Count() - 2).Name; }

                    // Clearing before the loop keeps repeated calls from duplicating levels.
                    LevelList.Clear();
                    foreach (Autodesk.Revit.DB.Level lvl in levels)
                    {
                        LevelListItem item = new LevelListItem(lvl.Name.ToString(), lvl.Id);
                        // Matching is by name, so with duplicate level names the last match wins.
                        if (item.Name == StartLevelName) { StartLevel = item; }
                        if (item.Name == StopLevelName) { StopLevel = item; }

                        LevelList.Add(item);
                    }

                    //get materials
                    if (!ObtainMaterials(doc)) { return false; }


                    // The tables are cleared first because the Obtain* methods add with
                    // Hashtable.Add, which throws on names already present. Doors load before
                    // windows, so a door failure returns false before the window tables are
                    // touched.
                    DoorsFamilies.Clear();
                    DoorsFamilyNames.Clear();
                    if (!ObtainDoorFamilies(doc, defaultDoorName)) { return false; }
                    WindowsFamilies.Clear();
                    WindowsFamilyNames.Clear();
                    if (!ObtainWindowFamilies(doc, defaultWindowName)) { return false; }
                }
                catch (System.Exception ex)
                {
                    log.Error("Error: ", ex);

                    return false;
                }
            }

            return true;

        }

        /// <summary>
        /// Lists every family in the window category, then keeps a current selection that is still
        /// valid and present. Otherwise it uses defaultWindowName if the table holds it, or else
        /// the first family found. With no window families it changes nothing and returns true.
        /// </summary>
        private static bool ObtainWindowFamilies(Document doc, string defaultWindowName = null)
        {
            try
            {
                IEnumerable<Element> windowFamilies;
                using (FilteredElementCollector windowFamilyCollector = new FilteredElementCollector(doc))
                {
                    // The Where query is lazy; Count and the foreach below each enumerate it
                    // again.
                    windowFamilies = windowFamilyCollector.OfClass(typeof(Family))
                                                          .Where(x => (x as Autodesk.Revit.DB.Family)
                                                          .FamilyCategory.Id.IntegerValue == (int)BuiltInCategory.OST_Windows);
                    if (windowFamilies.Count() != 0)
                    {
                        foreach (Autodesk.Revit.DB.Family family in windowFamilies)
                        {
                            WindowsFamilies.Add(family.Name.ToString(), family);
                            WindowsFamilyNames.Add(family.Name.ToString());
                        }

                        //select default window
                        if (WindowsFamily == null || !WindowsFamily.IsValidObject || !WindowsFamilyNames.Contains(WindowsFamily.Name))
                        {
                            // The Hashtable indexer returns null for a missing key, so this test
                            // needs no ContainsKey.
                            if (defaultWindowName != null && WindowsFamilies[defaultWindowName] != null)
                            {
                                WindowsFamily = WindowsFamilies[defaultWindowName] as Autodesk.Revit.DB.Family;
                            }
                            else if (WindowsFamily == null || !WindowsFamily.IsValidObject)
                                WindowsFamily = windowFamilies.First() as Autodesk.Revit.DB.Family;
                        }

                        FamilySymbolFilter fsFilter =
                            new FamilySymbolFilter(WindowsFamily.Id);

                        using (FilteredElementCollector fTypeCollector = new FilteredElementCollector(doc))
                        {
                            fTypeCollector.WherePasses(fsFilter);
                            WindowsFamilySymbols.Clear();
                            WindowsFamilySymbolNames.Clear();
                            foreach (FamilySymbol wTypeElem in fTypeCollector)
                            {
                                WindowsFamilySymbols.Add(wTypeElem.Name.ToString(), wTypeElem);
                                WindowsFamilySymbolNames.Add(wTypeElem.Name.ToString());
                            }

                            // A symbol already set is kept as it is; only a null symbol is
                            // replaced with the first type the collector returns.
                            if (WindowsFamilySymbol == null)
                                WindowsFamilySymbol = fTypeCollector.FirstElement() as Autodesk.Revit.DB.FamilySymbol;
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                log.Error("Error: ", ex);

                // Clearing both selections after a failure means the next ObtainData call treats
                // windows as unselected and reads the XML defaults again.
                WindowsFamily = null;
                WindowsFamilySymbol = null;
                return false;
            }
            return true;
        }

        /// <summary>
        /// Door counterpart of ObtainWindowFamilies, with the same selection order: a valid current
        /// family, then defaultDoorName, then the first door family.
        /// </summary>
        private static bool ObtainDoorFamilies(Document doc, string defaultDoorName = null)
        {
            try
            {
                IEnumerable<Element> doorFamilies;
                using (FilteredElementCollector doorFamilyCollector = new FilteredElementCollector(doc))
                {
                    doorFamilies = doorFamilyCollector.OfClass(typeof(Family))
                                                          .Where(x => (x as Autodesk.Revit.DB.Family)
                                                          .FamilyCategory.Id.IntegerValue == (int)BuiltInCategory.OST_Doors);

                    if (doorFamilies.Count() != 0)
                    {
                        foreach (Autodesk.Revit.DB.Family family in doorFamilies)
                        {
                            DoorsFamilies.Add(family.Name.ToString(), family);
                            DoorsFamilyNames.Add(family.Name.ToString());

                        }


                        if (DoorsFamily == null || !DoorsFamily.IsValidObject || !DoorsFamilyNames.Contains(DoorsFamily.Name))
                        {
                            // A missing key yields null from the Hashtable indexer, so an unknown
                            // default name falls through.
                            if (defaultDoorName != null && DoorsFamilies[defaultDoorName] != null)
                            {
                                DoorsFamily = DoorsFamilies[defaultDoorName] as Autodesk.Revit.DB.Family;
                            }
                            else if (DoorsFamily == null || !DoorsFamily.IsValidObject )
                                DoorsFamily = doorFamilies.First() as Autodesk.Revit.DB.Family;
                        }

                        
                        FamilySymbolFilter fsFilter =
                             new FamilySymbolFilter(DoorsFamily.Id);

                        using (FilteredElementCollector fTypeCollector = new FilteredElementCollector(doc))
                        {


                            fTypeCollector.WherePasses(fsFilter);
                            DoorsFamilySymbols.Clear();
                            DoorsFamilySymbolNames.Clear();
                            foreach (FamilySymbol dtypeElem in fTypeCollector)
                            {
                                DoorsFamilySymbols.Add(dtypeElem.Name.ToString(), dtypeElem);
                                DoorsFamilySymbolNames.Add(dtypeElem.Name.ToString());

                            }

                            // Only a null door symbol is replaced; an existing one is kept.
                            if (DoorsFamilySymbol == null) 
                                DoorsFamilySymbol = fTypeCollector.FirstElement() as Autodesk.Revit.DB.FamilySymbol;

                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                log.Error("Error: ", ex);

                // Resetting both selections makes the next ObtainData reread the XML default door
                // name.
                DoorsFamily = null;
                DoorsFamilySymbol = null;
                return false;
            }
            return true;
        }

        // The wall material names are the WallMaterials entries of magicWallData.xml.
        private static void ReadMaterialNames(XDocument xDoc)
        {
                // Takes the text of each WallMaterials element at any depth and appends it,
                // skipping names already in the list; the list is not cleared first.
                IEnumerable<XNode> matNodes = xDoc.Descendants("WallMaterials").Select(item => item);
                foreach (XNode matNode in matNodes)
                {
                    XElement matXElement = matNode as XElement;
                    if (!MaterialNames.Contains(matXElement.Value)) { MaterialNames.Add(matXElement.Value); }
                }
        }

        /// <summary>
        /// Builds Materials from the document materials whose names appear in MaterialNames, then
        /// replaces MaterialNames with those matched names. Later calls start from that narrowed
        /// list without rereading the XML.
        /// </summary>
        private static bool ObtainMaterials(Document doc)
        {
            // The XML load sits outside the try, so a missing or malformed file throws out of this
            // method instead of returning false.
            if (MaterialNames.Count == 0) { ReadMaterialNames(XDocument.Load(Path.Combine(AddinDirectory, "magicWallData.xml"))); }
            using (FilteredElementCollector w_collector = new FilteredElementCollector(doc))
            {
                FilteredElementCollector collector = w_collector.OfClass(typeof(Autodesk.Revit.DB.Material));


                try
                {


                    // Materials are indexed by name, and for duplicate names the first one
                    // collected wins.
                    IEnumerable<Autodesk.Revit.DB.Material> mats1 = collector.Cast<Autodesk.Revit.DB.Material>().Select(m => m);
                    List<Autodesk.Revit.DB.Material> mats = mats1.ToList();
                    Dictionary<string, Autodesk.Revit.DB.Material> hashMats = new Dictionary<string, Autodesk.Revit.DB.Material>();
                    foreach (Autodesk.Revit.DB.Material m in mats)
                    {
                        if (!hashMats.ContainsKey(m.Name))
                        {
                            hashMats.Add(m.Name, m);

                        }

                    }
                    Materials.Clear();
                    // With no materials in the document, Materials stays empty while MaterialNames
                    // and Material keep their previous values.
                    if (hashMats.Any())
                    {
                        foreach (string name in hashMats.Keys)
                        {
                            if (!Materials.Contains(name) && MaterialNames.Contains(name)) { Materials.Add(name, hashMats[name]); }

                        }
                        // The name list is rebuilt from the Hashtable keys, so its order follows
                        // Hashtable enumeration, not the XML order.
                        MaterialNames = Materials.Keys.Cast<string>().ToList();

                        // An existing valid Material is kept even if its name is not among the
                        // matched names.
                        if (Material == null || !Material.IsValidObject)
                        {
                            // A null or unmatched MaterialName falls back to the first document
                            // material the dictionary enumerates, which need not be on the XML
                            // list.
                            if (MaterialNames.Contains(MaterialName))
                            {
                                Material = hashMats[MaterialName] as Autodesk.Revit.DB.Material;
                            }
                            else
                                Material = hashMats.Cast<KeyValuePair<string, Autodesk.Revit.DB.Material>>().First().Value;
                        }
                    }


                }
                catch (System.Exception ex)
                {
                    log.Error("Error: ", ex);

                    // After a failure Material is null, so the next call chooses one again.
                    Material = null;
                    return false;
                }
                return true;
            }
        }

        //read from database
        public static bool SyncWithDatabase(Document doc, string configDBFilePath)
        {
            try
            {
                // Copies the wall type and loads family files first, so that the family names
                // stored in the database can be found in the document.
                loadWallandFamilies(doc);


                string projectNameParameterName = "GUID_project_identifier";
                System.Guid oldProjectName = System.Guid.Empty;
                // The project's GUID is read from storage under this parameter name and used as
                // the database key for the saved settings.
                NamedGuidStorage.Get(doc,
                                projectNameParameterName,
                                out oldProjectName,
                    true);


                DatabaseHelper dh = new DatabaseHelper(App.ConfigDBFilePath);
                IEnumerable<dynamic> parameterItems = dh.GetItemData("SELECT * FROM MagicWallParameter WHERE projectGuid = '" + oldProjectName.ToString() + "'");
                if (parameterItems != null && parameterItems.Any())
                {
                    // Only the first matching row is applied.
                    dynamic parameterItem = parameterItems.First();

                    DoorsFamilyName = parameterItem.DoorsFamilyName;


                    // Each family is chosen before its type, because choosing the family rebuilds
                    // the type table that the type lookup searches.
                    ChooseDoorFamily(doc, DoorsFamilyName);
                    DoorsFamilySymbolName = parameterItem.DoorsFamilySymbolName;
                    ChooseDoorFamilySymbol(DoorsFamilySymbolName);

                    WindowsFamilyName = parameterItem.WindowsFamilyName;
                    ChooseWindowFamily(doc, WindowsFamilyName);
                    WindowsFamilySymbolName = parameterItem.WindowsFamilySymbolName;
                    ChooseWindowFamilySymbol(WindowsFamilySymbolName);


                    // The values are assigned through dynamic binding. A column that cannot
                    // convert to the property type throws, and the catch below logs it; properties
                    // assigned before that point keep their new values.
                    DoorSelectionType = parameterItem.DoorSelectionType;
                    DoorHeight = parameterItem.DoorHeight;
                    DoorHeadheight = parameterItem.DoorHeadheight;
                    DoorFloorHeight = parameterItem.DoorFloorHeight;

                    WindowSelectionType = parameterItem.WindowSelectionType;
                    WindowHeight = parameterItem.WindowHeight;
                    WindowHeadheight = parameterItem.WindowHeadheight;

                    WallHeight = parameterItem.WallHeight;
                    WallSelectionType = parameterItem.WallSelectionType;

                    // Only the names are stored here; ObtainData resolves them to LevelListItem
                    // objects and keeps them because they are no longer empty.
                    StartLevelName = parameterItem.StartLevelName;
                    StopLevelName = parameterItem.StopLevelName;

                    // MaterialName takes effect only when ObtainMaterials finds Material null or
                    // invalid.
                    MaterialName = parameterItem.MaterialName;
                    NoPolylines = parameterItem.NoPolylines;
                    InsideWall = parameterItem.InsideWall;
                    OutsideWall = parameterItem.OutsideWall;

                }



            }
            catch (System.Exception ex)
            {
                log.Error("Error: ", ex);
            }

            // The method returns true on every path, including after a logged exception, so the
            // result does not show whether a row was applied.
            return true;
        }



        /// <summary>
        /// Logs the call and returns true on every call without reading any state.
        /// </summary>
        public static bool checkFreischaltcode()
        {
            log.Debug("Start logging checkFreischaltcode");

            return true;
        }




        private static bool IsFileLocked(IOException exception)
        {
            log.Debug("Start logging IsFileLocked");

            // Masks the HRESULT to its low 16 bits, then compares them with 32 and 33. For
            // example, any HRESULT whose low 16 bits equal 32 gives true, whatever its upper bits.
            int errorCode = System.Runtime.InteropServices.Marshal.GetHRForException(exception) & ((1 << 16) - 1);
            return errorCode == 32 || errorCode == 33;
        }

        /// <summary>
        /// Returns false on every call.
        /// </summary>
        public static bool get_encryptedValue()
        {
            return false;
        }



        /// <summary>
        /// Holds, for one non-wall PathList entry of the XML, the template folder, the default
        /// object name and the template file names; loadWallandFamilies keys these objects by
        /// archName.
        /// </summary>
        private class ArchFamiliesObject
        {
            private string m_templatePath;
            private string m_defaultName;
            private List<string> m_templateNames;
            public ArchFamiliesObject(string templatePath, string defaultName)
            {
                m_templatePath = templatePath;
                m_defaultName = defaultName;
                m_templateNames = new List<string>();

            }

            /// <summary>
            /// Appends without checking for duplicates and always reports true.
            /// </summary>
            public bool addName(string name)
            {
                m_templateNames.Add(name);

                return true;
            }


            public string templatePath
            {
                get
                {
                    return m_templatePath;
                }
            }
            public string defaultName
            {
                get
                {
                    return m_defaultName;
                }
            }

            /// <summary>
            /// Returns the live list, so callers see names added later through addName.
            /// </summary>
            public List<string> templateNames
            {
                get
                {
                    return m_templateNames;
                }

            }

        }

        /// <summary>
        /// Reads the wall and family template lists from the XML, then makes sure the document
        /// holds the default wall type and every listed family. A missing wall type is copied from
        /// a template document; a missing family file is loaded from its template folder.
        /// </summary>
        public static void loadWallandFamilies(Document doc)
        {
            log.Debug("Start logging loadWallandFamilies");

            // The file load and the prefix reads below sit outside the try, so a missing file or
            // element throws to the caller.
            XDocument xDoc = XDocument.Load(Path.Combine(AddinDirectory, "magicWallData.xml"));

            IEnumerable<XNode> pathNodes = xDoc.Descendants("PathList").Select(item => item);
            List<string> wallNames = new List<string>();
            Dictionary<string, ArchFamiliesObject> archFamilies = new Dictionary<string, ArchFamiliesObject>();
            string templatePath = null;
            string defaultWallName = null;

            InsideWallPrefix = xDoc.Element("data").Element("InsideWallPrefix").Value;
            OutsideWallPrefix = xDoc.Element("data").Element("OutsideWallPrefix").Value;

            try
            {
                // A "Wände" or "Walls" entry supplies the wall template path, the default wall
                // name and the wall file names; with several such entries the last path and
                // default win, while names accumulate.
                foreach (XNode pathNode in pathNodes)
                {
                    if ((pathNode as XElement).Attribute("archName").Value == "Wände" || (pathNode as XElement).Attribute("archName").Value == "Walls")
                    {
                        IEnumerable<XNode> nameNodes = (pathNode as XElement).Descendants("NamesList").Select(item => item);

                        templatePath = (pathNode as XElement).Attribute("templatePath").Value.ToString();
                        defaultWallName = (pathNode as XElement).Attribute("defaultObjName").Value.ToString();

                        foreach (XNode item in nameNodes)
                        {
                            wallNames.Add((item as XElement).Value.ToString());
                        }
                    }
                    else
                    {
                        IEnumerable<XNode> nameNodes = (pathNode as XElement).Descendants("NamesList").Select(item => item);

                        string archName = (pathNode as XElement).Attribute("archName").Value;
                        string archPath = (pathNode as XElement).Attribute("templatePath").Value;
                        // An entry is registered only when it has defaultObjName. Without it, the
                        // archFamilies lookup below throws KeyNotFoundException unless the same
                        // archName was registered earlier. A repeated archName with defaultObjName
                        // makes Dictionary.Add throw. Neither exception is an IOException, so
                        // neither is caught here.
                        if ((pathNode as XElement).Attribute("defaultObjName") != null)
                        {
                            string archDefault = (pathNode as XElement).Attribute("defaultObjName").Value;
                            archFamilies.Add(archName, new ArchFamiliesObject(archPath, archDefault));
                        }

                        foreach (XNode item in nameNodes)
                        {
                            archFamilies[archName].addName((item as XElement).Value);
                        }
                    }




                }
                ReadMaterialNames(xDoc);




            }
            catch (System.IO.IOException ex)
            { log.Error("Error: ", ex); }

            //if template names are in current document skip the rest

            if (wallNames.ToList().Union(archFamilies.ElementAt(0).Value.templateNames.ToList().Union(archFamilies.ElementAt(1).Value.templateNames).ToList()).Contains(doc.Title)) { return; }

            //wall
            WallType wallType = null;
            // Execution reaches this point only when the document title is not one of the wall
            // names or one of the template names of the first two archFamilies entries. Here the
            // first wall type whose name equals the default name is taken.
            using (FilteredElementCollector fec = new FilteredElementCollector(doc))
            {
                foreach (WallType type in fec.OfClass(typeof(WallType)))
                {
                    if (type.Name.Equals(defaultWallName))
                    {
                        wallType = type;
                        break;
                    }
                }

                if (wallType == null)
                {
                    // if the wall name is not in the current document, then find it in the external template
                    // open the external template document to get the wall types.
                    string docPath = Path.Combine(templatePath, wallNames.ElementAt(0));
                    // The template path is the wall folder combined with the first wall file name.
                    // If the template has no type of that name, wallType stays null and the
                    // exception it causes below is caught and shown.
                    using (FilteredElementCollector fec2 = new FilteredElementCollector(doc.Application.OpenDocumentFile(docPath)))
                    {
                        foreach (WallType type in fec2.OfClass(typeof(WallType)))
                        {
                            if (type.Name.Equals(defaultWallName))
                            {
                                wallType = type;
                                break;
                            }
                        }
                    }

                    WallType createWallType = null;
                    try
                    {
                        using (Autodesk.Revit.DB.Transaction tr = new Autodesk.Revit.DB.Transaction(doc))
                        {
                            // The duplicate and the parameter writes need an open transaction; if
                            // anything throws before Commit, the using block disposes the
                            // transaction uncommitted.
                            tr.Start("Transfer Wall Type");
                            using (FilteredElementCollector col = new FilteredElementCollector(doc))
                            {
                                foreach (WallType type in col.OfClass(typeof(WallType)))
                                {
                                    // The new type is a duplicate, named after the default, of the
                                    // first document wall type of the same Kind. If no type of
                                    // that Kind exists, createWallType stays null and the
                                    // parameter loop throws.
                                    if (type.Kind == wallType.Kind)
                                    {
                                        createWallType = type.Duplicate(defaultWallName) as WallType;
                                        break;
                                    }
                                }

                                // Transfer the parameters to the created wall type.
                                // Loop the parameters for a specific type from external, and set it into the current wall.
                                Parameter parameter = null;
                                foreach (Parameter p in createWallType.Parameters)
                                {
                                    Definition definition = p.Definition;
                                    // Only writable parameters are copied, matched by definition
                                    // on the template type. Only double, string and integer values
                                    // are copied; parameters stored as element ids keep the
                                    // duplicated type's values.
                                    if (!p.IsReadOnly)
                                    {
                                        parameter = wallType.get_Parameter(definition);
                                        if (parameter != null && parameter.StorageType != StorageType.None)
                                        {
                                            if (parameter.StorageType == StorageType.Double)
                                                p.Set(parameter.AsDouble());
                                            else if (parameter.StorageType == StorageType.String)
                                                p.Set(parameter.AsString());
                                            else if (parameter.StorageType == StorageType.Integer)
                                                p.Set(parameter.AsInteger());
                                        }
                                    }
                                }
                            }
                            tr.Commit();
                        }
                    }
                    catch (System.Exception ex)
                    {
                        System.Windows.Forms.MessageBox.Show("Error: " + ex.Source + ex.Message);
                        log.Error("Error: ", ex);
                    }
                }
            }



            // For each family category and template file name, loads the file when no family of
            // that category name and family name is present.
            using (FilteredElementCollector fec = new FilteredElementCollector(doc))
            {

                FilteredElementCollector fam = fec.OfClass(typeof(Family));

                //if families have not been loaded already in the dataset, load them from the external location.
                foreach (KeyValuePair<string, ArchFamiliesObject> item in archFamilies)
                {
                    foreach (string familyName in item.Value.templateNames)
                    {

                        // The archName key is compared with the family's category name, and only
                        // the ".prb" ending is removed from the file name before comparing.
                        if (fam.Cast<Family>().Where(f => f.FamilyCategory.Name == item.Key && f.Name == familyName.Replace(".prb", "")).Count() == 0)
                        {
                            string filePath = Path.Combine(item.Value.templatePath, familyName);
                            Family family;

                            //check if familyname has ending rfa
                            var work = filePath;


                            try
                            {
                                var ext = Path.GetExtension(work);
                                // A missing file is skipped without a message.
                                if (System.IO.File.Exists(work))
                                {
                                    // A .prb file is renamed on disk to the same path ending in
                                    // .rfa before loading. For example, Tür.prb becomes Tür.rfa.
                                    if (ext == ".prb")
                                    {
                                        filePath = work.Replace(".prb", ".rfa");
                                        System.IO.File.Move(work, filePath);
                                    }

                                    // Each family loads in its own transaction; the loaded Family
                                    // returned through the out parameter is not kept.
                                    Transaction tr = new Transaction(doc);
                                    try
                                    {
                                        tr.Start("Load family");
                                        doc.LoadFamily(filePath, out family);
                                        tr.Commit();
                                    }
                                    finally
                                    {
                                        tr?.Dispose();
                                    }

                                }


                            }
                            catch (System.Exception ex)
                            {
                                System.Windows.Forms.MessageBox.Show("Error: " + ex.Source + ex.Message);
                                log.Error("Error: ", ex);
                            }
                            finally
                            {
                                // Runs even after a failed load: a file renamed to .rfa is moved
                                // back to its .prb name. If the first rename failed, filePath does
                                // not exist and nothing is moved.
                                if (Path.GetExtension(work) == ".prb" && System.IO.File.Exists(filePath))
                                    System.IO.File.Move(filePath, work);

                            }

                        }
                    }
                }
            }







        }

        // change window text
        public static void SetStatusText(IntPtr mainWindow, string text)
        {
            // Takes the first child of mainWindow with the common-control status bar class. When
            // none is found, the handle is zero and the text is left unchanged.
            IntPtr statusBar = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);
            if (statusBar != IntPtr.Zero)
            {
                SetWindowText(statusBar, text);
            }
        }
    }
}
