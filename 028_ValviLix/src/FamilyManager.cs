/*
 * Add-in entry point. At startup it picks a culture from the Revit language, configures log4net
 * from an XML file beside the assembly, resets or seeds a per-user registry settings key, writes
 * help-file paths into it, registers FamilyInstanceUpdater, hooks the document created, opened and
 * closing events, and then builds the ribbon. Errors in the registry and updater step are only
 * logged, while other errors in the first block show a message box and fail startup. OnShutdown
 * stops logging, unhooks the events and unregisters the updater kept in a static field.
 * AppEventHandler supplies the document event handlers.
 */
using log4net;
using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB.Mechanical;
using WinForms = System.Windows.Forms;
using Autodesk.Revit.UI.Events;

namespace ValviLix
{
    [TransactionAttribute(TransactionMode.Manual)]
    [RegenerationAttribute(RegenerationOption.Manual)]
    [JournalingAttribute(JournalingMode.UsingCommandData)]
    public class App : IExternalApplication
    {
        /// <summary>
        /// Version marker compared with the value stored in the registry. Any difference makes
        /// OnStartup wipe the settings and seed them again.
        /// </summary>
        private const int timestamp = 20140902;
        /// <summary>
        /// Path of the add-in assembly. Ribbon buttons use it to locate their command classes, and
        /// its folder holds the button images.
        /// </summary>
        private static string AddInPath = typeof(App).Assembly.Location;
        private static string ButtonIconsFolder = Path.GetDirectoryName(AddInPath);
        private static readonly ILog logger = LogManager.GetLogger(typeof(App));

        private static UIControlledApplication m_uiControlledApplication;
        /// <summary>
        /// Static so that OnShutdown unregisters the same updater id that was registered at
        /// startup.
        /// </summary>
        private static FamilyInstanceUpdater m_fiUpdater;


        // OnStartup
        public Result OnStartup(UIControlledApplication application)
        {
            try
            {
                // The language is read first because both the culture chosen here and the
                // help-file names below depend on it.
                Autodesk.Revit.ApplicationServices.LanguageType lt = application.ControlledApplication.Language;
                try
                {
                    // LanguageCode returns null for unlisted languages: these get German, as
                    // when it throws.
                    Data.Language = LanguageCode(lt) ?? new System.Globalization.CultureInfo("de-DE");
                }
                catch (Exception)
                {
                    Data.Language = new System.Globalization.CultureInfo("de-DE");
                }

                string AddinDirectory = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
                // Logging is configured before any registry work, so errors in that block reach
                // the configured appenders.
                log4net.Config.XmlConfigurator.Configure(new FileInfo(
                Path.Combine(AddinDirectory, "VelvaTro.log4net.xml")));

                try
                {
                    Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                      "SOFTWARE\\RALDERIO\\REVIT\\2019\\Transitions\\Parameter", true);

                    if (regKey != null)
                    {
                        Object t = regKey.GetValue("timestamp");
                        // The stored DWORD is turned into text and parsed as an int. For example,
                        // a stored 5 differs from the constant, so the whole parent settings tree
                        // is deleted, the reopen below returns null, and the defaults branch runs.
                        // A non-numeric value makes int.Parse throw, which skips the rest of this
                        // block, including registering the updater.
                        if ((t == null) || (timestamp != int.Parse(t.ToString())))
                        {
                            // The handle is closed before DeleteSubKeyTree removes the parent key
                            // and every subkey beneath it.
                            regKey.Close();
                            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(
                              "SOFTWARE\\RALDERIO\\REVIT\\2019\\Transitions");
                            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                              "SOFTWARE\\RALDERIO\\REVIT\\2019\\Transitions\\Parameter", true);
                        }
                    }

                    // Reached on the first run or right after the reset above. The new key is
                    // stamped with the timestamp constant, so the next startup keeps it.
                    if (regKey == null)
                    {
                        regKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(
                          "SOFTWARE\\RALDERIO\\REVIT\\2019\\Transitions\\Parameter");
                        string wallParamDefaultValue = DateTime.Now.ToString("dd-ss-mm-HH-MM-yy");
                        regKey.SetValue("wallParam", wallParamDefaultValue, Microsoft.Win32.RegistryValueKind.String);

                        // for defaults
                        regKey.SetValue("timestamp", timestamp, Microsoft.Win32.RegistryValueKind.DWord);
                    }

                    // The help paths point one folder above the add-in directory. The German file
                    // is chosen only when Data.Language is exactly de-DE; for example, fr-FR gets
                    // the _E file.
                    string handbookPath = Path.Combine(AddinDirectory,
                      (Data.Language.Name == "de-DE" ?
                      "..\\REVIT_TOOOLBOX_Handbuch.exe" : "..\\REVIT_TOOOLBOX_Handbuch_E.exe"));
                    regKey.SetValue("HandbookPath", handbookPath, Microsoft.Win32.RegistryValueKind.String);

                    string termsOfUsePath = Path.Combine(AddinDirectory,
                    (Data.Language.Name == "de-DE" ?
                    "..\\REVIT_TOOOLBOX_termsOfUse.pdf" : "..\\REVIT_TOOOLBOX_termsOfUse_E.pdf"));
                    regKey.SetValue("TermsOfUsePath", termsOfUsePath, Microsoft.Win32.RegistryValueKind.String);
                    // These paths are written on every startup, not only after a reset, so moving
                    // the add-in folder updates the stored paths.
                    regKey.Close();

                    m_uiControlledApplication = application;
                    m_fiUpdater = new FamilyInstanceUpdater(m_uiControlledApplication.ActiveAddInId);
                    UpdaterRegistry.RegisterUpdater(m_fiUpdater);
                    // Optional means Revit does not warn when a document changed by this updater
                    // is opened without the add-in loaded.
                    UpdaterRegistry.SetIsUpdaterOptional(m_fiUpdater.GetUpdaterId(), true);
                    ElementClassFilter familyInstanceFilter = new ElementClassFilter(typeof(FamilyInstance));
                    // The trigger fires on any kind of change to FamilyInstance elements, so
                    // Execute sees additions, edits and deletions of every family instance, not
                    // only duct accessories.
                    UpdaterRegistry.AddTrigger(m_fiUpdater.GetUpdaterId(), familyInstanceFilter, Element.GetChangeTypeAny());
                }
                catch (Exception ex)
                {
                    logger.Error("Error: ", ex);
                }
                // These subscriptions sit outside the inner try, so they still happen when the
                // registry or updater step failed. The created and opened events both route to the
                // same handler, which takes plain EventArgs.
                application.ControlledApplication.DocumentCreated += new EventHandler<Autodesk.Revit.DB.Events.DocumentCreatedEventArgs>(AppEventHandler.AppEvent_DocumentOpened_Handler);
                application.ControlledApplication.DocumentOpened +=new EventHandler<Autodesk.Revit.DB.Events.DocumentOpenedEventArgs>(AppEventHandler.AppEvent_DocumentOpened_Handler);
                application.ControlledApplication.DocumentClosing +=new EventHandler<Autodesk.Revit.DB.Events.DocumentClosingEventArgs>(AppEventHandler.AppEvent_DocumentClosing_Handler);
            }
            catch (Exception ex)
            {
                WinForms.MessageBox.Show(ex.ToString());
                return Result.Failed;
            }

            try
            {
                CreateRibbonPanel(application);

                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                WinForms.MessageBox.Show(ex.ToString(), "RALDERIO Tools");
                return Result.Failed;
            }
        } // OnStartup


        // OnShutdown
        public Result OnShutdown(UIControlledApplication application)
        {
            try
            {
                // Shutting log4net down flushes and closes its appenders before the event handlers
                // are removed.
                log4net.LogManager.Shutdown();
                // Removing a newly built delegate detaches the one attached at startup, because
                // delegate equality compares the target method.
                application.ControlledApplication.DocumentOpened -= new EventHandler<Autodesk.Revit.DB.Events.DocumentOpenedEventArgs>(AppEventHandler.AppEvent_DocumentOpened_Handler); ;
                application.ControlledApplication.DocumentClosing -= new EventHandler<Autodesk.Revit.DB.Events.DocumentClosingEventArgs>(AppEventHandler.AppEvent_DocumentClosing_Handler); ;
                // If m_fiUpdater was never created, this call throws; the catch logs it and Revit
                // gets Failed.
                UpdaterRegistry.UnregisterUpdater(m_fiUpdater.GetUpdaterId());
            }
            catch (Exception ex)
            {
                logger.Error("[Terminate] ", ex);
                return Result.Failed;
            }
            return Result.Succeeded;
        }


        /// <summary>
        /// Creates the shared "RALDERIO" tab and panel only when missing, so several add-ins can
        /// share them, then adds this add-in's own panel.
        /// </summary>
        private static void CreateRibbonPanel(UIControlledApplication application)
        {
            bool tabexist = true;
            bool panelexist = false;

            string directoryName = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);

            try
            {
                // Listing the panels of a missing tab throws, and the catch then creates the tab;
                // otherwise the loop looks for the shared panel by name.
                List<RibbonPanel> rPanels = application.GetRibbonPanels("RALDERIO");

                foreach (RibbonPanel rPanel in rPanels)
                {
                    if (rPanel.Name == "RALDERIO")
                    {
                        panelexist = true;
                    }
                }
            }
            catch (Exception ex)
            {
                tabexist = false;
                panelexist = false;
                application.CreateRibbonTab("RALDERIO");
                logger.Error("[Terminate] ", ex);
            }

            try
            {
                //Create Ribbon Panel

                if (!(tabexist && panelexist))
                {
                    // The Support button runs ValviLix.SupportDialog from this assembly.
                    // LargeImage and Image load absolute file URIs from the images folder beside
                    // the assembly.
                    RibbonPanel mainPanel = application.CreateRibbonPanel("RALDERIO", "RALDERIO");
                    mainPanel.Enabled = true;
                    mainPanel.Visible = true;

                    PushButtonData servicePb = new PushButtonData("ServicePush", "Support", AddInPath, "ValviLix.SupportDialog");
                    PushButton service = mainPanel.AddItem(servicePb) as PushButton;
                    service.LargeImage = new System.Windows.Media.Imaging.BitmapImage(new Uri(
                    Path.Combine(ButtonIconsFolder, "images\\ralderio_logo32.png"), UriKind.Absolute));
                    service.Image = new System.Windows.Media.Imaging.BitmapImage(new Uri(
                    Path.Combine(ButtonIconsFolder, "images\\CreateWall-S.png"), UriKind.Absolute));
                    service.ToolTip = "RALDERIO MELROZO Support.";
                }

                // The add-in's own panel is named from application settings and is always created,
                // after the shared panel.
                RibbonPanel ribbonPanel = application.CreateRibbonPanel("RALDERIO", ValviLix.Properties.Settings.Default.RibbonTabName);
                ribbonPanel.Enabled = true;
                ribbonPanel.Visible = true;

                // Create the dropdown

                string tutorialFilePath = Data.Language.Name == "de-DE" ?
                Path.Combine(directoryName, "..\\REVIT_TOOOLBOX_Handbuch.pdf") :
                Path.Combine(directoryName, "..\\REVIT_TOOOLBOX_Handbuch_E.pdf");

                // ChmFile stands for any file on disk, which Revit launches: here the PDF.
                ContextualHelp tutorialFile = new ContextualHelp(ContextualHelpType.ChmFile, tutorialFilePath);
                SplitButtonData splitButtonData = new SplitButtonData(
                    "SplitGroup1", "Split Group 1");

                SplitButton splitBtn = ribbonPanel.AddItem(splitButtonData) as SplitButton;

                // Each PushButtonData names its command class by full type name, which Revit loads
                // from AddInPath when the button is clicked. The label text comes from the
                // resource class, so it follows the current UI culture.
                PushButtonData buttonData1 = new PushButtonData(
                  "CreateTransition",
                  ValviLix.Resources.VelvaTro.Transition_piece,
                  AddInPath, "ValviLix.CreateTransitionPiece");

                PushButtonData buttonData2 = new PushButtonData(
                  "CreateFloor",
                  ValviLix.Resources.VelvaTro.Floor_piece,
                  AddInPath, "ValviLix.CreateOffsetPiece");


                PushButton pushButton1 = splitBtn.AddPushButton(buttonData1);
                pushButton1.LargeImage = new System.Windows.Media.Imaging.BitmapImage(new Uri(Path.Combine(ButtonIconsFolder, "images\\Übergang32.png")));
                pushButton1.ToolTip = "Erzeugt ein Übergangsstück.";
                // Both buttons share one ContextualHelp, so asking for help on either opens the
                // same PDF.
                pushButton1.SetContextualHelp(tutorialFile);

                PushButton pushButton2 = splitBtn.AddPushButton(buttonData2);

                pushButton2.LargeImage = new System.Windows.Media.Imaging.BitmapImage(new Uri(Path.Combine(ButtonIconsFolder, "images\\Etage32.png")));
                pushButton2.ToolTip = "Erzeugt eine Etage.";
                pushButton2.SetContextualHelp(tutorialFile);

                splitBtn.CurrentButton = pushButton1;

                EvroTix.App.registerPanel();
            }
            catch (Exception ex)
            {
                logger.Error("[Terminate] ", ex);
            }
        }

        /// <summary>
        /// Handler shaped for a ribbon text box's EnterPressed event; it only shows a fixed message
        /// box.
        /// </summary>
        public static void SetTextBoxValue(object sender, TextBoxEnterPressedEventArgs args)
        {
            WinForms.MessageBox.Show("New wall's mark changed.", "TextBox EnterPressed Event");
        }

        /// <summary>
        /// Maps Revit's UI language to a culture: German to de-DE, the listed group to en-US,
        /// French and Italian to their own cultures. Only the German case also sets the current
        /// thread's UI culture. For example, French returns fr-FR, while resource lookups keep the
        /// thread's existing culture.
        /// </summary>
        private static System.Globalization.CultureInfo LanguageCode(Autodesk.Revit.ApplicationServices.LanguageType lt)
        {
            System.Globalization.CultureInfo defaultLanguage = null;

            switch (lt)
            {
                case Autodesk.Revit.ApplicationServices.LanguageType.German:
                    // The chained assignment sets CurrentUICulture and then returns that same
                    // culture object.
                    defaultLanguage = System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("de-DE");
                    break;
                case Autodesk.Revit.ApplicationServices.LanguageType.English_USA:
                case Autodesk.Revit.ApplicationServices.LanguageType.Spanish:
                case Autodesk.Revit.ApplicationServices.LanguageType.Dutch:
                case Autodesk.Revit.ApplicationServices.LanguageType.Chinese_Simplified:
                case Autodesk.Revit.ApplicationServices.LanguageType.Chinese_Traditional:
                case Autodesk.Revit.ApplicationServices.LanguageType.Japanese:
                case Autodesk.Revit.ApplicationServices.LanguageType.Korean:
                case Autodesk.Revit.ApplicationServices.LanguageType.Russian:
                case Autodesk.Revit.ApplicationServices.LanguageType.Czech:
                case Autodesk.Revit.ApplicationServices.LanguageType.Polish:
                case Autodesk.Revit.ApplicationServices.LanguageType.Hungarian:
                case Autodesk.Revit.ApplicationServices.LanguageType.Brazilian_Portuguese:
                case Autodesk.Revit.ApplicationServices.LanguageType.English_GB:
                    // "en-US" is a predefined culture name, so this does not throw on any OS.
                    defaultLanguage = new System.Globalization.CultureInfo("en-US");
                    break;
                case Autodesk.Revit.ApplicationServices.LanguageType.French:
                    defaultLanguage = new System.Globalization.CultureInfo("fr-FR");
                    break;
                case Autodesk.Revit.ApplicationServices.LanguageType.Italian:
                    defaultLanguage = new System.Globalization.CultureInfo("it-IT");
                    break;
                default:
                    break;
            }
            return defaultLanguage;
        }
    }


    #region Event_Handlers
    /// <summary>
    /// Static handlers for document events. Each one checks for the settings key and reads the
    /// document from the event args.
    /// </summary>
    public class AppEventHandler
    {
        /// <summary>
        /// Gets called when a document is opend
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public static void AppEvent_DocumentOpened_Handler(object sender, EventArgs args)
        {
            Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
    "SOFTWARE\\RALDERIO\\REVIT\\2019\\Transitions\\Parameter");

            if (regKey != null) regKey.Close();
            // The as-cast yields the document for post-document events such as created and opened;
            // other argument types give null, and the document step is skipped.
            Autodesk.Revit.DB.Events.RevitAPIPostDocEventArgs argss = args as Autodesk.Revit.DB.Events.RevitAPIPostDocEventArgs;
            if (argss != null)
            {
                var doc = argss.Document;
            }
        }

        /// <summary>
        /// Gets called when a document is closing.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public static void AppEvent_DocumentClosing_Handler(object sender, EventArgs args)
        {
            Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
             "SOFTWARE\\RALDERIO\\REVIT\\2019\\Transitions\\Parameter");
            if (regKey != null)
            {
                // Recreating an existing key just opens it; both key handles are closed here.
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(
                "SOFTWARE\\RALDERIO\\REVIT\\2019\\Transitions\\Parameter").Close();
                var data = new Data();


                // Closing args carry the document before it closes; if the args are of another
                // type, argss is null.
                Autodesk.Revit.DB.Events.RevitAPIPreDocEventArgs argss = args as Autodesk.Revit.DB.Events.RevitAPIPreDocEventArgs;
                if (argss != null)
                {
                    var doc = argss.Document;
                }



                // This number format does not depend on the user's culture. For example, 1234.5
                // formatted with N1 gives 1,234.5.
                System.Globalization.NumberFormatInfo nfi = new System.Globalization.NumberFormatInfo();
                nfi.NumberDecimalSeparator = ".";
                nfi.NumberGroupSeparator = ",";
                regKey.Close();
            }
        }
    }
    #endregion
}
