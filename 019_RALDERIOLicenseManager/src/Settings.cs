/*
 * Holds the settings read from and written to XML through BaseSettings, here the license service
 * host, which starts as localhost. FromXmlFile loads through the generic base loader and then
 * records the source path in FileName.
 */
using FenroNor.PlantToolsCommon;

namespace RALDERIO.LicenseManager
{
    /// <summary>
    /// Class used for serializing / deserializing application settings (from / to XML)
    /// </summary>
    public class Settings : BaseSettings
    {
        private string m_serverAddress = "localhost";

        public Settings()
        {
        }

        public string ServerAddress
        {
            get
            {
                return m_serverAddress;
            }
            set
            {
                m_serverAddress = value;
            }
        }

        internal static Settings FromXmlFile(string filename)
        {
            Settings settings = BaseSettings.FromXmlFile<Settings>(filename);
            settings.FileName = filename;
            return settings;
        }
    }
}
