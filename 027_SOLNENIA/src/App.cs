/*
 * Loads the add-in's settings when Revit starts, keeps them in the static Data members, and writes
 * them back on shutdown. OnStartup picks a culture from Revit's language and configures log4net
 * from an XML file next to the assembly. It then opens a per-user registry key, and a key that is
 * missing or has a stored timestamp other than the constant is replaced by a new one holding
 * default values. After reading the values it stores the UI application, builds the ribbon and
 * registers ElementUpdater_HZK. OnShutdown saves the Data values under the same key and
 * unregisters the updater.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.Attributes;
using System.IO;
using VelvaTro_Utils;
using log4net;
using log4net.Config;
using System.Threading;
using Microsoft.Win32;
using System.Globalization;
using Autodesk.Revit.ApplicationServices;
using System.Windows.Forms;

namespace SOLNENIA
{
    internal partial class App : IExternalApplication
    {
        static readonly ILog logger = LogManager.GetLogger(typeof(App));
        static readonly string AddInPath = typeof(App).Assembly.Location;
        /// <summary>
        /// Folder of the add-in assembly, taken from AddInPath.
        /// </summary>
        static readonly string ButtonIconsFolder = Path.GetDirectoryName(AddInPath);
        /// <summary>
        /// Set in OnStartup before RegisterUpdater, which reads ActiveAddInId from it.
        /// </summary>
        public static UIControlledApplication MyUiControlledApplication { get; private set; }

        /// <summary>
        /// The four pipe categories whose elements can trigger the updater: curves, fittings,
        /// segments and accessories.
        /// </summary>
        internal static List<BuiltInCategory> bics = new List<BuiltInCategory>() {
            BuiltInCategory.OST_PipeCurves,
            BuiltInCategory.OST_PipeFitting,
            BuiltInCategory.OST_PipeSegments,
            BuiltInCategory.OST_PipeAccessory
        };

        /// <summary>
        /// Built once from bics and passed to both AddTrigger calls, so the updater only receives
        /// elements of these categories.
        /// </summary>
        public static ElementFilter ElmntFilter { get; } = new ElementMulticategoryFilter(bics);

        /// <summary>
        /// Version marker compared with the stored "timestamp" registry value. Any other stored
        /// value makes OnStartup delete the whole stored settings tree and write defaults.
        /// </summary>
        const int timestamp = 20160126;
        /// <summary>
        /// Created by RegisterUpdater and read by UnregisterUpdater, so registration must happen
        /// before unregistration.
        /// </summary>
        public ElementUpdater_HZK Updater_HZK { get; private set; }

        public Result OnStartup(UIControlledApplication application)
        {
            LanguageType lt = application.ControlledApplication.Language;

            // LanguageCode returns null for languages it doesn't list, and that null is assigned
            // as is. The de-DE fallback below runs only when an exception is thrown.
            try
            {
                Data.Language = LanguageCode(lt);
            }
            catch (Exception)
            {
                Data.Language = new CultureInfo("de-DE");
            }

            // The log4net configuration is read from VelvaTro.log4net.xml in the folder of the
            // executing assembly.
            XmlConfigurator.Configure(new FileInfo(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "VelvaTro.log4net.xml")));

            try
            {
                RegistryKey key = Registry.CurrentUser.OpenSubKey("SOFTWARE\\RALDERIO\\REVIT\\2020\\HZK\\Parameter", writable: true);

                if (key != null)
                {
                    // A missing timestamp, or one that differs from the constant, deletes the key
                    // tree one level above Parameter. Reopening then yields null, so the block
                    // below recreates the key with defaults. A non-numeric stored timestamp makes
                    // int.Parse throw, and the outer catch reports that and returns Failed.
                    if (key.GetValue("timestamp") == null || timestamp != int.Parse(key.GetValue("timestamp").ToString()))
                    {
                        key.Close();
                        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\\RALDERIO\\REVIT\\2020\\HZK");
                        key = Registry.CurrentUser.OpenSubKey("SOFTWARE\\RALDERIO\\REVIT\\2020\\HZK\\Parameter", writable: true);
                    }
                }

                if (key == null)
                {
                    // Defaults: selectMultiple, withBypass, bypassOnTop, selectAllWindows and
                    // autoFindPipe are on (1), linkedWindows and adjustLength are off (0), offset
                    // is "0.0" and the family name is empty. wallParam gets a name built from the
                    // current time.
                    key = Registry.CurrentUser.CreateSubKey("SOFTWARE\\RALDERIO\\REVIT\\2020\\HZK\\Parameter");
                    string name = DateTime.Now.ToString("dd-ss-mm-HH-MM-yy");
                    key.SetValue("wallParam", name, RegistryValueKind.String);
                    key.SetValue("timestamp", timestamp, RegistryValueKind.DWord);
                    key.SetValue("selectMultiple", 1, RegistryValueKind.DWord);
                    key.SetValue("withBypass", 1, RegistryValueKind.DWord);
                    key.SetValue("bypassOnTop", 1, RegistryValueKind.DWord);
                    key.SetValue("selectAllWindows", 1, RegistryValueKind.DWord);
                    key.SetValue("linkedWindows", 0, RegistryValueKind.DWord);
                    key.SetValue("adjustLength", 0, RegistryValueKind.DWord);
                    key.SetValue("autoFindPipe", 1, RegistryValueKind.DWord);
                    key.SetValue("offset", "0.0", RegistryValueKind.String);
                    key.SetValue("bypassFamilyName", string.Empty, RegistryValueKind.String);
                }

                // Each flag below follows the same pattern. An absent value takes the same default
                // used when the key is created, and a present one is true only when it parses to
                // exactly 1. TryParse writes 0 on failure, so a non-numeric value reads as false
                // and tempValue carries nothing over from the previous flag. Example: a stored 2
                // gives false.
                int tempValue = 0;

                if (key.GetValue("selectMultiple") != null)
                {
                    int.TryParse(key.GetValue("selectMultiple").ToString(), out tempValue);
                    Data.SelectMultiple = tempValue == 1;
                }
                else Data.SelectMultiple = true;


                if (key.GetValue("withBypass") != null)
                {
                    int.TryParse(key.GetValue("withBypass").ToString(), out tempValue);
                    Data.WithBypass = tempValue == 1;
                }
                else Data.WithBypass = true;

                if (key.GetValue("bypassOnTop") != null)
                {
                    int.TryParse(key.GetValue("bypassOnTop").ToString(), out tempValue);
                    Data.BypassOnTop = tempValue == 1;
                }
                else Data.BypassOnTop = true;

                if (key.GetValue("selectAllWindows") != null)
                {
                    int.TryParse(key.GetValue("selectAllWindows").ToString(), out tempValue);
                    Data.SelectAllWindows = tempValue == 1;
                }
                else Data.SelectAllWindows = true;

                if (key.GetValue("linkedWindows") != null)
                {
                    int.TryParse(key.GetValue("linkedWindows").ToString(), out tempValue);
                    Data.LinkedWindows = tempValue == 1;
                }
                else Data.LinkedWindows = false;

                if (key.GetValue("adjustLength") != null)
                {
                    int.TryParse(key.GetValue("adjustLength").ToString(), out tempValue);
                    Data.AdjustLength = tempValue == 1;
                }
                else Data.AdjustLength = false;

                if (key.GetValue("autoFindPipe") != null)
                {
                    int.TryParse(key.GetValue("autoFindPipe").ToString(), out tempValue);
                    Data.AutoFindPipe = tempValue == 1;
                }
                else Data.AutoFindPipe = true;

                if (key.GetValue("offset") != null)
                {
                    // Both reading here and writing in OnShutdown use the current culture. A
                    // string that doesn't parse leaves offset at 0.0.
                    double offset;
                    double.TryParse(key.GetValue("offset").ToString(), out offset);
                    Data.Offset = offset;
                }
                else Data.Offset = 0.0;

                if (key.GetValue("bypassFamilyName") != null)
                {
                    Data.SelectedBypassFamilyName = key.GetValue("bypassFamilyName").ToString();
                }
                else Data.SelectedBypassFamilyName = string.Empty;

                key.Close();

                // The application must be stored before RegisterUpdater runs, because that method
                // takes the add-in id from it.
                MyUiControlledApplication = application;
                CreateRibbonPanel(application);

                RegisterUpdater();

                return Autodesk.Revit.UI.Result.Succeeded;
            }
            catch (Exception ex)
            {
                // Any exception from registry access, ribbon creation or updater registration is
                // shown in a message box and reported to Revit as Failed.
                MessageBox.Show(ex.ToString(), "RALDERIO Tools");
                return Autodesk.Revit.UI.Result.Failed;
            }
        }

        public Autodesk.Revit.UI.Result OnShutdown(UIControlledApplication a)
        {
            // Writes each flag as a DWord of 1 or 0, and the offset and family name as strings,
            // under the key that OnStartup created or kept, so the next start reads them back.
            RegistryKey key = Registry.CurrentUser.OpenSubKey("SOFTWARE\\RALDERIO\\REVIT\\2020\\HZK\\Parameter", writable: true);
            Data data = new Data();

            key.SetValue("selectMultiple", (Data.SelectMultiple == true) ? 1 : 0, RegistryValueKind.DWord);
            key.SetValue("withBypass", (Data.WithBypass == true) ? 1 : 0, RegistryValueKind.DWord);
            key.SetValue("bypassOnTop", (Data.BypassOnTop == true) ? 1 : 0, RegistryValueKind.DWord);
            key.SetValue("selectAllWindows", (Data.SelectAllWindows == true) ? 1 : 0, RegistryValueKind.DWord);
            key.SetValue("linkedWindows", (Data.LinkedWindows == true) ? 1 : 0, RegistryValueKind.DWord);
            key.SetValue("adjustLength", (Data.AdjustLength == true) ? 1 : 0, RegistryValueKind.DWord);
            key.SetValue("autoFindPipe", (Data.AutoFindPipe == true) ? 1 : 0, RegistryValueKind.DWord);
            key.SetValue("offset", Data.Offset.ToString(), RegistryValueKind.String);
            key.SetValue("bypassFamilyName", Data.SelectedBypassFamilyName, RegistryValueKind.String);
            key.Close();

            // Uses the id of the updater instance that RegisterUpdater created.
            UnregisterUpdater();

            return Autodesk.Revit.UI.Result.Succeeded;
        }

        public void RegisterUpdater()
        {

            // The updater id combines this add-in's id with the GUID fixed in ElementUpdater_HZK.
            Updater_HZK = new ElementUpdater_HZK(MyUiControlledApplication.ActiveAddInId);
            ElementId eid_DuctParameter = new ElementId(-1150468);

            UpdaterRegistry.RegisterUpdater(Updater_HZK);
            // Marking it optional lets documents changed by this updater be opened without the
            // add-in and without a warning about a missing updater.
            UpdaterRegistry.SetIsUpdaterOptional(Updater_HZK.GetUpdaterId(), true);
            // Two triggers share one filter: a change of the parameter with this id, and the
            // addition of an element. Execute handles the two kinds separately and checks the same
            // parameter id.
            UpdaterRegistry.AddTrigger(Updater_HZK.GetUpdaterId(), ElmntFilter, Element.GetChangeTypeParameter(eid_DuctParameter));
            UpdaterRegistry.AddTrigger(Updater_HZK.GetUpdaterId(), ElmntFilter, Element.GetChangeTypeElementAddition());
        }

        public void UnregisterUpdater()
        {
            UpdaterRegistry.UnregisterUpdater(Updater_HZK.GetUpdaterId());
        }

        private static CultureInfo LanguageCode(LanguageType lt)
        {
            // Maps Revit's UI language to a culture: German to de-DE, French to fr-FR, Italian to
            // it-IT, the other listed languages to en-US, and any unlisted language to null. Only
            // the German branch also sets the current thread's UI culture.
            CultureInfo culture = null;

            switch (lt)
            {
                case LanguageType.German:
                    culture = Thread.CurrentThread.CurrentUICulture = new CultureInfo("de-DE");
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
                    culture = new CultureInfo("en-US");
                    break;
                case LanguageType.French:
                    culture = new CultureInfo("fr-FR");
                    break;
                case LanguageType.Italian:
                    culture = new CultureInfo("it-IT");
                    break;
            }

            return culture;
        }
    }
}
