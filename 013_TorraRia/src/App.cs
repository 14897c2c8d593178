/*
 * Revit external application that sets up the add-in at startup. It picks a UI culture from
 * Revit's language, configures log4net from an XML file beside the assembly, and resets or creates
 * the add-in's registry settings key. It then builds the ribbon panels and attaches a
 * DocEventSubscriber. Commands reach this instance through the static m_thisApp, set in OnStartup,
 * to open the modeless parameter transfer dialog via ShowForm, and UpdateParameter keeps its
 * window in DialogParameterUpdateForm. OnShutdown closes the transfer dialog if it is visible and
 * shuts log4net down.
 */
using System;
using System.Data;
using System.IO;
using System.Reflection;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Controls;
using System.Globalization;
using System.Threading;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.UI;
using EvroTix;
using FamilyLoader;
using Application = Autodesk.Revit.ApplicationServices.Application;
using Color = System.Windows.Media.Color;
using Image = System.Drawing.Image;
using MessageBox = System.Windows.Forms.MessageBox;
using Microsoft.Win32;
using System.IO;
using Autodesk.Revit.ApplicationServices;
using log4net;
using System.Security.AccessControl;
using System.Windows.Interop;
using System.Windows.Media.Imaging;

namespace TorraRia
{
    [Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)]
    public class App : IExternalApplication
    {
        // constant timestamp for version check
        private const int timestamp = 20140902;
        /// <summary>
        /// Assembly path passed to each PushButtonData so Revit loads the command classes from this
        /// file.
        /// </summary>
        private static readonly string AddInPath = typeof(App).Assembly.Location;
        /// <summary>
        /// Base folder for button images, which are read from its "images" subfolder.
        /// </summary>
        private static readonly string ButtonIconsFolder = Path.GetDirectoryName(AddInPath);
        /// <summary>
        /// Set in OnStartup; commands such as TransmitParameter call ShowForm through it, so it is
        /// null until startup has run.
        /// </summary>
        internal static App m_thisApp = null;
        public static UIControlledApplication MyUIControlledApplication;
        /// <summary>
        /// Null until ShowForm first runs; ShowForm replaces it once the previous form has been
        /// disposed.
        /// </summary>
        public ParameterTransferDlg MyForm { get; private set; }

        // Kept as object: a field of a WPF type stops the class loading where WPF is absent (Mono).
        private static object dialogParameterUpdateForm;

        /// <summary>
        /// Returns null while nothing has been stored; the setter only accepts a
        /// DialogParameterUpdate, so the cast cannot fail on a stored value.
        /// </summary>
        public static DialogParameterUpdate DialogParameterUpdateForm { get { return (DialogParameterUpdate)dialogParameterUpdateForm; } set { dialogParameterUpdateForm = value; } }

        // Revit log4net system for exception logging
        static readonly ILog logger = LogManager.GetLogger(typeof(App));

        /// <summary>
        /// Runs in two guarded phases. A failure in culture or logging setup shows the exception
        /// and returns Failed before any ribbon is built, while registry errors are only logged. An
        /// exception escaping CreateRibbonPanel or the subscriber constructor also returns Failed.
        /// </summary>
        public Result OnStartup(UIControlledApplication application)
        {
            try
            {
                var m_language = application.ControlledApplication.Language;
                MyUIControlledApplication = application;
                MyForm = null;
                m_thisApp = this;
                LanguageType mLanguage = application.ControlledApplication.Language;

                try
                {
                    // The German fallback applies only when LanguageCode throws, for example if a
                    // culture cannot be constructed on this machine.
                    Data.Language = LanguageCode(mLanguage);

                }
                catch (Exception)
                {
                    Data.Language = new System.Globalization.CultureInfo("de-DE");
                }

                // Setting the UI culture here makes later resource lookups during startup, such as
                // the localized button label, use the chosen language.
                Thread.CurrentThread.CurrentUICulture = Data.Language;

                FileInfo logging_file = new FileInfo(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "VelvaTro.log4net.xml"));
                // Configured before the registry work so that the logger.Error calls below are
                // written as that file directs.
                log4net.Config.XmlConfigurator.Configure(logging_file);

                //RegistryKey Timestamp
                try
                {
                    // Opened writable; the result is null when the key does not exist yet, which
                    // the block below treats like a first run.
                    RegistryKey regkey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\RALDERIO\\REVIT\\2019\\FamilyLoader\\Parameter", true);
                    if (regkey != null)
                    {
                        // Example: if the stored value is 1, it differs from the constant, so the
                        // whole parent tree is deleted, including the "fromPath" value
                        // LoadFamilies reads. Reopening then yields null, so the key is recreated
                        // below. A non-numeric stored value makes Int32.Parse throw, and that is
                        // only logged.
                        if (regkey.GetValue("timestamp") == null || timestamp != Int32.Parse(regkey.GetValue("timestamp").ToString()))
                        {
                            Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\\RALDERIO\\REVIT\\2019\\FamilyLoader");
                            regkey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\RALDERIO\\REVIT\\2019\\FamilyLoader\\Parameter", true);
                        }
                    }

                    if (regkey == null)
                    {
                        // For a fresh key, records the current local time as wallParam and writes
                        // the constant as a DWORD, so the next startup keeps the tree.
                        regkey = Registry.CurrentUser.CreateSubKey("SOFTWARE\\RALDERIO\\REVIT\\2019\\FamilyLoader\\Parameter");
                        string wallParam = DateTime.Now.ToString("dd-ss-mm-HH-MM-yy");
                        regkey.SetValue("wallParam", wallParam, RegistryValueKind.String);
                        regkey.SetValue("timestamp", timestamp, RegistryValueKind.DWord);
                    }
                }
                catch (Exception RegistryTimestamp)
                { logger.Error("Error: ", RegistryTimestamp); }
            }
            catch (Exception f)
            {
                // Shows the full exception text to the user because logging may not be configured
                // yet when this catch is reached.
                MessageBox.Show(f.ToString());
                return Result.Failed;
            }
            try
            {
                // The ribbon must exist before the event subscriber runs, since its ViewActivated
                // handler looks up panels on the "RALDERIO" tab.
                CreateRibbonPanel(application);
                // The subscriber attaches its handlers to the application's events in its
                // constructor, so the local reference does not need to be kept.
                DocEventSubscriber sub = new DocEventSubscriber(application);
                return Result.Succeeded;
            }
            catch (Exception f)
            {
                MessageBox.Show(f.ToString(), "RALDERIO Tools");
                return Result.Failed;
            }


        }
        /// <summary>
        /// Closes the modeless transfer dialog only if it is showing, then stops log4net; any
        /// exception is logged and reported as Failed.
        /// </summary>
        public Result OnShutdown(UIControlledApplication application)
        {
            try
            {
                if (MyForm != null && MyForm.Visible)
                {
                    MyForm.Close();
                }
                LogManager.Shutdown();
            }
            catch (Exception ex)
            {
                logger.Error("[Terminate] ", ex);
                return Result.Failed;
            }
            return Result.Succeeded;
        }
        /// <summary>
        /// Builds two panels on the add-in's tab. The first holds a split button with the
        /// load-families and update-family-parameter commands; the second holds a single
        /// update-parameter button.
        /// </summary>
        private static void CreateRibbonPanel(UIControlledApplication application)
        {
            var tabExists = true;
            var raldeRioPanelFound = false;
            var m_path = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
             var m_tabName = "RALDERIO";
            try
            {
                // GetRibbonPanels throws when the tab does not exist, and the catch uses that as
                // the signal to create it.
                var tabs = application.GetRibbonPanels("RALDERIO");
                foreach (RibbonPanel t in tabs)
                {
                    if (t.Name == "RALDERIO")
                        raldeRioPanelFound = true;
                }

            }
            catch
            {
                tabExists = false;
                raldeRioPanelFound = false;
                // The tab is created only on this failure path, so an existing tab is reused
                // rather than created a second time, which would throw.
                application.CreateRibbonTab("RALDERIO");

            }

            try
            {
                // Any exception in this block, such as Revit refusing a panel name already on the
                // tab, is logged and leaves the later panels and buttons unbuilt.
                RibbonPanel velvaTroRibbonPanel = application.CreateRibbonPanel(m_tabName, Properties.Settings.Default.RibbonTabName_1);
                velvaTroRibbonPanel.Enabled = true;
                velvaTroRibbonPanel.Visible = true;

                // Create a push button to trigger a command to add in the current main panel
                SplitButtonData splitButtonData = new SplitButtonData("SplitGroup1", "Split Group 1");
                SplitButton splitButton = velvaTroRibbonPanel.AddItem(splitButtonData) as SplitButton;

                // The last argument is the full class name that Revit instantiates from AddInPath
                // when the button is pressed.
                PushButtonData loadFamiliesButtonData = new PushButtonData("LoadFamilies", Properties.Settings.Default.RibbonTabName_1, AddInPath, "TorraRia.LoadFamilies");
                PushButtonData checkFamiliesButtonData = new PushButtonData("UpdateParameter", Properties.Settings.Default.RibbonTabName_2, AddInPath, "TorraRia.UpdateFamilyParameter");

                PushButton loadFamiliesButton = splitButton.AddPushButton(loadFamiliesButtonData);
                PushButton UpdateFamilyParameterButton = splitButton.AddPushButton(checkFamiliesButtonData);

                SetLargeImage(loadFamiliesButton, "Famloader32.png");
                SetLargeImage(UpdateFamilyParameterButton, "XML2Family.png");

                // Makes the load-families command the face of the split button.
                splitButton.CurrentButton = loadFamiliesButton;

                /////Ribbon Button zweite Zeile
                RibbonPanel velvaTroRibbonPanelUpdate = application.CreateRibbonPanel(m_tabName, Properties.Settings.Default.RibbonTabName_2);
                velvaTroRibbonPanelUpdate.Enabled = true;
                velvaTroRibbonPanelUpdate.Visible = true;

                // Unlike the settings-based labels above, this label comes from the localized
                // resources, so it follows the culture set in OnStartup.
                PushButtonData updateParameterButtonData = new PushButtonData("UpdateParameter", Resources.VelvaTro.updateParameter, AddInPath, "TorraRia.UpdateParameter");

                // Create a push button to trigger a command add it
                PushButton UpdateParameterButton = (PushButton)velvaTroRibbonPanelUpdate.AddItem(updateParameterButtonData);

                SetLargeImage(UpdateParameterButton, "CAxParameter.png");

                EvroTix.App.registerPanel();

            }
            catch (Exception ex)
            {
                logger.Error("[Terminate] ", ex);
            }
        }
        /// <summary>
        /// The button's image from the images folder; where WPF is missing (Mono) the button stays
        /// without it.
        /// </summary>
        private static void SetLargeImage(RibbonButton button, string fileName)
        {
            // Keeping the BitmapImage construction in SetImage means a missing WPF assembly fails
            // when SetImage is compiled at its first call, inside this try. The error is logged
            // and the button is left without a large image.
            try
            {
                SetImage(button, fileName);
            }
            catch (Exception ex)
            {
                logger.Error("[Image] ", ex);
            }
        }

        private static void SetImage(RibbonButton button, string fileName)
        {
            button.LargeImage = new BitmapImage(new Uri(Path.Combine(ButtonIconsFolder, "images\\" + fileName), UriKind.Absolute));
        }

        /// <summary>
        /// Opens the parameter transfer dialog (modeless) with its own external event on the
        /// request handler; the dialog asks for the source parameters as it opens.
        /// </summary>
        public void ShowForm()
        {
            // A new form is made only when none exists or the previous one was closed and
            // disposed. While a form is still alive, repeated calls do nothing, even if that form
            // is hidden.
            if (MyForm == null || MyForm.IsDisposed)
            {
                // ExternalEvent.Create needs Revit API context, which the command's Run supplies
                // when it calls ShowForm. The dialog receives both the event and the shared
                // handler so its requests run inside Revit.
                MyForm = new ParameterTransferDlg(ExternalEvent.Create(RequestHandler.Instance), RequestHandler.Instance);
                MyForm.Show();
            }
        }

        /// <summary>
        /// Maps Revit's language to a culture, and a language not named in the switch returns null.
        /// Most of the listed languages share one English culture, so those users see the same
        /// strings.
        /// </summary>
        private static CultureInfo LanguageCode(LanguageType lt)
        {
            CultureInfo mCultureInfo = null;
            switch (lt)
            {
                case LanguageType.German:
                    // Only the German branch also sets the thread's UI culture itself; OnStartup
                    // sets it again from the returned value.
                    mCultureInfo = Thread.CurrentThread.CurrentUICulture = new CultureInfo("de-DE");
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
                    mCultureInfo = new CultureInfo("en-EN");
                    break;
                case LanguageType.French:
                    mCultureInfo = new CultureInfo("fr-FR");
                    break;
                case LanguageType.Italian:
                    mCultureInfo = new CultureInfo("it-IT");
                    break;
            }
            return mCultureInfo;
        }
    }
}
