/*
 * Starts the add-in inside Revit and loads its settings before any command runs. On startup it
 * configures logging, makes sure a per-user registry key holding the splitting settings exists,
 * copies those settings into static members of Data, and then builds the ribbon. The key is
 * rebuilt with defaults whenever its stored timestamp is missing or differs from the constant in
 * this class, so changing that constant resets every user's settings. Registry failures are only
 * logged, and startup goes on to the ribbon. Failures before that point, or while building the
 * ribbon, show a message box and report Failed to Revit.
 */
#region Namespaces
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using log4net;
using Microsoft.Win32;
using System;
using System.IO;
using System.Reflection;
using System.Windows.Controls;
using System.Windows.Forms;
#endregion

namespace SplitMEPElements
{
    [Transaction (TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]

    partial class App : IExternalApplication
    {
        #region Variables

        private static readonly ILog logger = LogManager.GetLogger(typeof(App));
        /// <summary>
        /// Version marker compared with the timestamp value in the registry; any mismatch deletes
        /// the settings key and recreates it with defaults.
        /// </summary>
        private const int timestamp = 20150412;
        static string AddInPath = typeof(App).Assembly.Location;
        /// <summary>
        /// Folder holding the add-in assembly, derived once from its location.
        /// </summary>
        static string ButtonIconsFolder = Path.GetDirectoryName(AddInPath);
        /// <summary>
        /// Set to the running instance at the very start of OnStartup, before anything can fail, so
        /// it is filled even when startup returns Failed.
        /// </summary>
        internal static App m_thisApp = null;
        private static UIControlledApplication uiControlledApplication;
        #endregion

        #region IExternalApplication Members

        public Result OnStartup(UIControlledApplication application)
        {
            m_thisApp = this;
            try
            {
                var lng = application.ControlledApplication.Language;

                // Kept in a static field so the controlled application stays reachable after this
                // call returns.
                uiControlledApplication = application;
                Data data = new Data();
                string assemblyFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

                // Logging is configured from an XML file beside the assembly before the registry
                // block, so the logger used in the inner catch already writes with this setup; an
                // exception here goes to the outer catch and aborts startup.
                log4net.Config.XmlConfigurator.Configure(new FileInfo(Path.Combine(assemblyFolder, "VelvaTro.log4net.xml")));

                try
                {
                    
                    #region Registry laden
                    // Opened writable because HandbookPath and TermsOfUsePath are written to it on
                    // every start; null means the key does not exist yet.
                    RegistryKey key = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2020\SplitMEPElements\Parameter", true);
                    if (key != null)
                    {
                        // A missing timestamp, or one unequal to the constant, marks the key as
                        // stale. int.Parse throws on a non-numeric value, which lands in the inner
                        // catch and skips the rest of the loading.
                        if ((key.GetValue("timestamp") == null) || (timestamp != int.Parse(key.GetValue("timestamp").ToString())))
                        {
                            // Deletes the whole parent tree, not just Parameter, so the reopen
                            // below returns null and the creation branch runs.
                            Registry.CurrentUser.DeleteSubKeyTree(@"SOFTWARE\RALDERIO\REVIT\2020\SplitMEPElements");
                            key = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2020\SplitMEPElements\Parameter", true);
                        }
                    }
                    if (key == null)
                    {
                        // Fresh key: every length and minimum starts as the string 0.0, every
                        // Active flag as 0, and fromStartPoint as 1, so a new install reads all
                        // categories as off and FromStartPoint as true.
                        key = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\RALDERIO\REVIT\2020\SplitMEPElements\Parameter");

                        // Stores the current local time in this fixed field order; it is written
                        // only when the key is created, never on later starts.
                        string wallParam = DateTime.Now.ToString("dd-ss-mm-HH-MM-yy");
                        key.SetValue("wallParam", wallParam, RegistryValueKind.String);
                        key.SetValue("timestamp", timestamp, RegistryValueKind.DWord);

                        key.SetValue("luftKanalSlaenge", "0.0", RegistryValueKind.String);
                        key.SetValue("luftKanalSlaengeMin", "0.0", RegistryValueKind.String);
                        key.SetValue("luftKanalActive", 0, RegistryValueKind.DWord);

                        key.SetValue("luftRohrSlaenge", "0.0", RegistryValueKind.String);
                        key.SetValue("LuftRohrSlaengeMin", "0.0", RegistryValueKind.String);
                        key.SetValue("luftRohrActive", 0, RegistryValueKind.DWord);

                        key.SetValue("wasserRohrSlaenge", "0.0", RegistryValueKind.String);
                        key.SetValue("wasserRohrSlaengeMin", "0.0", RegistryValueKind.String);
                        key.SetValue("wasserRohrActive", 0, RegistryValueKind.DWord);

                        key.SetValue("kabelKanalSlaenge", "0.0", RegistryValueKind.String);
                        key.SetValue("kabelKanalSlaengeMin", "0.0", RegistryValueKind.String);
                        key.SetValue("kabelKanalActive", 0, RegistryValueKind.DWord);

                        key.SetValue("kabelDurchfSlaenge", "0.0", RegistryValueKind.String);
                        key.SetValue("kabelDurchfSlaengeMin", "0.0", RegistryValueKind.String);
                        key.SetValue("kabelDurchfActive", 0, RegistryValueKind.DWord);

                        key.SetValue("fromStartPoint", 1, RegistryValueKind.DWord);
                    }
                    // Recomputed and overwritten on each start: the German file names are chosen
                    // when Data.Language is DEU and the _E variants otherwise, both one folder
                    // above the assembly.
                    string handBook = Path.Combine(assemblyFolder, data.Language == "DEU" ? @"..\REVIT_TOOOLBOX_Handbuch.exe" : @"..\REVIT_TOOOLBOX_Handbuch_E.exe");
                    key.SetValue("HandbookPath", handBook, RegistryValueKind.String);

                    string termsOfUse = Path.Combine(assemblyFolder, data.Language == "DEU" ? @"..\REVIT_TOOOLBOX_termsOfUse.pdf" : @"..\REVIT_TOOOLBOX_termsOfUse_E.pdf");
                    key.SetValue("TermsOfUsePath", termsOfUse, RegistryValueKind.String);

                    // Each setting follows the same pattern: reset the holder, parse only if the
                    // value exists, then assign. TryParse leaves 0 on failure, so a missing or
                    // malformed entry becomes 0.0 rather than stopping startup.
                    double value = 0d;
                    if (key.GetValue("luftKanalSlaenge") != null) { double.TryParse(key.GetValue("luftKanalSlaenge").ToString(), out value); }
                    Data.LuftKanalSlaenge = value;
                    value = 0d;
                    if (key.GetValue("luftKanalSlaengeMin") != null) { double.TryParse(key.GetValue("luftKanalSlaengeMin").ToString(), out value); }
                    Data.LuftKanalSlaengeMin = value;
                    // Flags are true only for exactly 1; 0, 2 or an unparsable value all give
                    // false.
                    int val = 0;
                    if (key.GetValue("luftKanalActive") != null) { int.TryParse(key.GetValue("luftKanalActive").ToString(), out val); }
                    Data.LuftKanalActive = val == 1;

                    value = 0d;
                    if (key.GetValue("luftRohrSlaenge") != null) { double.TryParse(key.GetValue("luftRohrSlaenge").ToString(), out value); }
                    Data.LuftRohrSlaenge = value;
                    value = 0d;
                    if (key.GetValue("luftRohrSlaengeMin") != null) { double.TryParse(key.GetValue("luftRohrSlaengeMin").ToString(), out value); }
                    Data.LuftRohrSlaengeMin = value;
                    val = 0;
                    if (key.GetValue("luftRohrActive") != null) { int.TryParse(key.GetValue("luftRohrActive").ToString(), out val); }
                    Data.LuftRohrActive = val == 1;

                    value = 0d;
                    if (key.GetValue("wasserRohrSlaenge") != null) { double.TryParse(key.GetValue("wasserRohrSlaenge").ToString(), out value); }
                    Data.WasserRohrSlaenge = value;
                    value = 0d;
                    if (key.GetValue("wasserRohrSlaengeMin") != null) { double.TryParse(key.GetValue("wasserRohrSlaengeMin").ToString(), out value); }
                    Data.WasserRohrSlaengeMin = value;
                    val = 0;
                    if (key.GetValue("wasserRohrActive") != null) { int.TryParse(key.GetValue("wasserRohrActive").ToString(), out val); }
                    Data.WasserRohrActive = val == 1;

                    value = 0d;
                    if (key.GetValue("kabelKanalSlaenge") != null) { double.TryParse(key.GetValue("kabelKanalSlaenge").ToString(), out value); }
                    Data.KabelKanalSlaenge = value;
                    value = 0d;
                    if (key.GetValue("kabelKanalSlaengeMin") != null) { double.TryParse(key.GetValue("kabelKanalSlaengeMin").ToString(), out value); }
                    Data.KabelKanalSlaengeMin = value;
                    val = 0;
                    if (key.GetValue("kabelKanalActive") != null) { int.TryParse(key.GetValue("kabelKanalActive").ToString(), out val); }
                    Data.KabelKanalActive = val == 1;

                    value = 0d;
                    if (key.GetValue("kabelDurchfSlaenge") != null) { double.TryParse(key.GetValue("kabelDurchfSlaenge").ToString(), out value); }
                    Data.KabelDurchfSlaenge = value;
                    value = 0d;
                    if (key.GetValue("kabelDurchfSlaengeMin") != null) { double.TryParse(key.GetValue("kabelDurchfSlaengeMin").ToString(), out value); }
                    Data.KabelDurchfSlaengeMin = value;
                    val = 0;
                    if (key.GetValue("kabelDurchfActive") != null) { int.TryParse(key.GetValue("kabelDurchfActive").ToString(), out val); }
                    Data.KabelDurchfActive = val == 1;

                    // Defaults to false when the value is absent, although a freshly created key
                    // stores 1.
                    val = 0;
                    if (key.GetValue("fromStartPoint") != null) { int.TryParse(key.GetValue("fromStartPoint").ToString(), out val); }
                    Data.FromStartPoint = val == 1;
                    #endregion

                }
                catch (Exception exc)
                {
                    // Registry errors are logged and swallowed; Data keeps the values already
                    // assigned before the failure, and the ribbon is still created.
                    logger.Error("Error: ", exc);
                }
                
            }
            catch (Exception ex)
            {
                // Reached for failures outside the registry block, such as reading the language,
                // constructing Data or configuring logging; the ribbon is not built.
                MessageBox.Show(ex.ToString());
                return Result.Failed;
            }
            try
            {
                // Any exception while building the ribbon is shown to the user and reported to
                // Revit as Failed.
                CreateRibbonPanel(application);


                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString(), "RALDERIO Tools");
                return Result.Failed;
            }
        }

        /// <summary>
        /// Nothing to release on shutdown; settings are not written back to the registry here.
        /// </summary>
        public Result OnShutdown(UIControlledApplication a)
        {
            return Result.Succeeded;
        }



        public void ShowForm()
        {
        }

        public void WakeFormUp()
        {
        }
        #endregion
    }
}
