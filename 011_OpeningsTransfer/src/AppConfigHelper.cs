/*
 * Reads the add-in's settings and connection strings from one of two sources. If InitConfiguration
 * has opened a configuration file by path, that file is used; otherwise the running process's
 * default configuration is used. InitConfiguration stores the opened file in the shared static
 * m_config, and every getter checks that field first, so the call must come before any reads that
 * should see that file. The three element classes describe a custom section holding a collection
 * of url entries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Configuration;

using System.IO;

namespace OpeningsTransfer
{
    public class UrlConfigElement : ConfigurationElement
    {
        [ConfigurationProperty("value")]
        public string Value
        {
            get { return (string)this["value"]; }
            set { this["value"] = value; }
        }
    }

    [ConfigurationCollection(typeof(UrlConfigElement))]
    public class UrlConfigElementCollection : ConfigurationElementCollection
    {
        protected override ConfigurationElement CreateNewElement()
        {
            return new UrlConfigElement();
        }
        protected override object GetElementKey(ConfigurationElement element)
        {
            if (element == null)
                throw new ArgumentNullException("element");

            // Each entry is identified by its value text, so the value also serves as the
            // collection key.
            return (element as UrlConfigElement).Value;
        }
    }

    public class CustomConfigSection : ConfigurationSection
    {
        [ConfigurationProperty("urls")]
        public UrlConfigElementCollection Urls
        {
            get { return (UrlConfigElementCollection)this["urls"]; }
        }
    }

    internal static class Configuration
    {
        private const string DEFAULT_CONNECTION_KEY = "defaultConnection";
        private const string MATCHKEY_NAME_KEY = "MatchkeyName";
        private const string USE_MATCHKEY_KEY = "UseMatchkey";
        private const string AS_INSTANCE_PARAMETER_KEY = "AsInstanceParameter";
        private const string DEFAULT_DBSCHEMA_KEY = "defaultDbSchema";
        private const string SQLITE_DB_FILENAMES_KEY = "sqliteDbFileNames";
        private const string SHARED_PARAMETER_PATH_KEY = "SharedParameterPath";
        private const string SHARED_PARAMETER_PREFIX_KEY = "SharedParameterPrefix";

        /// <summary>
        /// This stays null until InitConfiguration succeeds. If opening fails it keeps its earlier
        /// value (null on a first call), and the getters then fall back to ConfigurationManager.
        /// </summary>
        private static System.Configuration.Configuration m_config = null;

        public static void InitConfiguration(string exeConfigPath)
        {
            try
            {
                // OpenExeConfiguration takes the path of an executable and opens the .config file
                // that belongs to it.
                m_config = ConfigurationManager.OpenExeConfiguration(exeConfigPath);
            }
            catch (Exception err)
            {
                // A failure is written to the trace listeners with a timestamp, the message and
                // the indented stack trace, then swallowed. The caller is not told that the file
                // was not loaded.
                System.Diagnostics.Trace.WriteLine(string.Format("[{0}]:{1}", System.DateTime.Now, err.Message));
                System.Diagnostics.Trace.Indent();
                System.Diagnostics.Trace.WriteLine(err.StackTrace);
                System.Diagnostics.Trace.Unindent();
                System.Diagnostics.Trace.Flush();
            }
        }

        public static string DefaultConnection
        {
            get
            {
                if (m_config == null)
                    return ConfigurationManager.AppSettings[DEFAULT_CONNECTION_KEY];
                // In this branch the key must be present in the opened file. When no file was
                // opened, the ConfigurationManager branch returns null for an absent key.
                return m_config.AppSettings.Settings[DEFAULT_CONNECTION_KEY].Value;
            }
        }

        public static string MatchKeyName
        {
            get
            {
                if (m_config == null)
                    return ConfigurationManager.AppSettings[MATCHKEY_NAME_KEY];
                return m_config.AppSettings.Settings[MATCHKEY_NAME_KEY].Value;
            }
        }

        public static bool UseMatchKey
        {
            get
            {
                // Convert.ToBoolean returns false for null, accepts "true" or "false" in any
                // letter case, and throws FormatException for any other text.
                if (m_config == null)
                    return Convert.ToBoolean(ConfigurationManager.AppSettings[USE_MATCHKEY_KEY]);
                return Convert.ToBoolean(m_config.AppSettings.Settings[USE_MATCHKEY_KEY].Value);
            }
        }

        public static bool AsInstanceParameter
        {
            get
            {
                if (m_config == null)
                    return Convert.ToBoolean(ConfigurationManager.AppSettings[AS_INSTANCE_PARAMETER_KEY]);
                return Convert.ToBoolean(m_config.AppSettings.Settings[AS_INSTANCE_PARAMETER_KEY].Value);
            }
        }

        public static string DefaultDbFileName
        {
            get
            {
                // This reads the defaultDbSchema setting.
                if (m_config == null)
                    return ConfigurationManager.AppSettings[DEFAULT_DBSCHEMA_KEY];
                return m_config.AppSettings.Settings[DEFAULT_DBSCHEMA_KEY].Value;
            }
        }

        public static Dictionary<string, string> sqliteDbFileNames
        {
            get
            {
                // The list is built only from an opened file. The getter returns null when no file
                // was opened or when DatabaseParams is missing or is not an appSettings-style
                // section.
                if (m_config != null)
                {
                    AppSettingsSection sqliteFiles = m_config.GetSection("DatabaseParams") as AppSettingsSection;
                    if (sqliteFiles != null)
                    {
                        Dictionary<string, string> files = new Dictionary<string, string>();
                        // The "sqlite" entry is a comma-separated path list. For example,
                        // "a/main.db,b/ref.sqlite" gives {"main": "a/main.db", "ref":
                        // "b/ref.sqlite"}. Spaces after commas stay in the path, and two paths
                        // with the same file name make Dictionary.Add throw ArgumentException.
                        string[] paths = sqliteFiles.Settings["sqlite"].Value.Split(',');
                        foreach(string path in paths)
                        {
                            files.Add(Path.GetFileNameWithoutExtension(path), path);
                        }
                        return files;
                    }
                }
                return null;
            }
        }

        public static string SharedParameterPath
        {
            get
            {
                if (m_config == null)
                    return ConfigurationManager.AppSettings[SHARED_PARAMETER_PATH_KEY];
                return m_config.AppSettings.Settings[SHARED_PARAMETER_PATH_KEY].Value;
            }
        }

        /// <summary>
        /// The list holds connection names, one for each provider: the last segment of each provider
        /// name after the final dot is tested, and a connection whose provider was seen is left out.
        /// Entries with an empty provider segment, such as a trailing dot, are skipped.
        /// </summary>
        public static List<string> ProviderList
        {
            get
            {
                List<string> ProviderNameList = new List<string>();
                List<string> providerTypes = new List<string>();
                ConnectionStringSettingsCollection configSettings = null;
                if (m_config == null)
                {
                    configSettings = ConfigurationManager.ConnectionStrings;
                }
                else
                {
                    configSettings = m_config.ConnectionStrings.ConnectionStrings;
                }
                foreach (ConnectionStringSettings conn in configSettings)
                {
                    // Provider "System.Data.SqlClient" yields "SqlClient". When two connections
                    // share it, only the first one in configuration order is listed. An empty
                    // ProviderName splits to a single empty segment and is skipped.
                    string[] tmp = conn.ProviderName.Split('.');
                    string provider = tmp[tmp.Length - 1];
                    if (!providerTypes.Contains(provider) && provider != string.Empty)
                    {
                        providerTypes.Add(provider);
                        ProviderNameList.Add(conn.Name);
                    }
                }
                return ProviderNameList;
            }
        }

        public static string ProviderName
        {
            get
            {
                if (m_config == null)
                    return ConfigurationManager.ConnectionStrings[DefaultConnection].ProviderName;
                return m_config.ConnectionStrings.ConnectionStrings[DefaultConnection].ProviderName;
            }
        }
        public static string ConnectionString
        {
            get
            {
                if (m_config == null)
                    return ConfigurationManager.ConnectionStrings[DefaultConnection].ConnectionString;
                return m_config.ConnectionStrings.ConnectionStrings[DefaultConnection].ConnectionString;
            }
        }

        public static string GetConnectionString(string connectionName)
        {
            // The named connection must exist in whichever source is active, or the property
            // access on the lookup result fails.
            if (m_config == null)
                return ConfigurationManager.ConnectionStrings[connectionName].ConnectionString;
            return m_config.ConnectionStrings.ConnectionStrings[connectionName].ConnectionString;
        }

        public static string GetProviderName(string connectionName)
        {
            if (m_config == null)
                return ConfigurationManager.ConnectionStrings[connectionName].ProviderName;
            return m_config.ConnectionStrings.ConnectionStrings[connectionName].ProviderName;
        }

        public static string SharedParameterPrefix
        {
            get
            {
                // This one always reads the process's default configuration and ignores any file
                // opened by InitConfiguration.
                return ConfigurationManager.AppSettings[SHARED_PARAMETER_PREFIX_KEY];            
            }        
        }
    }
}
