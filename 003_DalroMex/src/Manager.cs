using System;
using System.Diagnostics;
using System.Windows.Forms;
#region Using Directives

using System.Reflection;
using System.IO;
using System.Xml.Serialization;

using FenroNor.Swp;
using FenroNor.PlantToolsCommon;
using DalroMex;

using DalroMex.Resources;

#endregion

namespace DalroMex
{
    using VelvaTro = DalroMex.Resources.VelvaTro;

    /// <summary>
    /// User settings persisted as XML; each change-raising setter fires its event only when the
    /// value differs.
    /// </summary>
    public class Settings
    {
        #region Constructors
        public Settings()
        {
        }
        #endregion

        internal const string DefaultReportFilesDirectoryName = @"BIMTools\BIMReporter\ReportFiles";

        #region Properties

        string m_fileName;

        LocationType m_repFilesLocationType;

        /// <summary>
        /// Setting the same value again raises no event.
        /// </summary>
        public LocationType ReportFilesLocationType {
            get { return m_repFilesLocationType; }
            set {
                if (m_repFilesLocationType != value)
                {
                    m_repFilesLocationType = value;
                    if (ReportFilesLocationTypeChangedEv != null)
                        ReportFilesLocationTypeChangedEv(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Raised after ReportFilesLocationType changes, from inside the setter, so handlers see
        /// the new value.
        /// </summary>
        internal event EventHandler ReportFilesLocationTypeChangedEv;

        string m_repFilesCustomPath = string.Empty;

        public string ReportFilesCustomPath {
            get { return m_repFilesCustomPath; }
            set {
                if (value != m_repFilesCustomPath)
                {
                    m_repFilesCustomPath = value;
                    if (ReportFilesCustomPathChangedEv != null)
                        ReportFilesCustomPathChangedEv(this, EventArgs.Empty);
                }
            }
        }

        internal event EventHandler ReportFilesCustomPathChangedEv;

        /// <summary>
        /// Starts at the default relative folder until a loaded file or caller sets another value.
        /// </summary>
        string m_repFilesProjectRelativePath = DefaultReportFilesDirectoryName;

        public string ReportFilesProjectRelativePath {
            get { return m_repFilesProjectRelativePath; }
            set {
                if (value != m_repFilesProjectRelativePath)
                {
                    m_repFilesProjectRelativePath = value;
                    if (ReportFilesProjectPathChangedEv != null)
                        ReportFilesProjectPathChangedEv(this, EventArgs.Empty);
                }
            }
        }

        internal event EventHandler ReportFilesProjectPathChangedEv;

        /// <summary>
        /// No change event exists for this property, unlike the others.
        /// </summary>
        ReportDesigner m_reportDesigner;

        public ReportDesigner ReportDesigner {
            get { return m_reportDesigner; }
            set { m_reportDesigner = value; }
        }

        Language m_language;

        public Language Language {
            get { return m_language; }
            set {
                if (value != m_language)
                {
                    m_language = value;
                    if (LanguageChanged != null)
                        LanguageChanged(this, EventArgs.Empty);
                }
            }
        }


        internal event EventHandler LanguageChanged;

        /// <summary>
        /// Initialized so a new Settings never has null connection settings; the setter compares
        /// references, not contents.
        /// </summary>
        ConnectionSettings m_connectionSettings = new ConnectionSettings();

        public ConnectionSettings ConnectionSettings {
            get { return m_connectionSettings; }
            set {
                if (m_connectionSettings != value)
                {
                    m_connectionSettings = value;

                    if (ConnectionSettingsChanged != null)
                        ConnectionSettingsChanged(this, EventArgs.Empty);
                }
            }
        }

        DatabaseLanguage m_DBlanguage;

        public DatabaseLanguage DatabaseLanguage {
            get { return m_DBlanguage; }
            set {
                if (value != m_DBlanguage)
                {
                    m_DBlanguage = value;
                    if (DatabaseLanguageChanged != null)
                        DatabaseLanguageChanged(this, EventArgs.Empty);
                }
            }
        }

        bool m_automaticUpdateCheck = true;

        public bool AutomaticUpdateCheck {
            get { return m_automaticUpdateCheck; }
            set { m_automaticUpdateCheck = value; }
        }

        /// <summary>
        /// Set by both load and save so a later ToXmlFile(FileName) writes back to the same file.
        /// </summary>
        public string FileName {
            get { return m_fileName; }
            set { m_fileName = value; }
        }

        internal event EventHandler ConnectionSettingsChanged;

        internal event EventHandler DatabaseLanguageChanged;

        #endregion Properties

        #region Methods

        #region Static Methods

        /// <summary>
        /// Loads from XML; throws ArgumentException for a null or empty name and SettingsException
        /// for read or parse failures.
        /// </summary>
        internal static Settings FromXmlFile(string filename)
        {
            return FromXmlFile(filename, typeof(Settings)) as Settings;
        }

        #endregion Static Methods
        /// <summary>
        /// Saves to the given file, creating its folder first, and records the name in FileName
        /// before writing.
        /// </summary>
        public void ToXmlFile(string fileName)
        {
            try
            {
                PathHelper.AssurePathExist(Path.GetDirectoryName(fileName));

                m_fileName = fileName;

                // Truncate on an existing file drops old content so a shorter document leaves no
                // trailing bytes.
                FileMode mode;
                if (File.Exists(fileName))
                    mode = FileMode.Truncate;
                else
                    mode = FileMode.CreateNew;

                using (FileStream output = new FileStream(fileName, mode,
                    FileAccess.Write))
                {
                    // Serializes with the runtime type so derived settings classes keep their
                    // extra members.
                    XmlSerializer xmlSer = new XmlSerializer(GetType());
                    xmlSer.Serialize(output, this);
                    output.Close();
                }
            }
            catch (System.Security.SecurityException ex)
            {
                throw new SettingsException(VelvaTro.Msg_SavePermissionRequired, ex);

            }
            catch (InvalidOperationException ex)
            {
                throw new SettingsException(VelvaTro.Msg_ErrorDuringFileSaving, ex);
            }
            catch (IOException ex)
            {
                throw new SettingsException(VelvaTro.Msg_ErrorDuringFileSaving, ex);
            }
            catch (UnauthorizedAccessException ex)  // path is read-only
            {
                throw new SettingsException(VelvaTro.Msg_SavePermissionRequired, ex);
            }
            catch (PathHelperException ex)  // path is null, empty or invalid
            {
                throw new SettingsException(ex.Message, ex);
            }
        }

        /// <summary>
        /// Deserializes the file with the given type; the result is cast to Settings, so the type
        /// must be Settings or derived from it.
        /// </summary>
        protected static object FromXmlFile(string fileName, Type type)
        {
            if (string.IsNullOrEmpty(fileName))
                throw new ArgumentException(VelvaTro.NullOrEmptyParameter, "fileName");

            try
            {
                using (FileStream input = new FileStream(fileName,
                         FileMode.Open, FileAccess.Read))
                {
                    XmlSerializer xmlSer = new XmlSerializer(type);
                    Settings sets = xmlSer.Deserialize(input) as Settings;
                    // Remembers the source path so a later save goes back to the same file.
                    sets.FileName = fileName;
                    input.Close();
                    return sets;
                }
            }
            catch (IOException ex)
            {
                throw new SettingsException(
                            string.Format(VelvaTro.Msg_SetupFileNotFound, fileName), ex);
            }
            catch (System.Security.SecurityException ex)
            {
                throw new SettingsException(
                            string.Format(VelvaTro.Msg_OpenPermissionRequired, fileName), ex);
            }
            catch (InvalidOperationException ex)
            {
                throw new SettingsException(
                                   string.Format(VelvaTro.Msg_InvalidSetupFile, fileName), ex);
            }
        }

        #endregion Methods
    }

    /// <summary>
    /// Singleton object with app data settings
    /// </summary>
    public sealed class Manager
    {


        /// <summary>
        /// Registry key used to detect the first start and the installation language.
        /// </summary>
        const string RegKey = "HKEY_CURRENT_USER\\Software\\RALDERIO\\REVIT\\2020\\MagicWall\\Parameter";

        const string SetupFileName = "RaldeRioSetup.xml";

        #region Fields

        static Manager m_instance;

        private FenroNor.Swp.LicenseManager m_licMng;

        private Settings m_settings = new Settings();
        private bool m_licenseLoaded = false;

        /// <summary>
        /// Fixed at construction, so first-start handling applies to every LoadSettings call in
        /// this process.
        /// </summary>
        private readonly bool m_firstStart = false;
        #endregion Fields

        #region Constructors

        /// <summary>
        /// The first-start check must run before LoadSettings, which reads m_firstStart.
        /// </summary>
        private Manager()
        {
            m_firstStart = FenroNor.PlantToolsCommon.RegistrySettings.CheckApplicationFirstStart(RegKey);

            LoadSettings();
        }
        #endregion Constructors

        /// <summary>
        /// raised when the state of the update manager has changed
        /// </summary>
        internal event EventHandler UpdateMngStateChanged;


        #region Properties

        /// <summary>
        /// Created lazily on first access; the check is not locked.
        /// </summary>
        public static Manager Instance {
            get {
                if (m_instance == null)
                    m_instance = new Manager();

                return m_instance;
            }
        }

        internal Settings Settings {
            get { return m_settings; }
        }

        private SwpException m_licenseException;
        /// <summary>
        /// Built once on first access; if construction throws SwpException the exception is kept
        /// and null returned.
        /// </summary>
        public LicenseManager License {
            get {
                // The guard uses m_licenseLoaded, which nothing here sets, so a failed
                // construction is retried on every access.
                if (m_licMng == null && !m_licenseLoaded)
                {
                    try
                    {
                        string applicationLibraryPath = App.RaldeRioPath;
                        applicationLibraryPath = Path.Combine(applicationLibraryPath, "ktg39lib.dll");
                        string regPath = "HKEY_CURRENT_USER\\SOFTWARE\\RALDERIO\\REVIT\\2020\\MagicWall";
                        Assembly applicationAssembly = Assembly.GetExecutingAssembly();
                        Version v = applicationAssembly.GetName().Version;
                        // The licence manager takes this assembly's version, so a version bump is
                        // seen as a new application version.
                        m_licMng = new LicenseManager(
                            AppConfig.ServerURL, Properties.Settings.Default.ApplicationName, v.ToString(),
                            applicationLibraryPath, Settings.ConnectionSettings, regPath)
                        {
                            HideContinueButtonOnTrialOver = true,
                        };
                    }
                    catch (SwpException ex)
                    {
                        m_licenseException = ex;
                    }
                }
                return m_licMng;
            }
        }

        #endregion Properties

        #region Methods

        /// <summary>
        /// Returns false without checking when no licence manager exists; the stored error is shown
        /// only when not silent.
        /// </summary>
        public bool IsValidLicense(bool silent)
        {
            if (License == null)
            {
                if (m_licenseException != null && !silent)
                    MessageBox.Show(m_licenseException.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
            // The licence library language is set before the check so its dialogs use the add-in's
            // language.
            App.SetSwpLanguage(App.LgType);
            License.CheckLicense(true);
            return License.IsLicenseValid;
        }

        /// <summary>
        /// returns license info text
        /// </summary>
        public static string LicenseInfo()
        {
            // Null when the licence manager could not be created.
            return Instance.License?.LicenseInfo;
        }

        public static void ShowHelp()
        {
        }


        #region Initialize
        // define settings
        public void Initialize()
        {
            // Uses the same library file and registry path as the License property; both must
            // match.
            string applicationLibraryPath = App.RaldeRioPath;
            applicationLibraryPath = Path.Combine(applicationLibraryPath, "ktg39lib.dll");
            string regPath = "HKEY_CURRENT_USER\\SOFTWARE\\RALDERIO\\REVIT\\2020\\MagicWall";
            FenroNor.Swp.LicenseManager.InitializeLicense(Properties.Settings.Default.ApplicationName, applicationLibraryPath, regPath, 0, false);
            LoadSettings();
        }


        /// <summary>
        /// Loads the settings file from the add-in folder, or writes a default one when absent; on
        /// first start it also applies the installation language.
        /// </summary>
        internal void LoadSettings()
        {
            string localFolder = App.RaldeRioPath;
            string settingsFileName = Path.Combine(localFolder, SetupFileName);
            if (File.Exists(settingsFileName))
            {
                // file exists, read it
                m_settings = Settings.FromXmlFile(settingsFileName);
            }
            else
            {
                //do not exists, create it
                m_settings = new Settings();
                try
                {
                    // Save failures propagate unchanged to the caller.
                    m_settings.ToXmlFile(settingsFileName);
                }
                catch (Exception)
                {
                    throw;
                }
            }

            // The language is taken from the installer only when it differs from the saved one.
            if (m_firstStart)
            {
                Language instLang =
                    FenroNor.PlantToolsCommon.RegistrySettings.GetInstallationLanguage(RegKey);
                if (m_settings.Language != instLang)
                {
                    Language previousLang = m_settings.Language;
                    try
                    {
                        m_settings.Language = instLang;
                        m_settings.ToXmlFile(m_settings.FileName);
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, "[LoadSettings] - exception caught" + ex.Message));
                        Trace.Indent();
                        Trace.WriteLine(ex.StackTrace);
                        Trace.Unindent();
                        Trace.Flush();
                        // On save failure the in-memory language is restored, so memory matches
                        // the file on disk.
                        m_settings.Language = previousLang;
                    }
                }
            }

        }

        private static void OnSettings_ConnectionSettingsChanged(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// update manager state changed, inform viewmodel 
        /// </summary>
        private void OnUpdateMng_StateChangedEvent()
        {
            if (UpdateMngStateChanged != null)
                UpdateMngStateChanged(this, EventArgs.Empty);
        }
        private static void OnLicMng_NetworkLicenseLost(object sender, EventArgs e)
        {
        }

        #endregion Initialize
        #endregion Methods
    }
}
