/*
 * Runs as the Revit external application behind the openings tools. OnStartup chooses a UI
 * culture, empties the idReference table of the configuration database, configures log4net and
 * loads per-user registry settings into the static Data class. It then registers two dynamic
 * updaters, document and view event handlers, and the ribbon buttons. OnShutdown writes Data back
 * to the same registry key, which carries settings from one session to the next. RecalcOpening
 * resizes and moves opening instances from where a probe solid meets the channels each opening
 * lists in extensible storage.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using System.Reflection;
using System.IO;
using System.Windows.Media.Animation;
using System.Windows.Media;
using System.Windows.Media.Imaging;

using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;

using VelvaTro;
using MivaRia.Resources;
using EvroTix;
using OpeningsTransfer;

using log4net;

using MathNet.Spatial.Euclidean;
using MathNet.Spatial.Units;

using Microsoft.Win32;

using Plane = Autodesk.Revit.DB.Plane;
using Point3D = MathNet.Spatial.Euclidean.Point3D;
using Transform = Autodesk.Revit.DB.Transform;
using Vector3D = MathNet.Spatial.Euclidean.Vector3D;
using ViewDetailLevel = Autodesk.Revit.DB.ViewDetailLevel;
using SOLNENIA;

namespace MivaRia {
  /// <summary>
  /// This tool creates openings parallel to buildings constructs - like walls, floors or ceilings.
  /// </summary>
	[Transaction(TransactionMode.Manual)]
  [Regeneration(RegenerationOption.Manual)]
  [Journaling(JournalingMode.UsingCommandData)]
  public class App : IExternalApplication {
    /// <summary>
    /// Compared at startup with the "timestamp" DWORD in the registry. If that value is missing or
    /// different, the whole Openings subtree is deleted and rebuilt with defaults, and this number
    /// is written back as the new stored value.
    /// </summary>
    private const int timestamp = 20150204;
    /// <summary>
    /// Every PushButtonData uses this assembly path, so each ribbon command class is looked up by
    /// full name in this same DLL.
    /// </summary>
    private static string m_addInPath = typeof(App).Assembly.Location;
    /// <summary>
    /// Folder of the add-in DLL. SetIconImages combines the relative image paths with it to get
    /// absolute icon files.
    /// </summary>
    private static string m_buttonIconsFolder = Path.GetDirectoryName(m_addInPath);

    private static readonly ILog logger = LogManager.GetLogger(typeof(App));

    /// <summary>
    /// Stays null until assigned elsewhere. While it is null, AddSelectionChangedEvent and
    /// RemoveSelectionChangedEvent do nothing.
    /// </summary>
    public static SelectionChangedWatcher MySelectionChangedWatcher { get; set; } = null;
    public static RequestHandler MyHandler { get; set; } = null;
    public static ExternalEvent MyExEvent { get; set; } = null;
    public static Dictionary<Guid, Dictionary<int, List<OpeningIdReference>>> IdReference = new Dictionary<Guid, Dictionary<int, List<OpeningIdReference>>>();
    /// <summary>
    /// OnStartup assigns this before calling RegisterUpdater, because both updater constructors
    /// read ActiveAddInId from it. The selection-watcher idle hookup also receives it.
    /// </summary>
    public static UIControlledApplication UiControlledApplication { get; private set; } = null;
    public static string LogConfigFilePath { get; private set; }
    /// <summary>
    /// Set in OnStartup to ConfigurationData.db3 in the parent of the DLL folder. For example, a
    /// DLL in X\bin gives X\ConfigurationData.db3.
    /// </summary>
    public static string ConfigDBFilePath { get; set; }
    /// <summary>
    /// Set as the first step of OnStartup and passed to DatabaseHelper when the idReference table
    /// is cleared.
    /// </summary>
    internal static App thisApp;

    public static FamilyInstanceUpdater FamilyInstUpdater { get; set; }
    /// <summary>
    /// Created only in RegisterUpdater. UnregisterUpdater calls GetUpdaterId on it, so it must run
    /// after a successful registration.
    /// </summary>
    private static MEPCurveUpdater m_mepCurveUpdater;
    public static bool CreateAlignedOpenings { get; set; }

    /// <summary>
    /// Tolerance passed to the MathNet plane/ray intersection in RecalcOpening.
    /// </summary>
    private const double PRECISION = 1e-06;
    /// <summary>
    /// Holds the number of metres in one foot, 0.3048.
    /// </summary>
    private const double METERS_IN_FEET = 0.3048; // conversion factor
    /// <summary>
    /// Holds the number of millimetres in one foot, 304.8.
    /// </summary>
    private const double MM_IN_FEET = 304.8; // conversion factor

    /// <summary>
    /// Both parameters are built from raw integer values. The MEP updater fires when the first one
    /// changes, and RecalcOpening reads the second one to get wallHeight.
    /// </summary>
    private const BuiltInParameter UnconnectedOpeningParam = (BuiltInParameter)(-1150468);
    private const BuiltInParameter FreeHostOffsetParam = (BuiltInParameter)(-1001357);

    /// <summary>
    /// The first try block covers culture, paths, database, log4net and registry; only a failure
    /// outside their inner catches ends startup with Failed. The second try block registers
    /// updaters, events and the ribbon. Any failure there shows a message box and also returns
    /// Failed.
    /// </summary>
    public Result OnStartup(UIControlledApplication application) {
      try {
        thisApp = this;
        UiControlledApplication = application;

        ControlledApplication controlledApp = application.ControlledApplication;

        Autodesk.Revit.ApplicationServices.LanguageType lt = application.ControlledApplication.Language;
        // If LanguageCode throws, the German culture is used instead.
        try {
          Data.Language = LanguageCode(lt);
        }
        catch (Exception) {
          Data.Language = new System.Globalization.CultureInfo("de-DE");
        }
        // Resource strings such as the button captions in CreateRibbonPanel are resolved through
        // this UI culture, so it has to be set before the ribbon is built.
        Thread.CurrentThread.CurrentUICulture = Data.Language;

        string dllPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        ConfigDBFilePath = Path.Combine(Directory.GetParent(dllPath).FullName, "ConfigurationData.db3");
 
        LogConfigFilePath = Path.Combine(dllPath, "VelvaTro.log4net.xml");


        // Every start deletes all rows from idReference. A missing database or table is only
        // written to Trace and does not stop startup.
        try {
          DatabaseHelper conn = new DatabaseHelper(thisApp, ConfigDBFilePath);

          if (conn.ExecuteScalar<int>("SELECT COUNT(*) from idReference") > 0) {
            conn.Execute("DELETE FROM idReference");
          }
        }
        catch (Exception exc) {
          System.Diagnostics.Trace.WriteLine(exc.Message);
          System.Diagnostics.Trace.WriteLine(exc.StackTrace);
          System.Diagnostics.Trace.Flush();
        }

        // log4net is configured only after the database step, so errors from that step reach Trace
        // and not the log.
        log4net.Config.XmlConfigurator.Configure(new System.IO.FileInfo(LogConfigFilePath));

        try {
          // Opened writable. The result is null when the Parameter key does not exist yet.
          RegistryKey regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\RALDERIO\\REVIT\\2019\\Openings\\Parameter", true);
          if (regKey != null) {
            // Int32.Parse throws on a non-numeric stored value. The catch further down then skips
            // every later registry read, and Data keeps whatever values it already holds.
            if (regKey.GetValue("timestamp") == null || App.timestamp != Int32.Parse(regKey.GetValue("timestamp").ToString())) {
              // Deletes the whole Openings tree, not just Parameter. The key is then reopened,
              // which now yields null, so the block below writes a fresh set of defaults.
              Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\\RALDERIO\\REVIT\\2019\\Openings");
              regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\RALDERIO\\REVIT\\2019\\Openings\\Parameter", true);
            }
          }

          // Runs on first use and after a timestamp mismatch. It fills every setting read below
          // with a default: selection type 1 (HlsOpening), common type 0, autoupdate on, empty
          // family and level names, "0" offsets, and the flags set to 0.
          if (regKey == null) {
            regKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\\RALDERIO\\REVIT\\2019\\Openings\\Parameter");

            // Holds the current time formatted as "dd-ss-mm-HH-MM-yy". It is written only when the
            // key is created and is not read back in this class.
            string wallParam = DateTime.Now.ToString("dd-ss-mm-HH-MM-yy");
            regKey.SetValue("wallParam", wallParam, RegistryValueKind.String);

            regKey.SetValue("timestamp", timestamp, RegistryValueKind.DWord);

            regKey.SetValue("openingSelectionType", 1, RegistryValueKind.DWord);
            regKey.SetValue("openingCommonType", 0, RegistryValueKind.DWord);

            regKey.SetValue("autoupdate", 1, RegistryValueKind.DWord);

            regKey.SetValue("openingsFamilyName_WD_curvedWall", string.Empty, RegistryValueKind.String);
            regKey.SetValue("openingsFamilyName_WD_straightWall", string.Empty, RegistryValueKind.String);
            regKey.SetValue("openingsFamilySymbolName_WD_curvedWall", string.Empty, RegistryValueKind.String);
            regKey.SetValue("openingsFamilySymbolName_WD_straightWall", string.Empty, RegistryValueKind.String);

            regKey.SetValue("openingsFamilyName_DD", string.Empty, RegistryValueKind.String);
            regKey.SetValue("openingsFamilySymbolName_DD", string.Empty, RegistryValueKind.String);

            regKey.SetValue("openingOffsetX_WD", "0", RegistryValueKind.String);
            regKey.SetValue("openingOffsetY_WD", "0", RegistryValueKind.String);
            regKey.SetValue("openingOffsetX_DD", "0", RegistryValueKind.String);
            regKey.SetValue("openingOffsetY_DD", "0", RegistryValueKind.String);

            regKey.SetValue("between2Levels", 0, RegistryValueKind.DWord);
            regKey.SetValue("linkedWalls", 0, RegistryValueKind.DWord);
            regKey.SetValue("groundPlanWall", 0, RegistryValueKind.DWord);
            regKey.SetValue("groundPlanSelectionType", 0, RegistryValueKind.DWord);

            regKey.SetValue("startLevelNameWD", string.Empty, RegistryValueKind.String);
            regKey.SetValue("stopLevelNameWD", string.Empty, RegistryValueKind.String);
            regKey.SetValue("startLevelNameDD", string.Empty, RegistryValueKind.String);
            regKey.SetValue("stopLevelNameDD", string.Empty, RegistryValueKind.String);
            // SetValue without a kind stores an int as a DWORD and a string as REG_SZ, which
            // matches the explicit kinds used for the other values.
            regKey.SetValue("levelAndHeight", 0);
            regKey.SetValue("openingHeight", "0");
          }
          // Rewritten on every start, not only with the defaults. A German UI culture picks the
          // German handbook, and any other culture picks the "_E" file. Path.Combine keeps the
          // "..\\" segment as text relative to the DLL folder.
          string pathHandbook = Path.Combine(dllPath, Data.Language.Name == "de-DE" ? "..\\REVIT_TOOOLBOX_Handbuch.exe" : "..\\REVIT_TOOOLBOX_Handbuch_E.exe");
          regKey.SetValue("HandbookPath", pathHandbook, RegistryValueKind.String);
          string pathTermsOfUse = Path.Combine(dllPath, Data.Language.Name == "de-DE" ? "..\\REVIT_TOOOLBOX_termsOfUse.pdf" : "..\\REVIT_TOOOLBOX_termsOfUse_E.pdf");
          regKey.SetValue("TermsOfUsePath", pathTermsOfUse, RegistryValueKind.String);

          // A missing or non-numeric value leaves tryParseResult at 0, so each integer setting
          // falls back to 0.
          int tryParseResult = 0;
          if (regKey.GetValue("openingCommonType") != null) {
            Int32.TryParse(regKey.GetValue("openingCommonType").ToString(), out tryParseResult);
          }
          Data.OpeningCommonType = tryParseResult;

          tryParseResult = 0;
          if (regKey.GetValue("openingSelectionType") != null) {
            Int32.TryParse(regKey.GetValue("openingSelectionType").ToString(), out tryParseResult);
          }
          // Registry value 0 selects RevitOpening; any other value selects HlsOpening. The
          // default written above is 1.
          Data.OpeningSelectionType = tryParseResult == 0 ? Data.OpeningType.RevitOpening : Data.OpeningType.HlsOpening;

          tryParseResult = 0;
          if (regKey.GetValue("autoupdate") != null) {
            Int32.TryParse(regKey.GetValue("autoupdate").ToString(), out tryParseResult);
          }
          // Only the exact value 1 turns the flag on. For example, a stored 2 reads as false.
          Data.Autoupdate = tryParseResult == 1 ? true : false;

          double doubleValue = 0;
          if (regKey.GetValue("openingOffsetX_WD") != null) {
            // Double.TryParse here and ToString in OnShutdown both use the thread's current
            // culture, not the UI culture set above. For example, "12,5" reads back as 12.5 only
            // under a culture whose decimal separator is a comma; unparseable text gives 0.
            Double.TryParse(regKey.GetValue("openingOffsetX_WD").ToString(), out doubleValue);
          }
          Data.OpeningOffsetX_WD = doubleValue;

          doubleValue = 0;
          if (regKey.GetValue("openingOffsetY_WD") != null) {
            Double.TryParse(regKey.GetValue("openingOffsetY_WD").ToString(), out doubleValue);
          }
          Data.OpeningOffsetY_WD = doubleValue;

          // An empty or missing name leaves the Data family untouched. Both family names are
          // chosen before any symbol name is applied.
          if (regKey.GetValue("openingsFamilyName_WD_straightWall") != null && regKey.GetValue("openingsFamilyName_WD_straightWall").ToString() != "") {
            Data.OpeningsFamilyName_WD_straightWall = regKey.GetValue("openingsFamilyName_WD_straightWall").ToString();
            Data.ChooseOpeningFamily_WD_straightWall(Data.OpeningsFamilyName_WD_straightWall);

          }
          if (regKey.GetValue("openingsFamilyName_WD_curvedWall") != null && regKey.GetValue("openingsFamilyName_WD_curvedWall").ToString() != "") {
            Data.OpeningsFamilyName_WD_curvedWall = regKey.GetValue("openingsFamilyName_WD_curvedWall").ToString();
            Data.ChooseOpeningFamily_WD_curvedWall(Data.OpeningsFamilyName_WD_curvedWall);
          }
          // Symbols are applied after both wall families have been chosen, and only for non-empty
          // names.
          if (regKey.GetValue("openingsFamilySymbolName_WD_straightWall") != null && regKey.GetValue("openingsFamilySymbolName_WD_straightWall").ToString() != "") {
            Data.ChooseOpeningFamilySymbol_WD_straightWall(regKey.GetValue("openingsFamilySymbolName_WD_straightWall").ToString());
          }
          if (regKey.GetValue("openingsFamilySymbolName_WD_curvedWall") != null && regKey.GetValue("openingsFamilySymbolName_WD_curvedWall").ToString() != "") {
            Data.ChooseOpeningFamilySymbol_WD_curvedWall(regKey.GetValue("openingsFamilySymbolName_WD_curvedWall").ToString());

          }
          doubleValue = 0;
          if (regKey.GetValue("openingOffsetX_DD") != null) {
            Double.TryParse(regKey.GetValue("openingOffsetX_DD").ToString(), out doubleValue);
          }
          Data.OpeningOffsetX_DD = doubleValue;

          doubleValue = 0;
          if (regKey.GetValue("openingOffsetY_DD") != null) {
            Double.TryParse(regKey.GetValue("openingOffsetY_DD").ToString(), out doubleValue);
          }
          Data.OpeningOffsetY_DD = doubleValue;

          if (regKey.GetValue("openingsFamilyName_DD") != null && regKey.GetValue("openingsFamilyName_DD").ToString() != "") {
            Data.OpeningsFamilyName_DD = regKey.GetValue("openingsFamilyName_DD").ToString();
            Data.ChooseOpeningFamily_DD(Data.OpeningsFamilyName_DD);
          }
          // Same rule as the wall symbols: the DD family is chosen first, then the symbol,
          // skipping empty names.
          if (regKey.GetValue("openingsFamilySymbolName_DD") != null && regKey.GetValue("openingsFamilySymbolName_DD").ToString() != "") {
            Data.ChooseOpeningFamilySymbol_DD(regKey.GetValue("openingsFamilySymbolName_DD").ToString());

          }
          tryParseResult = 0;
          if (regKey.GetValue("linkedWalls") != null) {
            Int32.TryParse(regKey.GetValue("linkedWalls").ToString(), out tryParseResult);
          }
          Data.LinkedWalls = tryParseResult == 1 ? true : false;

          tryParseResult = 0;
          if (regKey.GetValue("groundPlanWall") != null) {
            Int32.TryParse(regKey.GetValue("groundPlanWall").ToString(), out tryParseResult);
          }
          Data.GroundPlanWall = tryParseResult == 1 ? true : false;

          tryParseResult = 0;
          if (regKey.GetValue("between2Levels") != null) {
            Int32.TryParse(regKey.GetValue("between2Levels").ToString(), out tryParseResult);
          }
          Data.Between2Levels = tryParseResult == 1 ? true : false;

          // Level names are copied exactly as stored, and the empty defaults stay empty strings.
          if (regKey.GetValue("startLevelNameWD") != null) {
            Data.StartLevelNameWD = regKey.GetValue("startLevelNameWD").ToString();
          }

          if (regKey.GetValue("stopLevelNameWD") != null) {
            Data.StopLevelNameWD = regKey.GetValue("stopLevelNameWD").ToString();
          }

          if (regKey.GetValue("startLevelNameDD") != null) {
            Data.StartLevelNameDD = regKey.GetValue("startLevelNameDD").ToString();
          }

          if (regKey.GetValue("stopLevelNameDD") != null) {
            Data.StopLevelNameDD = regKey.GetValue("stopLevelNameDD").ToString();
          }

          tryParseResult = 0;
          if (regKey.GetValue("levelAndHeight") != null) {
            Int32.TryParse(regKey.GetValue("levelAndHeight").ToString(), out tryParseResult);
          }
          Data.LevelAndHeight = tryParseResult == 1;

          doubleValue = 0;
          if (regKey.GetValue("openingHeight") != null) {
            Double.TryParse(regKey.GetValue("openingHeight").ToString(), out doubleValue);
          }
          Data.OpeningHeight = doubleValue;
        }
        catch (Exception exc) {
          System.Diagnostics.Trace.WriteLine(exc.Message);
          System.Diagnostics.Trace.WriteLine(exc.StackTrace);
          System.Diagnostics.Trace.Flush();
        }


      }
      catch (Exception exc) {
        // Shows the full exception text and reports Failed for the whole application.
        System.Windows.Forms.MessageBox.Show(exc.ToString());
        return Result.Failed;
      }
      try {
        // Relies on UiControlledApplication having been set at the start of OnStartup.
        App.RegisterUpdater();

        // Four handlers are attached: document opened, created and closing on the controlled
        // application, and view activated on the UI application.
        application.ControlledApplication.DocumentOpened += new EventHandler<DocumentOpenedEventArgs>(AppEventHandler.AppEvent_DocumentOpened_Handler);
        application.ControlledApplication.DocumentCreated += new EventHandler<DocumentCreatedEventArgs>(AppEventHandler.AppEvent_DocumentCreated_Handler);
        application.ControlledApplication.DocumentClosing += new EventHandler<Autodesk.Revit.DB.Events.DocumentClosingEventArgs>(AppEventHandler.AppEvent_DocumentClosing_Handler);
        application.ViewActivated += new EventHandler<Autodesk.Revit.UI.Events.ViewActivatedEventArgs>(AppEventHandler.AppEvent_ViewActivated_Handler);

        // Built last so that the culture and Data settings are already in place when captions and
        // tooltips are read.
        CreateRibbonPanel(application);

        return Result.Succeeded;
      }
      catch (Exception exc) {
        System.Windows.Forms.MessageBox.Show(exc.ToString(), "RALDERIO Tools");
        return Result.Failed;
      }
    }
    /// <summary>
    /// Shuts log4net down and unregisters both updaters first, then writes Data back to the
    /// registry. Event handlers and updater registration are the only steps whose failure returns
    /// Failed; registry writing errors are swallowed or traced.
    /// </summary>
    public Result OnShutdown(UIControlledApplication application) {
      try {
        LogManager.Shutdown();

        App.UnregisterUpdater();

        application.ControlledApplication.DocumentOpened -= new EventHandler<DocumentOpenedEventArgs>(AppEventHandler.AppEvent_DocumentOpened_Handler);
        application.ControlledApplication.DocumentClosing -= new EventHandler<Autodesk.Revit.DB.Events.DocumentClosingEventArgs>(AppEventHandler.AppEvent_DocumentClosing_Handler);

        try {
          try {
            // The first open is read-only and only checks that the key exists. CreateSubKey then
            // reopens the same existing key with write access, so nothing is written when the key
            // was deleted.
            RegistryKey regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\RALDERIO\\REVIT\\2019\\Openings\\Parameter");
            if (regKey != null) {
              regKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\\RALDERIO\\REVIT\\2019\\Openings\\Parameter");

              // The document's decimal symbol is stored only while Data.Doc is set.
              if (Data.Doc != null) {
                regKey.SetValue("decimalSymbolType", Data.Doc.GetUnits().DecimalSymbol.ToString());
              }

              // Inverse of the startup mapping: RevitOpening is stored as 0 and any other type as
              // 1.
              regKey.SetValue("openingSelectionType", Data.OpeningSelectionType == Data.OpeningType.RevitOpening ? 0 : 1, RegistryValueKind.DWord);
              regKey.SetValue("openingCommonType", Data.OpeningCommonType, RegistryValueKind.DWord);

              regKey.SetValue("autoupdate", Data.Autoupdate ? 1 : 0, RegistryValueKind.DWord);

              // A null family or symbol throws here. The empty catch below then ends the write, so
              // this value and those after it keep their previous registry content.
              regKey.SetValue("openingsFamilyName_WD_straightWall", (Data.OpeningsFamily_WD_straightWall).Name.ToString());
              regKey.SetValue("openingsFamilySymbolName_WD_straightWall", (Data.OpeningsFamilySymbol_WD_straightWall).Name.ToString());

              regKey.SetValue("openingsFamilyName_WD_curvedWall", (Data.OpeningsFamily_WD_curvedWall).Name.ToString());
              regKey.SetValue("openingsFamilySymbolName_WD_curvedWall", (Data.OpeningsFamilySymbol_WD_curvedWall).Name.ToString());

              // Written with the current culture's ToString, which matches the Double.TryParse in
              // OnStartup.
              regKey.SetValue("openingOffsetX_WD", Data.OpeningOffsetX_WD.ToString());
              regKey.SetValue("openingOffsetY_WD", Data.OpeningOffsetY_WD.ToString());
              regKey.SetValue("startLevelNameWD", Data.StartLevelNameWD.ToString());
              regKey.SetValue("stopLevelNameWD", Data.StopLevelNameWD.ToString());
              regKey.SetValue("openingsFamilyName_DD", (Data.OpeningsFamily_DD).Name.ToString());
              regKey.SetValue("openingsFamilySymbolName_DD", (Data.OpeningsFamilySymbol_DD).Name.ToString());

              regKey.SetValue("openingOffsetX_DD", Data.OpeningOffsetX_DD.ToString());
              regKey.SetValue("openingOffsetY_DD", Data.OpeningOffsetY_DD.ToString());
              regKey.SetValue("startLevelNameDD", Data.StartLevelNameDD.ToString());
              regKey.SetValue("stopLevelNameDD", Data.StopLevelNameDD.ToString());
              regKey.SetValue("linkedWalls", Data.LinkedWalls ? 1 : 0, RegistryValueKind.DWord);
              regKey.SetValue("groundPlanWall", Data.GroundPlanWall ? 1 : 0, RegistryValueKind.DWord);
              regKey.SetValue("between2Levels", Data.Between2Levels ? 1 : 0, RegistryValueKind.DWord);
              // Written without an explicit kind, so the stored type follows the type of
              // Data.GroundPlanSelectionType. OnStartup in this class only writes its default.
              regKey.SetValue("groundPlanSelectionType", Data.GroundPlanSelectionType);

              regKey.SetValue("levelAndHeight", Data.LevelAndHeight ? 1 : 0, RegistryValueKind.DWord);
              regKey.SetValue("openingHeight", Data.OpeningHeight.ToString());
            }
          }
          catch (Exception) {
          }
        }
        catch (Exception exc) {
          System.Diagnostics.Trace.WriteLine(exc.Message);
          System.Diagnostics.Trace.WriteLine(exc.StackTrace);
          System.Diagnostics.Trace.Flush();
        }
      }
      catch (Exception exc) {
        System.Diagnostics.Trace.WriteLine(exc.Message);
        System.Diagnostics.Trace.WriteLine(exc.StackTrace);
        System.Diagnostics.Trace.Flush();

        // Reached only if log4net shutdown, updater unregistration or event removal throws.
        return Result.Failed;
      }
      return Result.Succeeded;
    }
    /// <summary>
    /// Reuses the "RALDERIO" tab when present; GetRibbonPanels throws for a missing tab, and that
    /// path creates it.
    /// </summary>
    static void CreateRibbonPanel(UIControlledApplication application) {
      bool tabExists = true;
      bool esiste = false;

      string dllPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

      try {
        // GetRibbonPanels throws when the tab is missing. That exception is the signal used below
        // to create the tab.
        foreach (RibbonPanel tmpRibbonPanel in application.GetRibbonPanels("RALDERIO")) {
          if (tmpRibbonPanel.Name == "RALDERIO") {
            esiste = true;

          }
        }
      }
      catch (Exception)//ci entra se non esiste il ribbon tab
      {
        tabExists = false;
        esiste = false;
        // Created here so that the panel below always has a tab to go on.
        application.CreateRibbonTab("RALDERIO");
      }
      try {
        // The panel title comes from application settings. Any exception from here on is caught at
        // the end, leaving a partly filled panel, while startup still succeeds.
        RibbonPanel tooblixPanel = application.CreateRibbonPanel("RALDERIO", Properties.Settings.Default.RibbonTabName);
        tooblixPanel.Enabled = true;
        tooblixPanel.Visible = true;

        // The last argument must be the full name of an external command class in the assembly at
        // m_addInPath. Revit instantiates it by that name when the button is clicked.
        PushButtonData buttonDataCreateOpening = new PushButtonData(
                  "CreateOpeningNormal",
                  Resources.VelvaTro.CreateOpening,
                  m_addInPath,
                  typeof(CreateOpening).FullName);

        PushButtonData buttonDataCreateOpeningAligned = new PushButtonData(
                  "CreateOpeningAligned",
                  Resources.VelvaTro.CreateOpeningAligned,
                  m_addInPath,
                  typeof(CreateOpeningAligned).FullName);



        // Only the data of the split button. Its two push buttons are added after the stack has
        // been created.
        SplitButtonData splitButtonWD = new SplitButtonData("SplitGroup1", "Split Group 1");
        PushButtonData pushButtonCreateChannel = new PushButtonData("AddChannel", Resources.VelvaTro.AddChannel, m_addInPath, typeof(AddChannel).FullName);


        string pathHandbook = Data.Language.Name == "de-DE" ? Path.Combine(dllPath, "..\\Templates\\REVIT_TOOOLBOX_Handbuch.pdf") : Path.Combine(dllPath, "..\\Templates\\REVIT_TOOOLBOX_Handbuch.pdf");
        ContextualHelp help = new ContextualHelp(ContextualHelpType.ChmFile, pathHandbook);

        // AddStackedItems returns the items in the order they were passed. Index 0 is therefore
        // the split button and index 1 the AddChannel button, which the casts below rely on.
        IList<RibbonItem> splitButtonList = tooblixPanel.AddStackedItems(splitButtonWD, pushButtonCreateChannel);

        SplitButton splitButtonSelectOpeningFam_WD = splitButtonList[0] as SplitButton;

        PushButton pushButtonOpening1_WD = splitButtonSelectOpeningFam_WD.AddPushButton(buttonDataCreateOpening);
        SetIcons(pushButtonOpening1_WD, "images\\CreateOpening_17.png", "images\\CreateOpening32.png");
        pushButtonOpening1_WD.ToolTip = Resources.VelvaTro.TooltipProjectAlignedOpenings;

        PushButton pushButtonOpeningAligned_WD = splitButtonSelectOpeningFam_WD.AddPushButton(buttonDataCreateOpeningAligned);
        SetIcons(pushButtonOpeningAligned_WD, "images\\CreateOpening_17.png", "images\\CreateOpening32.png");
        pushButtonOpeningAligned_WD.ToolTip = Resources.VelvaTro.TooltipChannelAlignedOpenings;

        // Makes the non-aligned create command the face of the split button.
        splitButtonSelectOpeningFam_WD.CurrentButton = pushButtonOpening1_WD;

        PushButton pushButtonChannel = splitButtonList[1] as PushButton;
        SetIcons(pushButtonChannel, "images\\AddChannel_17.png", "images\\settings32.png");
        pushButtonChannel.ToolTip = Resources.VelvaTro.TooltipAddChannel;

        PushButtonData pushButtonDataRemoveChannel = new PushButtonData("RemoveChannel", Resources.VelvaTro.RemoveChannel, m_addInPath, typeof(RemoveChannel).FullName);
        PushButtonData pushButtonDataConfig = new PushButtonData("ConfigOpenings", Resources.VelvaTro.Options, m_addInPath, typeof(ConfigDialog).FullName);

        // Second stack: RemoveChannel at index 0, Options at index 1, in the order passed.
        IList<RibbonItem> stackedButtonItemList = tooblixPanel.AddStackedItems(pushButtonDataRemoveChannel, pushButtonDataConfig);

        PushButton pushButtonRemoveChannel = stackedButtonItemList[0] as PushButton;
        SetIcons(pushButtonRemoveChannel, "images\\RemoveChannel_17.png", "images\\RemoveChannel32.png");
        pushButtonRemoveChannel.ToolTip = Resources.VelvaTro.TooltipRemoveChannel;

        PushButton pushButtonConfig = stackedButtonItemList[1] as PushButton;
        SetIcons(pushButtonConfig, "images\\config-S.png", "images\\settings32.png");
        pushButtonConfig.ToolTip = Resources.VelvaTro.TooltipConfigureOpenings;

        // Runs after this panel is complete and inside the same try, so a failure there is only
        // traced.
        EvroTix.App.registerPanel();

      }
      catch (Exception exc) {
        System.Diagnostics.Trace.WriteLine(exc.Message);
        System.Diagnostics.Trace.WriteLine(exc.StackTrace);
        System.Diagnostics.Trace.Flush();
      }
    }





    public static void RegisterUpdater() {
      // ElementClassFilter on MEPCurve matches every MEPCurve-derived element, such as ducts,
      // pipes, cable trays and conduits.
      ElementClassFilter ducttubeFilter = new ElementClassFilter(typeof(MEPCurve));
      ElementId instParameterId = new ElementId(UnconnectedOpeningParam);

      m_mepCurveUpdater = new MEPCurveUpdater(App.UiControlledApplication.ActiveAddInId);
      UpdaterRegistry.RegisterUpdater(m_mepCurveUpdater);
      // An optional updater lets documents changed by it open without a missing-updater warning
      // when the add-in is absent.
      UpdaterRegistry.SetIsUpdaterOptional(m_mepCurveUpdater.GetUpdaterId(), true);
      // The MEP updater fires on a change of UnconnectedOpeningParam, on addition, on deletion and
      // on geometry change of any matching curve.
      UpdaterRegistry.AddTrigger(m_mepCurveUpdater.GetUpdaterId(), ducttubeFilter, Element.GetChangeTypeParameter(instParameterId));
      UpdaterRegistry.AddTrigger(m_mepCurveUpdater.GetUpdaterId(), ducttubeFilter, Element.GetChangeTypeElementAddition());
      UpdaterRegistry.AddTrigger(m_mepCurveUpdater.GetUpdaterId(), ducttubeFilter, Element.GetChangeTypeElementDeletion());
      UpdaterRegistry.AddTrigger(m_mepCurveUpdater.GetUpdaterId(), ducttubeFilter, Element.GetChangeTypeGeometry());

      RegisterFamilyInstUpdater();
    }

    /// <summary>
    /// Needs UiControlledApplication set. It triggers on FamilyInstance geometry changes,
    /// additions, deletions and, through GetChangeTypeAny, on any change.
    /// </summary>
    public static void RegisterFamilyInstUpdater() {
      FamilyInstUpdater = new FamilyInstanceUpdater(UiControlledApplication.ActiveAddInId);
      UpdaterRegistry.RegisterUpdater(FamilyInstUpdater);
      UpdaterRegistry.SetIsUpdaterOptional(FamilyInstUpdater.GetUpdaterId(), true);

      ElementClassFilter filter = new ElementClassFilter(typeof(FamilyInstance));
      UpdaterRegistry.AddTrigger(FamilyInstUpdater.GetUpdaterId(), filter, Element.GetChangeTypeGeometry());
      UpdaterRegistry.AddTrigger(FamilyInstUpdater.GetUpdaterId(), filter, Element.GetChangeTypeElementAddition());
      UpdaterRegistry.AddTrigger(FamilyInstUpdater.GetUpdaterId(), filter, Element.GetChangeTypeElementDeletion());
      UpdaterRegistry.AddTrigger(FamilyInstUpdater.GetUpdaterId(), filter, Element.GetChangeTypeAny());

    }

    /// <summary>
    /// Both GetUpdaterId calls dereference the fields, so RegisterUpdater must have created both
    /// updaters.
    /// </summary>
    public static void UnregisterUpdater() {
      UpdaterRegistry.UnregisterUpdater(m_mepCurveUpdater.GetUpdaterId());
      UpdaterRegistry.UnregisterUpdater(FamilyInstUpdater.GetUpdaterId());
    }

    /// <summary>
    /// Sets a button's small and large icon from the images folder; where WPF is missing the
    /// button stays without icons.
    /// </summary>
    private static void SetIcons(PushButton button, string image, string largeImage) {
      try {
        // A missing or unreadable image throws inside SetIconImages. The error is traced with the
        // button name and the button keeps no icon.
        SetIconImages(button, image, largeImage);
      }
      catch (Exception ex) {
        System.Diagnostics.Trace.WriteLine(button.Name + ": " + ex.Message);
      }
    }

    private static void SetIconImages(PushButton button, string image, string largeImage) {
      // m_buttonIconsFolder is absolute, so the combined path forms an absolute file URI in both
      // calls.
      button.Image = new BitmapImage(new Uri(Path.Combine(m_buttonIconsFolder, image), UriKind.Absolute));
      button.LargeImage = new BitmapImage(new Uri(Path.Combine(m_buttonIconsFolder, largeImage)));
    }

    private static string GetFamilyFileName(FamilyLoadingIntoDocumentEventArgs e) {
      // The document name used for matching is the family name with ".prb" appended.
      return e.FamilyName + ".prb";
    }

    /// <summary>
    /// With a FamilyPath, returns the open document whose PathName equals that folder plus the
    /// ".prb" name, compared as exact strings. Without one, returns an unsaved document (empty
    /// PathName) titled either the family name or the ".prb" name. Returns the first match, or null
    /// if none matches.
    /// </summary>
    public static Document GetFamilyDocument(FamilyLoadingIntoDocumentEventArgs e) {
      IEnumerable<Document> documents = e.Document.Application.Documents.Cast<Document>();
      string docName = GetFamilyFileName(e);
      if (!string.IsNullOrWhiteSpace(e.FamilyPath)) {
        return documents.FirstOrDefault(x => x.PathName == System.IO.Path.Combine(e.FamilyPath, docName));
      }
      else {
        return documents.FirstOrDefault(x => (string.IsNullOrWhiteSpace(x.PathName) && (x.Title == e.FamilyName || x.Title == docName)));
      }
    }

    /// <summary>
    /// German gives de-DE and also sets the thread UI culture as a side effect. The listed
    /// languages map to "en-EN", French to fr-FR and Italian to it-IT. Any language not listed
    /// leaves the result null.
    /// </summary>
    private static System.Globalization.CultureInfo LanguageCode(Autodesk.Revit.ApplicationServices.LanguageType lt) {
      System.Globalization.CultureInfo cinfo = null;
      switch (lt) {
        case Autodesk.Revit.ApplicationServices.LanguageType.German:
          cinfo = Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("de-DE");
          break;
        case Autodesk.Revit.ApplicationServices.LanguageType.Chinese_Simplified:
        case Autodesk.Revit.ApplicationServices.LanguageType.English_GB:
        case Autodesk.Revit.ApplicationServices.LanguageType.English_USA:
        case Autodesk.Revit.ApplicationServices.LanguageType.Korean:
        case Autodesk.Revit.ApplicationServices.LanguageType.Czech:
        case Autodesk.Revit.ApplicationServices.LanguageType.Dutch:
        case Autodesk.Revit.ApplicationServices.LanguageType.Polish:
        case Autodesk.Revit.ApplicationServices.LanguageType.Brazilian_Portuguese:
        case Autodesk.Revit.ApplicationServices.LanguageType.Russian:
        case Autodesk.Revit.ApplicationServices.LanguageType.Spanish:
        case Autodesk.Revit.ApplicationServices.LanguageType.Japanese:
        case Autodesk.Revit.ApplicationServices.LanguageType.Hungarian:
        case Autodesk.Revit.ApplicationServices.LanguageType.Chinese_Traditional:
          cinfo = new System.Globalization.CultureInfo("en-EN");
          break;
        case Autodesk.Revit.ApplicationServices.LanguageType.French:
          cinfo = new System.Globalization.CultureInfo("fr-FR");
          break;
        case Autodesk.Revit.ApplicationServices.LanguageType.Italian:
          cinfo = new System.Globalization.CultureInfo("it-IT");
          break;
      }
      return cinfo;
    }
    /// <summary>
    /// Assigns the callback only when none is set, so repeated calls keep the first delegate. The
    /// idle-task hookup runs on every call.
    /// </summary>
    public static void AddSelectionChangedEvent() {
      if (App.MySelectionChangedWatcher != null) {
        if (App.MySelectionChangedWatcher.OnSelectionChangedDelegate == null) {
          App.MySelectionChangedWatcher.OnSelectionChangedDelegate = new SelectionChangedWatcher.OnSelectionChanged(OnSelectionChanged); // addEvent
        }

        App.MySelectionChangedWatcher.addHandlerToIdleTask(UiControlledApplication);
      }
    }
    /// <summary>
    /// Detaches the idle handler first and then clears the delegate, so no idle pass can call a
    /// null delegate halfway through.
    /// </summary>
    public static void RemoveSelectionChangedEvent() {
      if (App.MySelectionChangedWatcher != null) {
        App.MySelectionChangedWatcher.removeHandlerFromIdleTask(UiControlledApplication);
        if (App.MySelectionChangedWatcher.OnSelectionChangedDelegate != null) {
          App.MySelectionChangedWatcher.OnSelectionChangedDelegate = null; // removeEvent
        }
      }
    }

    /// <summary>
    /// The sender must be a SelectionChangedWatcher, because its UIApp is read before the null
    /// check on Selection. The counts go to the console only. With exactly one selected
    /// FamilyInstance the symbol's "CAx_KZ" string is read, and nothing in the model changes.
    /// </summary>
    private static void OnSelectionChanged(Object sender, EventArgs e) {
      SelectionChangedWatcher view = sender as SelectionChangedWatcher;
      UIApplication uiApp = view.UIApp;
      if (view.Selection == null) {
        return;
      }
      if (1 == view.Selection.Count) {
        Console.WriteLine("1 element selected");
      }
      else {
        int count = view.Selection.Count;
        var sel = view.Selection;
        Document doc = uiApp.ActiveUIDocument.Document;
        Console.WriteLine(string.Format("{0} elements selected", App.MySelectionChangedWatcher.Selection.Count));
      }

      if (1 == view.Selection.Count) {
        int count = view.Selection.Count;
        var sel = view.Selection;
        Document doc = uiApp.ActiveUIDocument.Document;


        ElementId id = view.Selection[0];
        FamilyInstance famInst = doc.GetElement(id) as FamilyInstance;
        if (famInst != null) {
          FamilySymbol fs = famInst.Symbol;

          if (fs.LookupParameter("CAx_KZ") != null) {
            Parameter pCAx_KZ = fs.LookupParameter("CAx_KZ");
            if (pCAx_KZ.HasValue) {
              pCAx_KZ.AsString().Equals("AUSSP");
            }
          }
        }
        else {
          return;
        }
      }
    }












    /// <summary>
    /// Only shows a message box; nothing in the document is read or changed.
    /// </summary>
    public static void SetTextBoxValue(object sender, Autodesk.Revit.UI.Events.TextBoxEnterPressedEventArgs args) {
      System.Windows.Forms.MessageBox.Show("New wall's mark changed.", "TextBox EnterPressed Event");
    }
    /// <summary>
    /// For each opening it builds a disc-shaped probe solid around the insertion point and
    /// intersects it with every channel listed in the opening's "ElementIdList". It collects the
    /// channel faces closest to the probe's two caps and turns their 2D extents into a width, a
    /// height and a centre. It then writes size parameters and moves the location. It sets
    /// parameters and the location, so it needs an open transaction.
    /// </summary>
    public static void RecalcOpening(Document doc, IList<ElementId> openingsList, ElementId modifiedElemId = null) {
      foreach (ElementId id in openingsList) {
        // Invalid ids are skipped. A valid id that is not a FamilyInstance makes the location cast
        // below throw, and that exception is not caught in this method.
        if (id != ElementId.InvalidElementId) {
          FamilyInstance openingFamInst = doc.GetElement(id) as FamilyInstance;

          XYZ calcFacingOrientation = XYZ.Zero;
          XYZ openingFamInstPos = (openingFamInst.Location as LocationPoint).Point;

          // With a modified MEP line, the instance's facing, hand and hand-by-facing axes are
          // tried in that order. The first plane through the insertion point with that normal that
          // the line's ray meets supplies calcFacingOrientation.
          if (modifiedElemId != null && modifiedElemId != ElementId.InvalidElementId) {
            // if changed element is an MEP-ductline
            Options opt = new Options();
            opt.DetailLevel = ViewDetailLevel.Fine;

            // modifiedElemId must be an MEPCurve with a LocationCurve, otherwise this cast throws.
            // Non-line curves such as arcs skip the axis search.
            Curve curve = ((doc.GetElement(modifiedElemId) as MEPCurve).Location as LocationCurve).Curve;
            if (curve as Autodesk.Revit.DB.Line != null) {
              List<UnitVector3D> possNormals = new List<UnitVector3D>();

              possNormals.Add(openingFamInst.FacingOrientation.ToVector3D().Normalize());
              possNormals.Add(openingFamInst.HandOrientation.ToVector3D().Normalize());
              possNormals.Add(openingFamInst.HandOrientation.CrossProduct(openingFamInst.FacingOrientation).ToVector3D().Normalize());

              XYZ ep0 = curve.GetEndPoint(0).Round(8);
              XYZ ep1 = curve.GetEndPoint(1).Round(8);

              // The ray starts at the unrounded first endpoint. Its direction comes from the
              // rounded endpoints.
              Ray3D ray = new Ray3D(curve.GetEndPoint(0).ToPoint3D(), (ep1 - ep0).ToVector3D().Normalize());

              foreach (UnitVector3D posn in possNormals) {
                MathNet.Spatial.Euclidean.Plane tempPlane = new MathNet.Spatial.Euclidean.Plane(openingFamInstPos.ToPoint3D(), posn);
                Point3D intersect = tempPlane.IntersectionWith(ray, App.PRECISION);
                // A result with any NaN coordinate counts as no hit for that axis, and the next
                // axis is tried.
                if (!Double.IsNaN(intersect.X) && !Double.IsNaN(intersect.Y) && !Double.IsNaN(intersect.Z)) {
                  calcFacingOrientation = tempPlane.Normal.ToXYZ();
                  break;
                }

              }


            }
          }

          // An opening with "CAx Autoupdate" empty or 0 is left as it is. An opening without that
          // parameter is always processed.
          if (openingFamInst.ParametersMap.Contains("CAx Autoupdate")) {
            Parameter p = openingFamInst.ParametersMap["CAx Autoupdate"];
            if (p.HasValue == false || p.AsInteger() == 0) { continue; }
          }
          double offsetX = 0.0;
          double offsetY = 0.0;
          // offset schema
          Schema tmpOffsetSchema = OpeningOffsetSchemaHelper.GetElementSchema();
          Entity ent = openingFamInst.GetEntity(tmpOffsetSchema);
          if (ent.Schema != null) {
            Field field = ent.Schema.GetField("OpeningOffsetX");
            if (field != null && field.IsValidObject) {
              // intern always in feet - but DisplayUnit for param is also feet
              DisplayUnitType displayUnit = doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;
              offsetX = ent.Get<double>("OpeningOffsetX", DisplayUnitType.DUT_DECIMAL_FEET);
              offsetY = ent.Get<double>("OpeningOffsetY", DisplayUnitType.DUT_DECIMAL_FEET);

            }
          }
          Schema tmpSchema = ElementSchemaHelper.GetElementSchema();
          ent = openingFamInst.GetEntity(tmpSchema);
          // Falls back to the first older schema under which the opening holds data; if none yields a
          // valid entity the opening has no channel list and is skipped.
          if (ent.SchemaGUID == Guid.Empty || !ent.IsValid()) {
            Schema foundSchema = tmpSchema;

            foreach (Guid schemaId in ElementSchemaHelper.OldSchemaIds) {
              foundSchema = Schema.Lookup(schemaId);
              if (foundSchema != null) {
                ent = openingFamInst.GetEntity(foundSchema);
                if (ent.SchemaGUID != Guid.Empty && ent.IsValid())
                  break;
              }
            }
            if (ent.SchemaGUID == Guid.Empty || !ent.IsValid())
              continue;
          }
          if (ent.Schema != null) {
            // Ids of the channel elements this opening was created for. Each one is intersected
            // with the probe below.
            IList<ElementId> referencedElem = ent.Get<IList<ElementId>>("ElementIdList");

            if (openingFamInst.GetType() == typeof(FamilyInstance)) {
              // HandOriantation = hand × facing and NormOfRef = that × facing span the probe
              // plane. For example, facing (1,0,0) and hand (0,1,0) give (0,0,-1) and (0,-1,0),
              // whose plane normal is (1,0,0), the facing direction again.
              calcFacingOrientation = openingFamInst.FacingOrientation;
              Level lvl = doc.GetElement(openingFamInst.LevelId) as Level;

              XYZ HandOriantation = openingFamInst.HandOrientation.CrossProduct(calcFacingOrientation);
              XYZ NormOfRef = HandOriantation.CrossProduct(calcFacingOrientation);

              double wallHeight = 0;

              // Probe depth in feet: 0.5 by default, replaced by "Tiefe" and, when present, by
              // "Deckenhöhe", which is read later and wins.
              double depth = 0.5;
              if (openingFamInst.LookupParameter("Tiefe") != null) {
                depth = openingFamInst.LookupParameter("Tiefe").AsDouble();
              }
              if (openingFamInst.LookupParameter("OKB_zu_Achse") != null) {
                double hoehe = openingFamInst.LookupParameter("OKB_zu_Achse").AsDouble();
                // Raises the probe centre by "OKB_zu_Achse" plus the level elevation, so the probe
                // sits at the axis height in model coordinates.
                openingFamInstPos = new XYZ(openingFamInstPos.X, openingFamInstPos.Y, openingFamInstPos.Z + hoehe + lvl.Elevation);
              }
              if (openingFamInst.LookupParameter("Deckenhöhe") != null) {
                depth = openingFamInst.LookupParameter("Deckenhöhe").AsDouble();
              }

              // Used only when the parameter exists and is writable. It is replaced later whenever
              // the opening has a level.
              Parameter unconParam = openingFamInst.get_Parameter(FreeHostOffsetParam);
              if (unconParam != null && unconParam.IsReadOnly == false) {
                wallHeight = unconParam.AsDouble();
              }
              if (openingFamInst.LookupParameter("Radius_Wand_Achse") != null) {
                // Openings with "Radius_Wand_Achse" take the curved-wall path and skip the planar
                // probe below entirely.
                CreateCurvedWallOpening(openingFamInst, referencedElem);
              }
              else {

                Plane outPlane = null;
                // mit Winkel X hinzugefuegt damit die Öffnungen richtig orientiert sind  



                if (openingFamInst.LookupParameter("Versatz") != null) {
                  // With "Versatz" the axes are rotated: the probe direction becomes hand ×
                  // facing, and hand and facing span the probe plane.
                  calcFacingOrientation = openingFamInst.HandOrientation.CrossProduct(openingFamInst.FacingOrientation);
                  HandOriantation = openingFamInst.HandOrientation;
                  NormOfRef = openingFamInst.FacingOrientation;

                  Parameter pParam;
                  if ((pParam = openingFamInst.LookupParameter("Winkel X")) != null) // als Winkel X in den Durchbruch eine Parameterverknüpfung mit Winkel CAx_Angle_ referenzieren
                  {
                    // A vertical unbound line through the insertion point. The planar faces it
                    // crosses are candidates for outPlane.
                    Line refLinie = Line.CreateUnbound((openingFamInst.Location as LocationPoint).Point, XYZ.BasisZ);

                    // outPlane is searched only when "Winkel X" is non-zero. Otherwise it stays
                    // null and the height adjustment further down is skipped.
                    if (VelvaTro_Utils.Util.IsZero(pParam.AsDouble()) == false) // Winkel eingegeben --> findet rechteckigen Boden für die weiteren Berechnungen
                    {
                      Options opt = new Options();
                      opt.ComputeReferences = true;
                      List<Tuple<PlanarFace, XYZ>> listFaces = new List<Tuple<PlanarFace, XYZ>>();
                      // Only solids found directly in the instance geometry are scanned, with
                      // references computed.
                      foreach (GeometryObject geoObj in openingFamInst.get_Geometry(opt).GetTransformed(Transform.Identity)) // alle SolidParts durchsuchen, die zum Bauteil gehören
                      {
                        if (geoObj as Solid != null) {
                          foreach (Face face in (geoObj as Solid).Faces) {
                            try
                            // PlanarFaces bestimmen, welche sich mit der Linie schneiden - nur das geht
                            // der übergebene PointX ist die Schnittstelle --> wird später für Z-wert benutzt
                            {
                              if (face is PlanarFace) {
                                IntersectionResultArray resultArray;
                                (face as PlanarFace).Intersect(refLinie, out resultArray);
                                if (resultArray != null && !resultArray.IsEmpty) {
                                  foreach (IntersectionResult iRes in resultArray) {
                                    listFaces.Add(new Tuple<PlanarFace, XYZ>(face as PlanarFace, iRes.XYZPoint));
                                  }
                                }
                              }
                            }
                            catch (NullReferenceException) { }
                          }
                        }
                      }
                      // The face hit at the highest Z becomes outPlane. On equal Z the first face
                      // found is kept.
                      if (listFaces.Any()) {
                        double maxZValue = Double.MinValue;
                        foreach (var curFace in listFaces) // bestimmen (Schritt 1) die Fläche (möglicherweise der rechteckige Boden des Durchbruches in der Wand, damit später die Ausrichtung des Durchbruches virtuell erfolgen kann [outPlane])
                        {
                          if (curFace.Item2.Z > maxZValue) {
                            outPlane = curFace.Item1.GetPlane();
                            maxZValue = curFace.Item2.Z;
                          }
                        }
                      }
                    }
                  }
                }

                // The floor plane lies half a depth behind the centre and the probe top half a
                // depth in front, so the two caps are one depth apart. Example: centre (0,0,0),
                // facing (1,0,0), depth 0.5 gives a floor at x=-0.25 and a top at x=0.25.
                Plane floorPlane = Plane.CreateByOriginAndBasis(openingFamInstPos - calcFacingOrientation * (depth / 2), NormOfRef, HandOriantation);
                openingFamInstPos += calcFacingOrientation * (depth / 2);

                Plane openingsPlanePosOri = Plane.CreateByOriginAndBasis(openingFamInstPos, NormOfRef, HandOriantation);

                // Arcs in BasisZ-Richtung
                List<CurveLoop> curveLoops = new List<CurveLoop>();
                CurveLoop loop = new CurveLoop();

                // Two half arcs of radius 20 feet form one closed circle in the probe plane.
                // Extruded against the normal by the depth, they give a cylinder 40 feet across
                // running from the top plane back to the floor plane.
                Arc arc1 = Arc.Create(openingsPlanePosOri, 20.0, 0, Math.PI);
                Arc arc2 = Arc.Create(openingsPlanePosOri, 20.0, Math.PI, Math.PI * 2);

                loop.Append(arc1);
                loop.Append(arc2);
                curveLoops.Add(loop);

                Plane pl = curveLoops[0].GetPlane();


                // Extents start inverted, so the first projected point sets both the minimum and
                // the maximum.
                double xMin = Double.MaxValue;
                double yMin = Double.MaxValue;
                double xMax = Double.MinValue;
                double yMax = Double.MinValue;


                Solid openingSolid = GeometryCreationUtilities.CreateExtrusionGeometry(curveLoops, openingsPlanePosOri.Normal.Negate(), depth);
                List<FaceListElement> openingFaceList = new List<FaceListElement>();

                PlanarFace topFace = null;

                PlanarFace opFace = null;

                // The cap whose normal matches the probe plane becomes topFace. The other planar
                // cap becomes opFace, and its plane replaces floorPlane. The curved side face is
                // not a PlanarFace and is ignored.
                foreach (Face face in openingSolid.Faces) {
                  PlanarFace pface = face as PlanarFace;

                  if (pface != null) {
                    if (pface.FaceNormal.IsAlmostEqualTo(openingsPlanePosOri.Normal)) {
                      topFace = pface;
                    }
                    else {
                      opFace = pface;
                      floorPlane = opFace.GetEdgesAsCurveLoops()[0].GetPlane();
                    }
                  }
                }

                try {
                  // Stays null when no channel meets the probe, in which case both usage
                  // parameters are left unchanged.
                  HashSet<string> opUse = null;

                  foreach (ElementId refElemId in referencedElem) {
                    if (refElemId != ElementId.InvalidElementId) {
                      Element elem = doc.GetElement(refElemId);
                      // Duct insulation is not treated as a channel and never contributes faces.
                      if (elem as Autodesk.Revit.DB.Mechanical.DuctInsulation != null) {
                        continue;
                      }
                      List<Solid> solids = BrarinixSolidUtils.GetSolidIntersections(doc.Application, elem, openingSolid);
                      // A channel that does not meet the probe is skipped.
                      if (!solids.Any()) {
                        continue;
                      }

                      PlanarFace removalFace = null;
                      PlanarFace removalFace2 = null;

                      // minDiff and minDiff2 restart for each intersection solid. removalFace
                      // therefore ends as the nearest matching face of the last solid that has
                      // one, and removalFace2 likewise.
                      foreach (Solid intersect in solids) {
                        double minDiff = double.MaxValue;
                        double minDiff2 = double.MaxValue;
                        foreach (Face face in intersect.Faces) {
                          if (face.GetType() != typeof(PlanarFace)) {
                            continue;
                          }
                          PlanarFace planarface = face as PlanarFace;

                          // Faces parallel to the top cap are ranked by their distance to the top
                          // plane; faces parallel to the floor cap are ranked by their distance to
                          // the floor plane.
                          if (planarface.FaceNormal.IsAlmostEqualTo(openingsPlanePosOri.Normal)) {
                            double curDiff = Math.Abs(openingsPlanePosOri.SignedDistanceTo(planarface.Origin));
                            if (minDiff > curDiff) {
                              minDiff = curDiff;
                              removalFace = planarface;
                            }
                          }
                          else if (planarface.FaceNormal.IsAlmostEqualTo(floorPlane.Normal)) {
                            double curDiff = Math.Abs(floorPlane.SignedDistanceTo(planarface.Origin));
                            if (minDiff2 > curDiff) {
                              minDiff2 = curDiff;
                              removalFace2 = planarface;
                            }
                          }

                        }
                      }
                      // Reassigned for every intersecting channel, so only the last channel's
                      // usage set is written below.
                      opUse = OpeningUtil.GetOpeningUseSet(doc, openingFamInst);

                      // A channel contributes a pair only when both a top-side face and a
                      // floor-side face were found.
                      if (removalFace != null && removalFace2 != null) {
                        openingFaceList.Add(new FaceListElement(0.0, new List<Tuple<PlanarFace, PlanarFace>> { new Tuple<PlanarFace, PlanarFace>(removalFace, removalFace2) }));
                      }
                    }
                  }
                  // "CAx Nutzung" is written only while it is empty. "CAx_Gewerk" is overwritten
                  // every time. Both get the usage names joined by commas.
                  if (opUse != null) {
                    Parameter para = openingFamInst.LookupParameter("CAx Nutzung");
                    if (para != null) {
                      if (!para.HasValue || para.AsString() == String.Empty) {
                        openingFamInst.LookupParameter("CAx Nutzung").Set(string.Join(",", opUse.ToArray()));
                      }
                    }
                    if (openingFamInst.LookupParameter("CAx_Gewerk") != null) {
                      openingFamInst.LookupParameter("CAx_Gewerk").Set(string.Join(",", opUse.ToArray()));
                    }
                  }
                  {
                    Plane topFacePlane = null;
                    //Clean-up Top Plane 
                    if (!topFace.FaceNormal.IsAlmostEqualTo(XYZ.BasisZ) && !topFace.FaceNormal.IsAlmostEqualTo(XYZ.BasisZ.Negate()) && !topFace.YVector.IsAlmostEqualTo(XYZ.BasisZ)) {
                      XYZ yDir = XYZ.BasisZ.CrossProduct(topFace.FaceNormal).Normalize();
                      topFacePlane = Plane.CreateByOriginAndBasis(topFace.Origin, yDir, XYZ.BasisZ);
                    }
                    else {
                      topFacePlane = Plane.CreateByOriginAndBasis(topFace.Origin, topFace.XVector, topFace.YVector);
                    }
                    // The instance's rotation about its insertion point. The horizontal case uses
                    // it to measure extents in the instance's own frame.
                    Angle angleRot = Angle.FromRadians((openingFamInst.Location as LocationPoint).Rotation);
                    Vector3D vector = new Vector3D(0, 0, 0);
                    Point3D origin = topFacePlane.Origin.ToPoint3D();
                    UnitVector3D normal = topFacePlane.Normal.ToVector3D().Normalize();
                    UnitVector3D xVec = topFacePlane.XVec.ToVector3D().Normalize();
                    UnitVector3D yVec = topFacePlane.YVec.ToVector3D().Normalize();
                    UnitVector3D normalRot = normal;
                    UV origUVDiff = UV.Zero;
                    MathNet.Spatial.Euclidean.Plane rotFamInstPlane = new MathNet.Spatial.Euclidean.Plane(normal, origin);

                    foreach (FaceListElement fle in openingFaceList) {
                      // For a horizontal cap on a rotated instance, every tessellated edge point
                      // of both faces is projected onto the cap plane and rotated by the instance
                      // angle before updating the X/Y extents. The continue then skips the
                      // corner-based branch.
                      if (topFacePlane.Normal.IsAlmostEqualTo(XYZ.BasisZ) || topFacePlane.Normal.IsAlmostEqualTo(XYZ.BasisZ.Negate())) {


                        if (!VelvaTro_Utils.Util.IsZero(angleRot.Radians, 1e-05)) {
                          foreach (var facePair in fle.faces) {
                            foreach (EdgeArray edgeArray in facePair.Item1.EdgeLoops) {
                              if (edgeArray.Size > 0) {
                                foreach (Edge edge in edgeArray) {
                                  foreach (XYZ point in edge.Tessellate()) // Projektion aller Punkte im Boden auf die Originalzeichenebene
                                  {
                                    Point3D point3D = rotFamInstPlane.Project(point.ToPoint3D());

                                    point3D = point3D.Rotate(normalRot, angleRot);
                                    if (point3D.X < xMin) {
                                      xMin = point3D.X;
                                    }
                                    if (point3D.Y < yMin) {
                                      yMin = point3D.Y;
                                    }
                                    if (point3D.X > xMax) {
                                      xMax = point3D.X;
                                    }
                                    if (point3D.Y > yMax) {
                                      yMax = point3D.Y;
                                    }
                                  }
                                }
                              }
                            }
                            foreach (EdgeArray edgeArray in facePair.Item2.EdgeLoops) {
                              if (edgeArray.Size > 0) {
                                foreach (Edge edge in edgeArray) {
                                  foreach (XYZ point in edge.Tessellate()) // Projektion aller Punkte im Boden auf die Originalzeichenebene
                                  {
                                    Point3D point3D = rotFamInstPlane.Project(point.ToPoint3D());
                                    point3D = point3D.Rotate(normalRot, angleRot);
                                    if (point3D.X < xMin) {
                                      xMin = point3D.X;
                                    }
                                    if (point3D.Y < yMin) {
                                      yMin = point3D.Y;
                                    }
                                    if (point3D.X > xMax) {
                                      xMax = point3D.X;
                                    }
                                    if (point3D.Y > yMax) {
                                      yMax = point3D.Y;
                                    }
                                  }
                                }
                              }
                            }
                          }

                          continue;
                        }
                      }
                      {
                        // Otherwise only the first face pair of each element is used, and only the
                        // two UV bounding-box corners of each face are projected into the top
                        // plane's U/V coordinates.
                        PlanarFace firstPFace = fle.faces.First().Item1;
                        PlanarFace secondPFace = fle.faces.First().Item2;

                        BoundingBoxUV bb = firstPFace.GetBoundingBox();
                        {
                          XYZ firstMinP = firstPFace.Evaluate(bb.Min);
                          {
                            UV firstMin = topFacePlane.ProjectInto(firstMinP);

                            if (firstMin.U < xMin) {
                              xMin = firstMin.U;
                            }
                            if (firstMin.V < yMin) {
                              yMin = firstMin.V;
                            }
                            if (firstMin.U > xMax) {
                              xMax = firstMin.U;
                            }
                            if (firstMin.V > yMax) {
                              yMax = firstMin.V;
                            }

                            XYZ firstMaxP = firstPFace.Evaluate(bb.Max);
                            UV firstMax = topFacePlane.ProjectInto(firstMaxP);
                            if (firstMax.U < xMin) {
                              xMin = firstMax.U;
                            }
                            if (firstMax.V < yMin) {
                              yMin = firstMax.V;
                            }
                            if (firstMax.U > xMax) {
                              xMax = firstMax.U;
                            }
                            if (firstMax.V > yMax) {
                              yMax = firstMax.V;
                            }

                            bb = secondPFace.GetBoundingBox();
                            XYZ secondMinP = secondPFace.Evaluate(bb.Min);
                            UV secondMin = topFacePlane.ProjectInto(secondMinP);

                            if (secondMin.U < xMin) {
                              xMin = secondMin.U;
                            }
                            if (secondMin.V < yMin) {
                              yMin = secondMin.V;
                            }
                            if (secondMin.U > xMax) {
                              xMax = secondMin.U;
                            }
                            if (secondMin.V > yMax) {
                              yMax = secondMin.V;
                            }


                            XYZ secondMaxP = secondPFace.Evaluate(bb.Max);
                            UV secondMax = topFacePlane.ProjectInto(secondMaxP);

                            if (secondMax.U < xMin) {
                              xMin = secondMax.U;
                            }
                            if (secondMax.V < yMin) {
                              yMin = secondMax.V;
                            }
                            if (secondMax.U > xMax) {
                              xMax = secondMax.U;
                            }
                            if (secondMax.V > yMax) {
                              yMax = secondMax.V;
                            }
                          }
                        }
                      }
                    }

                    double openingWidth;
                    double openingHeight = 0;
                    // Turns the 2D extents plus the configured offsets into final width (openingWidth)
                    // and height (openingHeight); the rules for that are in CreateOpening.
                    CreateOpening.GetOpeningDimensions(doc, xMin, xMax, yMin, yMax, offsetX, offsetY, out openingWidth, out openingHeight);

                    // Distance between the top and the other cap, which equals the probe depth.
                    double distanceOrig = Math.Abs(topFacePlane.SignedDistanceTo(opFace.Origin));

                    // Centre of the extents. Example: xMin=-1, xMax=3, yMin=0, yMax=2 gives (1,1).
                    UV origin2DCenter = new UV(xMin, yMin) + .5 * (new UV(xMax, yMax) - new UV(xMin, yMin));
                    XYZ zLocTrans = XYZ.Zero;
                    if (topFacePlane.Normal.IsAlmostEqualTo(XYZ.BasisZ) || topFacePlane.Normal.IsAlmostEqualTo(XYZ.BasisZ.Negate())) {
                      if (!VelvaTro_Utils.Util.IsZero(angleRot.Radians, 1e-05)) {
                        // In the rotated horizontal case the centre is in the rotated frame. It is
                        // shifted half a depth along opFace's normal and then rotated back by the
                        // negative angle about the cap normal through the origin.
                        zLocTrans = new XYZ(origin2DCenter.U, origin2DCenter.V, 0) + distanceOrig * .5 * opFace.FaceNormal;
                        zLocTrans = Transform.CreateRotation(normal.ToXYZ(), -angleRot.Radians).OfPoint(zLocTrans);
                      }
                      else {
                        // Evaluate maps the 2D centre into model space. Half the cap distance
                        // along opFace's normal moves it from the top plane toward the other cap.
                        zLocTrans = topFacePlane.Evaluate(origin2DCenter) + distanceOrig * .5 * opFace.FaceNormal;
                      }
                    }
                    else {
                      zLocTrans = topFacePlane.Evaluate(origin2DCenter) + distanceOrig * .5 * opFace.FaceNormal;
                    }
                    if (outPlane != null) {
                      Line.CreateUnbound(zLocTrans, XYZ.BasisZ);
                      // The vertical line through zLocTrans meets outPlane at parameter t = (O -
                      // P)·n / (Z·n). Only Z is taken from that point. Example: a horizontal
                      // outPlane at z=3 and P at z=1 give t=2 and a new Z of 3.
                      XYZ p3 = ((outPlane.Origin - zLocTrans).DotProduct(outPlane.Normal) / (XYZ.BasisZ
                          .DotProduct(outPlane.Normal))) * XYZ.BasisZ
                          + zLocTrans;

                      double outPlaneTilt = Math.Acos((outPlane.Normal.Negate()).DotProduct(XYZ.BasisZ.Negate()));

                      zLocTrans = new XYZ(zLocTrans.X, zLocTrans.Y, p3.Z);
                    }
                    if (lvl != null) {
                      // Z becomes the height above the opening's level. Example: elevation 10 and
                      // model Z 13 give 3, which also becomes wallHeight.
                      wallHeight = zLocTrans.Z - lvl.Elevation;
                      zLocTrans = new XYZ(zLocTrans.X, zLocTrans.Y, wallHeight);
                    }

                    if (openingFamInst.LookupParameter("OKB_zu_Achse") != null) {
                      double height = openingFamInst.LookupParameter("OKB_zu_Achse").AsDouble();
                      // "OKB_zu_Achse" receives the level-relative Z computed above.
                      openingFamInst.LookupParameter("OKB_zu_Achse").Set(zLocTrans.Z);
                    }

                    if (openingFamInst.LookupParameter("Breite_Obj") != null) {
                      // Width and height from GetOpeningDimensions go to both parameter naming
                      // schemes, each only when the parameter exists.
                      openingFamInst.LookupParameter("Breite_Obj").Set(openingWidth);
                    }
                    if (openingFamInst.LookupParameter("Tiefe_Obj") != null) {
                      openingFamInst.LookupParameter("Tiefe_Obj").Set(openingHeight);
                    }

                    if (openingFamInst.LookupParameter("Trassenbreite") != null) {
                      openingFamInst.LookupParameter("Trassenbreite").Set(openingWidth);
                    }

                    if (openingFamInst.LookupParameter("Trassenhöhe") != null) {
                      openingFamInst.LookupParameter("Trassenhöhe").Set(openingHeight);
                    }

                    (openingFamInst.Location as LocationPoint).Point = zLocTrans;
                    if (openingFamInst.LookupParameter("Versatz") != null) {
                      // "Versatz" receives the same level-relative height as the location Z.
                      openingFamInst.LookupParameter("Versatz").Set(wallHeight);
                    }
                  }
                }
                catch (Exception exc) {
                  // Any failure while intersecting or resizing is traced with a timestamp. The
                  // opening keeps the changes made so far, and the loop moves on to the next id.
                  System.Diagnostics.Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                  System.Diagnostics.Trace.Indent();
                  System.Diagnostics.Trace.WriteLine(exc.StackTrace);
                  System.Diagnostics.Trace.Unindent();
                  System.Diagnostics.Trace.Flush();
                }
              }
              //naechster Element
            }
          }
        }
      }
    }
    /// <summary>
    /// Looks for the angular extent of the channel cross-sections around the centre of a curved
    /// wall. Each channel intersection is cut to the part below the insertion point, and its
    /// upward-facing faces are scanned for points. The extremes, widened by the configured X offset
    /// along the arc, give edge directions and an insertion point whose Z is the middle of the
    /// intersection heights.
    /// </summary>
    private static void CreateCurvedWallOpening(FamilyInstance opening, IList<ElementId> chList) {
      Transform openingTrans = Transform.Identity;
      Document doc = opening.Document;
      XYZ minPoint = XYZ.Zero;
      XYZ maxPoint = XYZ.Zero;
      XYZ minPointCenter = XYZ.Zero;
      XYZ maxPointCenter = XYZ.Zero;
      XYZ newInsertionPoint = XYZ.Zero;


      double maxAngle = Double.MinValue;
      double minAngle = Double.MaxValue;
      double minAngleDown = Double.MaxValue;
      double maxAngleDown = Double.MinValue;

      double dFHminAngle = Double.MaxValue;
      double dFHmaxAngle = Double.MinValue;

      double maxHeight = double.MinValue;
      double minHeight = double.MaxValue;



      openingTrans = Transform.Identity;
      Level openingLevel = doc.GetElement(opening.LevelId) as Level;
      double radius = opening.LookupParameter("Radius_Wand_Achse").AsDouble();

      XYZ openingFacingOri = opening.FacingOrientation;
      XYZ openingPos = (opening.Location as LocationPoint).Point;
      // Centre of the wall arc, found by stepping back from the insertion point along the facing
      // by the radius. Example: position (10,0,0), facing (1,0,0), radius 10 gives (0,0,0).
      XYZ openingDirRotPoint = openingPos - openingFacingOri * radius;
      Solid intersectionIntersection = null;
      List<ElementId> OpeningList = new List<ElementId>();

      foreach (ElementId chConnId in chList) {
        Element chSystem = doc.GetElement(chConnId);
        LocationCurve chSystemLocation ;
        chSystemLocation = chSystem.Location as LocationCurve;
        OpeningList.Add(chSystem.Id);



        // The Z range is taken from the first edge loop of every face of each intersection, before
        // any cut.
        foreach (Solid solid in BrarinixSolidUtils.GetSolidIntersections(doc.Application, chSystem, intersectionIntersection)) {
          foreach (Face face in solid.Faces) {// obere und untere Koordinaten der Achsenverschiebung
            foreach (Edge edge in face.EdgeLoops[0])
            {
              foreach (XYZ ed1 in edge.Tessellate())
              {
                if (maxHeight < ed1.Z)
                {
                  maxHeight = ed1.Z;
                }
                if (minHeight > ed1.Z)
                {
                  minHeight = ed1.Z;
                }
              }
            }

          }




          Plane pl = Plane.CreateByNormalAndOrigin(XYZ.BasisZ.Negate(), openingPos);

          // CutWithHalfSpace keeps the side of the plane its normal points to. With the normal -Z,
          // that is the part below the insertion point.
          Solid cutSolid = BooleanOperationsUtils.CutWithHalfSpace(solid, pl);

          Plane heightPl = Plane.CreateByNormalAndOrigin(XYZ.BasisZ, new XYZ(0, 0, openingLevel.Elevation));
          foreach (Face face in cutSolid.Faces) {
            if (face is PlanarFace) {
              PlanarFace planarFace = face as PlanarFace;
              UV projectedUV = Plane.CreateByNormalAndOrigin(planarFace.FaceNormal, planarFace.Origin).ProjectInto(openingPos);
              IntersectionResult result;
              face.IsInside(projectedUV, out result);

              // Only upward-facing planar faces of the cut solid contribute points. Their points
              // are projected onto the level elevation before measuring angles.
              if (projectedUV != null && planarFace.FaceNormal.IsAlmostEqualTo(XYZ.BasisZ)) {
                foreach (Edge edge in face.EdgeLoops[0]) {
                  foreach (XYZ point in edge.Tessellate()) {
                    XYZ projPoint = heightPl.ProjectOnto(point);

                    // Atan2 gives the angle of each point around the wall centre, in the range -π
                    // to π.
                    double curAngle = Math.Atan2((projPoint - openingDirRotPoint).Y, (projPoint - openingDirRotPoint).X);

                    if (maxAngle < curAngle) {
                      maxAngle = curAngle;
                      maxPoint = projPoint;
                    }
                    if (minAngle > curAngle) {
                      minAngle = curAngle;
                      minPoint = projPoint;
                    }
                    // Also tracks the smallest angle above π/2 and the largest below -π/2. These
                    // are the inner ends of point groups lying on either side of the ±π seam.
                    if (Math.PI / 2 < curAngle && dFHminAngle > curAngle) {
                      dFHminAngle = curAngle;
                      maxPointCenter = projPoint;

                    }
                    if (-Math.PI / 2 > curAngle && dFHmaxAngle < curAngle) {
                      dFHmaxAngle = curAngle;

                      minPointCenter = projPoint;
                    }
                  }
                }
              }
            }
          }
        }
      }

      bool between180wall = false;

      // When points lie on both sides of the seam, those inner ends become the edges. Example:
      // angles 120°, 170°, -170°, -120° give plain extremes of -170° and 170°, but this branch
      // takes -120° and 120°, spanning the seam.
      if (dFHminAngle < Double.MaxValue
        && dFHminAngle > Math.PI / 2
        && dFHmaxAngle > Double.MinValue
        && dFHmaxAngle < -Math.PI / 2)
      {
        minPoint = minPointCenter;
        maxPoint = maxPointCenter;
        between180wall = true;
      }

      double OpDist = Data.OpeningOffsetX_WD;

      double openingBottomHeight = (minAngleDown + maxAngleDown) / 2;
      XYZ minPointDir = (minPoint - openingDirRotPoint).Normalize();
      XYZ maxPointDir = (maxPoint - openingDirRotPoint).Normalize();
      // The angle a chord of length OpDist subtends at radius r. Example: OpDist 1 and r 10 give
      // 2·asin(0.05), about 0.100 rad.
      double deltaAngleMinPoint = 2 * Math.Asin(OpDist / 2 / (minPoint - openingDirRotPoint).GetLength());

      // The sign is negated in every case except when minPointDir has a non-positive Y and X and
      // the points span the seam. Math.Sign of 0 is 0, so a zero Y goes to the later branches.
      if (Math.Sign(minPointDir.Y) == 1) {
        if (Math.Sign(minPointDir.X) == -1) {
          deltaAngleMinPoint *= -1;
        }
        else {
          deltaAngleMinPoint *= -1;
        }
      }
      else if (Math.Sign(minPointDir.X) == 1) {
        deltaAngleMinPoint *= -1;
      }
      else {
        if (between180wall == false) {
          deltaAngleMinPoint *= -1;
        };


      }

      // Rotates the min edge point about the vertical axis through the wall centre by the chord
      // angle.
      Transform rotTransMinPoint = Transform.CreateRotationAtPoint(XYZ.BasisZ, deltaAngleMinPoint, openingDirRotPoint);
      XYZ rotatedMinPointDir = openingBottomHeight * (rotTransMinPoint.OfPoint(minPoint) - openingDirRotPoint).Normalize();
      double deltaAngleMaxPoint = 2 * Math.Asin(OpDist / 2 / (maxPoint - openingDirRotPoint).GetLength());

      // The sign is negated in every case except when maxPointDir points up-left (positive Y,
      // negative X) and the points span the seam. The rotation below then uses the opposite sign.
      if (Math.Sign(maxPointDir.Y) == 1) {
        if (Math.Sign(maxPointDir.X) == -1) {
          if (between180wall == false) {
            deltaAngleMaxPoint *= -1;
          }
        }
        else {
          deltaAngleMaxPoint *= -1;
        }
      }
      else if (Math.Sign(maxPointDir.X) == 1) {
        deltaAngleMaxPoint *= -1;
      }
      else {
        deltaAngleMaxPoint *= -1;
      }

      Transform rotTransMaxPoint = Transform.CreateRotationAtPoint(XYZ.BasisZ, -deltaAngleMaxPoint, openingDirRotPoint);
      XYZ rotatedMaxPointDir = openingBottomHeight * (rotTransMaxPoint.OfPoint(maxPoint) - openingDirRotPoint).Normalize();
      double chord = rotatedMinPointDir.DistanceTo(rotatedMaxPointDir);
      XYZ minDir = openingBottomHeight * (minPoint - openingDirRotPoint).Normalize();
      XYZ maxDir = openingBottomHeight * (maxPoint - openingDirRotPoint).Normalize();
      // Points along the bisector of the min and max edge directions as seen from the wall centre.
      XYZ resultRot = openingBottomHeight * (minDir + maxDir).Normalize();
      newInsertionPoint = openingDirRotPoint + resultRot;
      // The insertion point keeps its plan position and takes the middle of the Z range found in
      // the channel intersections.
      newInsertionPoint = new XYZ(newInsertionPoint.X, newInsertionPoint.Y, (maxHeight + minHeight) / 2);
    }

  }
}
