/*
 * A WPF panel hosted in the ConfigBypassDlg form that edits two bypass settings: routing above and
 * automatic collision finding. The constructor shows the current values from Configuration and
 * opens the add-in's .config file, next to the assembly, as an editable object. The OK handler
 * writes both flags into that file's appSettings, saves it, reloads Configuration so the new
 * values take effect, and closes the host form.
 */
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB.Plumbing;

namespace CalnoTor
{
    /// <summary>
    /// Interaction logic for ConfigBypass.xaml
    /// </summary>
    public partial class ConfigBypass : UserControl
    {
        /// <summary>
        /// Reference to form.
        /// </summary>
        public ConfigBypassDlg FormsWindow { get; set; }

        /// <summary>
        /// Logger
        /// </summary>
        private static readonly log4net.ILog log =
            log4net.LogManager.GetLogger(typeof(ConfigHZK));

        private static string m_addInPath = typeof(CalnoTor.App).Assembly.Location;
        private static string m_addinDirectory = Path.GetDirectoryName(m_addInPath);

        private static System.Configuration.Configuration m_config;

        private const double METERS_IN_FEET = 0.3048;

        public ConfigBypass(ConfigBypassDlg form)
        {

            
            // The UI culture is set first so that the resource strings assigned below come from
            // Data.Language.
            Thread.CurrentThread.CurrentUICulture = Data.Language;
            InitializeComponent();

            BypassMEPCurve.Header = CalnoTor.Resources.VelvaTro.RedirectChannel;
            checkBox_bypassAbove.Content = CalnoTor.Resources.VelvaTro.redirectTopRight;
            checkBox_autoSelect.Content = CalnoTor.Resources.VelvaTro.AutomaticallyFindCollisions;

            Configuration.InitConfiguration(typeof(CalnoTor.App).Assembly.Location);
            ExeConfigurationFileMap Map = new ExeConfigurationFileMap
            {
                ExeConfigFilename = typeof(CalnoTor.App).Assembly.Location + ".config"
            };
            // m_config edits the same file that Configuration reads: for an assembly x.dll the
            // file is x.dll.config.
            m_config = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(Map, ConfigurationUserLevel.None);

            FormsWindow = form;

            checkBox_bypassAbove.IsChecked = Configuration.BypassDirectionAbove;
            checkBox_autoSelect.IsChecked = Configuration.AutoSelect;
        }

        private void button_OK_Click(object sender, RoutedEventArgs e)
        {
            Configuration.InitConfiguration(typeof(CalnoTor.App).Assembly.Location);
            // Remove comes before Add because Add on an existing key appends a second value
            // instead of replacing it.
            m_config.AppSettings.Settings.Remove("BypassDirectionAbove");
            // IsChecked is a nullable bool, so both false and an indeterminate null are saved as
            // "false".
            m_config.AppSettings.Settings.Add("BypassDirectionAbove", checkBox_bypassAbove.IsChecked == true ? "true" : "false");
            m_config.AppSettings.Settings.Remove("AutoSelect");
            m_config.AppSettings.Settings.Add("AutoSelect", checkBox_autoSelect.IsChecked == true ? "true" : "false");

            // Modified mode writes only the changed settings, and the reload after it lets
            // Configuration return the saved values.
            m_config.Save(ConfigurationSaveMode.Modified);
            Configuration.InitConfiguration(typeof(CalnoTor.App).Assembly.Location);

            FormsWindow.Close();
        }
    }
}
