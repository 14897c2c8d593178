/*
 * A WPF window edits two yes/no settings, BypassDirectionAbove and AutoSelect, kept in the
 * appSettings of the config file next to the add-in assembly. The constructor sets the UI culture,
 * localizes the captions, opens that file into the static m_config and fills the check boxes from
 * Configuration. The OK handler writes both values back through m_config and saves them, so it
 * depends on the constructor having opened m_config first.
 */
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System.Windows.Forms;
using System.Configuration;
using System.IO;
using System.Threading;
using System.Xml.Linq;
namespace SOLNENIA
{
    /// <summary>
    /// Interaction logic for ConfigBypass.xaml
    /// </summary> 
    public partial class ConfigBypass : System.Windows.Window
    {
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(ConfigHZK));

        #region Common

        // the path of Addins Manager
        private static string m_addInPath = typeof(App).Assembly.Location;
        private static string m_addinDirectory = Path.GetDirectoryName(m_addInPath);

       
        //Creat a cuetomer configuration file for adding application-specific parameters!
        private static System.Configuration.Configuration m_config;
        private const double METERS_IN_FEET = 0.3048;
        #endregion

        public ConfigBypass(Document doc)
        {

            // Setting the culture before InitializeComponent and the resource lookups makes the
            // VelvaTro strings resolve in Data.Language.
            Thread.CurrentThread.CurrentUICulture = Data.Language;
            InitializeComponent();
            // initial the tile of properties
            this.Title = SOLNENIA.Resources.VelvaTro.Title;
            this.BypassMEPCurve.Header = SOLNENIA.Resources.VelvaTro.RedirectChannel;
            this.checkBox_bypassAbove.Content = SOLNENIA.Resources.VelvaTro.redirectTopRight;
            this.checkBox_autoSelect.Content = SOLNENIA.Resources.VelvaTro.AutomaticallyFindCollisions;
           
            Configuration.InitConfiguration(typeof(App).Assembly.Location);
            // The mapped file name is the assembly path plus ".config", e.g. X.dll gives
            // X.dll.config.
            ExeConfigurationFileMap map = new ExeConfigurationFileMap { ExeConfigFilename = typeof(App).Assembly.Location + ".config" };
            m_config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
            // The initial check states come from Configuration rather than from m_config.
            this.checkBox_bypassAbove.IsChecked = Configuration.BypassDirectionAbove;
            this.checkBox_autoSelect.IsChecked = Configuration.AutoSelect;

        }

        private void button_OK_Click(object sender, RoutedEventArgs e)
        {

            Configuration.InitConfiguration(typeof(App).Assembly.Location);
            // Each key is removed before it is added because KeyValueConfigurationCollection.Add
            // on an existing key appends the new value to the old one with a comma instead of
            // replacing it.
            m_config.AppSettings.Settings.Remove("BypassDirectionAbove"); // remove the old key/value pair
            // Values are stored as the lowercase strings "true" and "false".
            m_config.AppSettings.Settings.Add("BypassDirectionAbove", (bool)checkBox_bypassAbove.IsChecked ? "true" : "false");
            m_config.AppSettings.Settings.Remove("AutoSelect"); // remove the pair
            m_config.AppSettings.Settings.Add("AutoSelect", (bool)checkBox_autoSelect.IsChecked ? "true" : "false");
             // save the config file
            m_config.Save(ConfigurationSaveMode.Modified);
            // InitConfiguration runs again after the save, so it works on the file just written.
            Configuration.InitConfiguration(typeof(App).Assembly.Location);
            // The window closes without setting DialogResult.
            Close();

        }

    }
}
