/*
 * Revit external application that picks a resource language and a thread UI culture from Revit's
 * language at startup. It then loads per-user settings from a registry key into the static Data
 * store, writing defaults first when the key is missing or its stored timestamp differs from the
 * constant here. It also resolves paths relative to the assembly, subscribes document and view
 * event handlers, and builds the ribbon. OnShutdown removes the opened, closing and view handlers.
 * Static helpers reorder ribbon panels from a config file beside the assembly, open licensing
 * dialogs and report license validity. The path properties and LgType are filled in OnStartup, so
 * code reading them depends on startup having run.
 */
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Resources;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.DB.Visual;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.ApplicationServices;

using System.Windows.Forms;
using System.Collections.Generic;
using FenroNor.Swp;
using System.Globalization;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Threading;
using FenroNor.PlantToolsCommon;
using System.Linq;
using System.Configuration;
using Autodesk.Windows;
using System;
using Autodesk.Revit.DB.Events;

namespace DalroMex
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]
    public partial class App : IExternalApplication
    {
        /// <summary>
        /// Full path of the loaded add-in assembly; the icon folder and the install root are
        /// derived from it.
        /// </summary>
        static private string AddInPath = typeof(App).Assembly.Location;
        static private string ButtonIconsFolder = Path.GetDirectoryName(AddInPath);
        /// <summary>
        /// Version marker for the registry settings; a stored value that differs from this one
        /// makes startup discard the settings and write defaults again.
        /// </summary>
        private const int timestamp = 20160211;
        /// <summary>
        /// Static handle to the running instance, assigned during OnStartup so static code can
        /// reach it.
        /// </summary>
        internal static App thisApp;
        /// <summary>
        /// Win32 INI-file functions from kernel32; SetLastError lets a caller read the failure code
        /// through Marshal.GetLastWin32Error.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        internal static extern bool WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString, string lpFileName);
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        internal static extern uint GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, string lpReturnedString, uint nSize, string lpFileName);
        public static Guid Named_guid = Guid.Empty;

        public static string RaldeRioPath { get; private set; }
        public static string RaldeRioFamilyPath { get; private set; }
        public static string RaldeRioTemplatePath { get; private set; }
        public static string LogConfigFile { get; private set; }
        public static string FileVersion { get; }
        public static string ConfigDBFilePath { get; set; }
        /// <summary>
        /// Revit's UI language as captured at startup; it is the value to pass to SetSwpLanguage.
        /// </summary>
        public static LanguageType LgType { get; private set; }

        /// <summary>
        /// Runs once when Revit loads the add-in. Language and culture setup, settings loading and
        /// event subscription share one try block, so an exception there shows the full exception
        /// text and returns Failed without building the ribbon. Registry problems are caught in
        /// their own inner block and only traced, so startup continues past them.
        /// </summary>
        public Result OnStartup(UIControlledApplication application)
        {
            try
            {
                Language language = Language.German;
                LanguageType lgtype = application.ControlledApplication.Language;
                LgType = lgtype;
                System.Diagnostics.Trace.WriteLine("LgType: " + lgtype.ToString());
                // Only the two English variants select English resources; every other language,
                // French and Italian included, gets German resources even though LanguageCode
                // gives those two their own cultures.
                if (lgtype == LanguageType.English_USA || lgtype == LanguageType.English_GB)
                {
                    language = Language.English;
                }
                else
                {
                    language = Language.German;
                }

                Swp.SetResourcesLanguage(language);
                try
                {
                    // The culture is chosen separately from the resource language. For example,
                    // Spanish gets German resources at the line above but an en-US culture here.
                    Data.Language = App.LanguageCode(lgtype);
                }
                catch (Exception)
                {
                    // default German
                    Data.Language = Thread.CurrentThread.CurrentUICulture = new CultureInfo("de-DE");
                }
                System.Diagnostics.Trace.WriteLine("Language: " + Data.Language.Name);
                // Applied again after the try, so the UI culture on the startup thread matches
                // Data.Language whichever branch set it.
                Thread.CurrentThread.CurrentUICulture = Data.Language;

                App.thisApp = this;

                // Goes one level above the assembly folder. For an assembly in X\bin, the database
                // path is X\ConfigurationData.db3.
                ConfigDBFilePath = Path.Combine(Directory.GetParent(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)).FullName, "ConfigurationData.db3");

                // Same parent folder as the database: the directory above the one holding the
                // assembly.
                RaldeRioPath = Directory.GetParent(App.ButtonIconsFolder).FullName;

                Manager.LicenseInfo();

                try
                {
                    //get configuration from registry
                    RegistryKey reg = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2020\MagicWall\Parameter", true);
                    if (reg != null)
                    {
                        // A missing timestamp, or one unequal to the constant, deletes the whole
                        // parent settings tree. Reopening then yields null, so the default block
                        // below runs. A non-integer timestamp makes int.Parse throw, which the
                        // catch below traces, and the rest of the settings load is skipped.
                        if (reg.GetValue("timestamp") == null || timestamp != int.Parse(reg.GetValue("timestamp").ToString()))
                        {
                            Registry.CurrentUser.DeleteSubKeyTree(@"SOFTWARE\RALDERIO\REVIT\2020\MagicWall");
                            reg = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2020\MagicWall\Parameter", true);
                        }
                    }
                    // Reached for a first run or right after a version mismatch; it creates the
                    // key and writes a complete default set.
                    if (reg == null)
                    {
                        reg = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\RALDERIO\REVIT\2020\MagicWall\Parameter");
                        //valori di default
                        string wallParam = DateTime.Now.ToString("dd-ss-mm-HH-MM-yy");
                        // Current local time formatted as day, seconds, minutes, hour, month and
                        // two-digit year; in .NET patterns "mm" is minutes and "MM" is month.
                        reg.SetValue("wallParam", wallParam, RegistryValueKind.String);
                        reg.SetValue("timestamp", timestamp, RegistryValueKind.DWord);
                        reg.SetValue("decimalSymbolType", "DST_DOT", RegistryValueKind.String);
                        reg.SetValue("wallSelectionType", 0, RegistryValueKind.DWord);
                        reg.SetValue("windowSelectionType", 0, RegistryValueKind.DWord);
                        reg.SetValue("doorSelectionType", 1, RegistryValueKind.DWord);
                        // Lengths are stored in feet in the current culture's number format, as the
                        // settings are saved and read; the trailing notes give metres,
                        // e.g. 2 m / 0.3048 = 6.56167979002625 ft.
                        reg.SetValue("doorHeadheight", 0.0328083989501312.ToString(), RegistryValueKind.String); //0.01
                        reg.SetValue("doorFloorHeight", 0.0.ToString(), RegistryValueKind.String);
                        reg.SetValue("windowHeadheight", 2.95275590551181.ToString(), RegistryValueKind.String); //0.9  
                        reg.SetValue("wallHeight", 0.0.ToString(), RegistryValueKind.String);
                        reg.SetValue("doorHeight", 6.56167979002625.ToString(), RegistryValueKind.String); //2 
                        reg.SetValue("windowHeight", 4.13385826771654.ToString(), RegistryValueKind.String); //1.26
                        reg.SetValue("creationLevel", "0", RegistryValueKind.String);
                        reg.SetValue("materialName", "", RegistryValueKind.String);
                        reg.SetValue("windowsFamilyName", "", RegistryValueKind.String);
                        reg.SetValue("windowsFamilySymbolName", "", RegistryValueKind.String);
                        reg.SetValue("doorsFamilyName", "", RegistryValueKind.String);
                        reg.SetValue("doorsFamilySymbolName", "", RegistryValueKind.String);
                        reg.SetValue("doorsFamilySymbolName", "", RegistryValueKind.String);
                        // This default comes from Data's current NoPolylines value, not from a
                        // literal, stored as 1 or 0.
                        reg.SetValue("noPolylines", Data.NoPolylines ? 1 : 0, RegistryValueKind.DWord);
                        reg.SetValue("insideWall", 0, RegistryValueKind.DWord);
                        reg.SetValue("outsideWall", 1, RegistryValueKind.DWord);
                    }

                    // Family and template folders start from fixed defaults. When the version key
                    // has a DataDir value, both are rebuilt under it: a DataDir of D gives
                    // D\Familien\DE and D\Vorlage\DE.
                    RegistryKey regUpdate = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2020", true);
                    RaldeRioFamilyPath = @"C:\Users\Public\Documents\RaldeRio\RV2020\Familien\DE";
                    RaldeRioTemplatePath = @"C:\Users\Public\Documents\RaldeRio\RV2020\Vorlage\DE";
                    if (regUpdate != null && regUpdate.GetValue("DataDir") != null)
                    {
                        string dataDir = regUpdate.GetValue("DataDir").ToString();
                        RaldeRioFamilyPath = dataDir + @"\Familien\DE";
                        RaldeRioTemplatePath = dataDir + @"\Vorlage\DE";
                    }

                    // Defaults just written are read back through the same code, so Data holds
                    // either the saved or the default values. Each value is applied only when
                    // present. A value that fails to parse still overwrites its Data field,
                    // because TryParse sets its out argument to 0 on failure.
                    if (reg != null)
                    {
                        int valint = 0;
                        double val = 0;
                        if (reg.GetValue("doorsFamilyName") != null)
                        {
                            Data.DoorsFamilyName = reg.GetValue("doorsFamilyName").ToString();
                        }
                        if (reg.GetValue("doorsFamilySymbolName") != null)
                        {
                            Data.DoorsFamilySymbolName = reg.GetValue("doorsFamilySymbolName").ToString();
                        }
                        if (reg.GetValue("windowsFamilyName") != null)
                        {
                            Data.WindowsFamilyName = reg.GetValue("windowsFamilyName").ToString();
                        }
                        if (reg.GetValue("windowsFamilySymbolName") != null)
                        {
                            Data.WindowsFamilySymbolName = reg.GetValue("windowsFamilySymbolName").ToString();
                        }
                        if (reg.GetValue("doorSelectionType") != null)
                        {
                            int.TryParse(reg.GetValue("doorSelectionType").ToString(), out valint);
                            Data.DoorSelectionType = valint;
                        }
                        if (reg.GetValue("doorHeadheight") != null)
                        {
                            // double.TryParse uses the current thread culture, the one the
                            // values were written in.
                            double.TryParse(reg.GetValue("doorHeadheight").ToString(), out val);
                            Data.DoorHeadheight = val;
                        }
                        if (reg.GetValue("doorFloorHeight") != null)
                        {
                            double.TryParse(reg.GetValue("doorFloorHeight").ToString(), out val);
                            Data.DoorFloorHeight = val;
                        }
                        if (reg.GetValue("doorHeight") != null)
                        {
                            double.TryParse(reg.GetValue("doorHeight").ToString(), out val);
                            Data.DoorHeight = val;
                        }
                        if (reg.GetValue("windowSelectionType") != null)
                        {
                            int.TryParse(reg.GetValue("windowSelectionType").ToString(), out valint);
                            Data.WindowSelectionType = valint;
                        }
                        if (reg.GetValue("windowHeadheight") != null)
                        {
                            double.TryParse(reg.GetValue("windowHeadheight").ToString(), out val);
                            Data.WindowHeadheight = val;
                        }
                        if (reg.GetValue("wallHeight") != null)
                        {
                            double.TryParse(reg.GetValue("wallHeight").ToString(), out val);
                            Data.WallHeight = val;
                        }
                        if (reg.GetValue("windowHeight") != null)
                        {
                            double.TryParse(reg.GetValue("windowHeight").ToString(), out val);
                            Data.WindowHeight = val;
                        }
                        if (reg.GetValue("wallSelectionType") != null)
                        {
                            int.TryParse(reg.GetValue("wallSelectionType").ToString(), out valint);
                            Data.WallSelectionType = valint;
                        }
                        // The start and stop level names are not among the defaults written above,
                        // so after a reset Data keeps whatever values it already held.
                        if (reg.GetValue("startLevelName") != null)
                        {
                            Data.StartLevelName = reg.GetValue("startLevelName").ToString();
                        }
                        if (reg.GetValue("stopLevelName") != null)
                        {
                            Data.StopLevelName = reg.GetValue("stopLevelName").ToString();
                        }
                        if (reg.GetValue("materialName") != null)
                        {
                            Data.MaterialName = reg.GetValue("materialName").ToString();
                        }
                        if (reg.GetValue("noPolylines") != null)
                        {
                            int.TryParse(reg.GetValue("noPolylines").ToString(), out valint);
                            // Only a stored 1 means true; 0, any other number and unparsable text
                            // all give false. The two wall flags below follow the same rule.
                            Data.NoPolylines = (valint == 1);
                        }
                        if (reg.GetValue("insideWall") != null)
                        {
                            int.TryParse(reg.GetValue("insideWall").ToString(), out valint);
                            Data.InsideWall = (valint == 1);
                        }
                        if (reg.GetValue("outsideWall") != null)
                        {
                            int.TryParse(reg.GetValue("outsideWall").ToString(), out valint);
                            Data.OutsideWall = (valint == 1);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Trace output is flushed right away, so the stack trace is recorded even if
                    // Revit ends soon after.
                    Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                    Trace.Indent();
                    {
                        Trace.WriteLine(ex.StackTrace);
                        Trace.Flush();
                    }
                    Trace.Unindent();
                }

                // New and opened documents share one handler, so setup done on open also runs for
                // newly created documents.
                application.ControlledApplication.DocumentCreated += new EventHandler<DocumentCreatedEventArgs>(AppEventHandler.AppEvent_DocumentOpened_Handler);
                application.ControlledApplication.DocumentOpened += new EventHandler<DocumentOpenedEventArgs>(AppEventHandler.AppEvent_DocumentOpened_Handler);
                application.ControlledApplication.DocumentClosing += new EventHandler<Autodesk.Revit.DB.Events.DocumentClosingEventArgs>(AppEventHandler.AppEvent_DocumentClosing_Handler);

                application.ViewActivated += new EventHandler<Autodesk.Revit.UI.Events.ViewActivatedEventArgs>(AppEventHandler.AppEvent_ViewActivated_Handler);
            }
            catch (Exception e)
            {
                // Shows the full exception text, stack included, and tells Revit the add-in failed
                // to start.
                MessageBox.Show(e.ToString());
                return Result.Failed;
            }
            try
            {
                // Runs only after settings and events are set up. If it throws, the event handlers
                // subscribed above stay attached while Failed is returned.
                CreateRibbonPanel(application);
                return Result.Succeeded;
            }
            catch (Exception ex1)
            {
                MessageBox.Show(ex1.ToString(),"RALDERIO Tools");
                return Result.Failed;
            }
        }

        public Result OnShutdown(UIControlledApplication application)
        {
            try
            {
                // Removing with a new delegate works because delegates compare equal when their
                // method and target match, so the subscription made at startup is removed.
                application.ControlledApplication.DocumentOpened -= new EventHandler<DocumentOpenedEventArgs>(AppEventHandler.AppEvent_DocumentOpened_Handler);
                application.ControlledApplication.DocumentClosing -= new EventHandler<Autodesk.Revit.DB.Events.DocumentClosingEventArgs>(AppEventHandler.AppEvent_DocumentClosing_Handler);

                application.ViewActivated -= new EventHandler<Autodesk.Revit.UI.Events.ViewActivatedEventArgs>(AppEventHandler.AppEvent_ViewActivated_Handler);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                {
                    Trace.WriteLine(ex.StackTrace);
                    Trace.Flush();
                }
                Trace.Unindent();
                return Result.Failed;
            }

            return Result.Succeeded;
        }

        /// <summary>
        /// Maps Revit's language to a formatting culture: German, French and Italian get their own
        /// cultures and the listed others share en-US. A language not listed gets null.
        /// </summary>
        private static CultureInfo LanguageCode(LanguageType lt)
        {
            CultureInfo cul = null;
            switch (lt)
            {
                case LanguageType.German:
                    cul = new CultureInfo("de-DE");
                    break;
                case LanguageType.English_USA:
                case LanguageType.Spanish:
                case LanguageType.Dutch:
                case LanguageType.Chinese_Simplified:
                case LanguageType.Chinese_Traditional:
                case LanguageType.Japanese:
                case LanguageType.Korean:
                case LanguageType.Russian:
                case LanguageType.Czech:
                case LanguageType.Polish:
                case LanguageType.Hungarian:
                case LanguageType.Brazilian_Portuguese:
                case LanguageType.English_GB:
                    cul = new CultureInfo("en-US");
                    break;
                case LanguageType.French:
                    cul = new CultureInfo("fr-FR");
                    break;
                case LanguageType.Italian:
                    cul = new CultureInfo("it-IT");
                    break;
                default:
                    break;
            }
            return cul;
        }

        /// <summary>
        /// Applies the same English-or-German rule used in OnStartup; every non-English language
        /// falls back to German resources.
        /// </summary>
        public static void SetSwpLanguage(LanguageType LgType)
        {
            Language language = Language.German;
            if (LgType == LanguageType.English_USA || LgType == LanguageType.English_GB)
            {
                language = Language.English;
            }
            else
            {
                language = Language.German;
            }

            // Sets the resource language without changing the thread culture or Data.Language,
            // unlike OnStartup.
            Swp.SetResourcesLanguage(language);
        }

        static public void ShowLicensingForm()
        {
            // The trial-expired message is hidden before the licensing form is shown, the same
            // step LicenseDialog takes before activation.
            LicenseManager licenseManager = Manager.Instance.License;
            licenseManager.HideTrialExpiredMessage = true;
            licenseManager.ShowLicensingForm();
        }

        /// <summary>
        /// Reorders the panels on the ribbon tab whose Id matches the resource tab name, following
        /// the comma-separated ApplicationList in the ProjectBoxApps section of the assembly's
        /// .config file. Panels not named in the list are dropped from the tab. For a list "A, B"
        /// and tab panels B, C, A, the tab ends with A, B.
        /// </summary>
        public static void RegisterPanel()
        {
            try
            {
                // The configuration file is the assembly path with ".config" added, opened
                // directly, not the host process's own configuration file.
                var myConfiguration = ConfigurationManager.OpenMappedExeConfiguration(new ExeConfigurationFileMap { ExeConfigFilename = typeof(App).Assembly.Location + ".config" }, ConfigurationUserLevel.None);
                var appSection = myConfiguration.GetSection("ProjectBoxApps") as AppSettingsSection;
                // A missing section or key gives a null reference here; the catch traces it and
                // returns with the ribbon unchanged.
                var value = appSection.Settings["ApplicationList"].Value;
                var applicationNames = value.Split(',');
                List<string> listName = applicationNames.Select(name => name.Trim()).ToList<string>();
                foreach (RibbonTab tab in ComponentManager.Ribbon.Tabs)
                {
                    if (tab.Id.Equals(Resources.VelvaTro.TabName, StringComparison.OrdinalIgnoreCase))
                    {
                        // One slot per list entry keeps the list order. If two panels share a
                        // name, the later one in tab order takes the slot. A name repeated in the
                        // list maps to its first position through IndexOf, so the later slot stays
                        // empty and is skipped.
                        Autodesk.Windows.RibbonPanel[] panels = new Autodesk.Windows.RibbonPanel[listName.Count];
                        foreach (Autodesk.Windows.RibbonPanel pan in tab.Panels)
                        {
                            foreach (string name in listName)
                            {
                                if (pan.Source.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                                {
                                    int idx = listName.IndexOf(name);
                                    panels[idx] = pan;
                                }
                            }
                        }

                        // The tab is emptied before re-adding, which removes every panel that did
                        // not match a list entry.
                        tab.Panels.Clear();
                        foreach (Autodesk.Windows.RibbonPanel pan in panels)
                        {
                            if (pan != null)
                            {
                                tab.Panels.Add(pan);
                            }
                        }
                        // Only the first matching tab is reordered.
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                {
                    Trace.WriteLine(ex.StackTrace);
                    Trace.Flush();
                }
                Trace.Unindent();
                return;
            }
        }

        public static void LicenseDialog()
        {
            LicenseManager licenseManager = Manager.Instance.License;
            licenseManager.HideTrialExpiredMessage = true;

            // Shows the activation form centred on the screen.
            licenseManager.Activate(true);
        }

        /// <summary>
        /// The license result comes back through the out parameter; the return value is always
        /// true.
        /// </summary>
        public static bool IsLicenseValid(out bool isValid)
        {
            {
                isValid = Manager.Instance.IsValidLicense(false);
            }

            return true;
        }


        /// <summary>
        /// Signature fits a ribbon text box's Enter-pressed event; it ignores its arguments and
        /// shows only a fixed message.
        /// </summary>
        public static void SetTextBoxValue(object sender, Autodesk.Revit.UI.Events.TextBoxEnterPressedEventArgs args)
        {
            MessageBox.Show("New wall's mark changed.", "TextBox EnterPressed Event");
        }
    }
}
