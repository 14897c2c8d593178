/*
 * Reads application settings and connection strings either from a configuration file opened
 * through InitConfiguration or, while the shared m_config field is still null, from the host's
 * default configuration via ConfigurationManager. Every getter except SharedParameterPrefix
 * branches on m_config, so InitConfiguration must run first for its file to take effect.
 * sqliteDbFileNames only returns data once a file is open, and SharedParameterPrefix always reads
 * the default configuration. The file also defines a custom section whose "urls" collection holds
 * UrlConfigElement entries.
 */
using log4net;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;

namespace TorraRia
{

    // Define a class to hold custom configuration settings
    [ConfigurationCollection(typeof(UrlConfigElement))]
    public class UrlConfigElementCollection : ConfigurationElementCollection
    {
        /// <summary>
        /// The configuration system calls this for each element it reads into the "urls"
        /// collection.
        /// </summary>
        protected override ConfigurationElement CreateNewElement()
        {
            return new UrlConfigElement();
        }

        /// <summary>
        /// Elements are identified by their Value, so entries that share a Value map to the same
        /// key.
        /// </summary>
        protected override object GetElementKey(ConfigurationElement element)
        {
            if (element == null)
            {
                throw new ArgumentNullException("element");
            }
            // The cast throws InvalidCastException for any element that is not a UrlConfigElement.
            return ((UrlConfigElement)element).Value;
        }
    }

    // Define the custom section
    public class CustomConfigSection : ConfigurationSection
    {
        /// <summary>
        /// Binds the property to the "urls" child element of the section.
        /// </summary>
        [ConfigurationProperty("urls")]
        public UrlConfigElementCollection Urls
        {
            get { return (UrlConfigElementCollection)this["urls"]; }
        }
    }

    internal static class Configuration
    {
        private static readonly ILog logger = LogManager.GetLogger(typeof(AddinCustomConfigResolveHelper));
        /// <summary>
        /// Shared by all getters: null means "use the default configuration". It stays null, or
        /// keeps its earlier value, when InitConfiguration fails.
        /// </summary>
        private static System.Configuration.Configuration m_config = null;

        /// <summary>
        /// The value stored under this key is also used as the connection-string name by
        /// ProviderName and ConnectionString.
        /// </summary>
        private const string DEFAULT_CONNECTION_KEY = "defaultConnection";
        private const string MATCHKEY_NAME_KEY = "MatchkeyName";
        private const string USE_MATCHKEY_KEY = "UseMatchkey";
        private const string AS_INSTANCE_PARAMETER_KEY = "AsInstanceParameter";
        private const string DEFAULT_DBSCHEMA_KEY = "defaultDbSchema";
        private const string SQLITE_DB_FILENAMES_KEY = "sqliteDbFileNames";
        private const string SHARED_PARAMETER_PATH_KEY = "SharedParameterPath";
        private const string SHARED_PARAMETER_PREFIX_KEY = "SharedParameterPrefix";

        /// <summary>
        /// set the configuration file path
        /// </summary>
        /// <param name="exeConfigPath">configuration file path</param>
        public static void InitConfiguration(string exeConfigPath)
        {
            // OpenExeConfiguration treats the argument as an executable path and opens the
            // ".config" file that belongs to it. On an exception the error is only logged and
            // m_config is left unchanged.
            try
            {
                m_config = System.Configuration.ConfigurationManager.OpenExeConfiguration(exeConfigPath);
            }
            catch (Exception e)
            {
                logger.Error(@"[Error] ", e);
            }
        }

        #region AppSettings section
        public static string DefaultConnection
        {
            get
            {
                // On a missing key the two branches behave differently:
                // ConfigurationManager.AppSettings returns null, but Settings[key] returns null,
                // so reading .Value throws NullReferenceException.
                if (m_config == null)
                    return System.Configuration.ConfigurationManager.AppSettings[DEFAULT_CONNECTION_KEY];
                else
                    return m_config.AppSettings.Settings[DEFAULT_CONNECTION_KEY].Value;
            }
        }

        public static string MatchKeyName
        {
            get
            {
                if (m_config == null)
                    return System.Configuration.ConfigurationManager.AppSettings[MATCHKEY_NAME_KEY];
                else
                    return m_config.AppSettings.Settings[MATCHKEY_NAME_KEY].Value;
            }
        }

        public static bool UseMatchKey
        {
            get
            {
                // Convert.ToBoolean accepts "true" or "false" in any case and maps null to false.
                // For example, "True" gives true, a key missing from the default configuration
                // gives false, and "1" throws FormatException.
                if (m_config == null)
                    return Convert.ToBoolean(System.Configuration.ConfigurationManager.AppSettings[USE_MATCHKEY_KEY]);
                else
                    return Convert.ToBoolean(m_config.AppSettings.Settings[USE_MATCHKEY_KEY].Value);
            }
        }

        public static bool AsInstanceParameter
        {
            get
            {
                if (m_config == null)
                    return Convert.ToBoolean(System.Configuration.ConfigurationManager.AppSettings[AS_INSTANCE_PARAMETER_KEY]);
                else
                    return Convert.ToBoolean(m_config.AppSettings.Settings[AS_INSTANCE_PARAMETER_KEY].Value);
            }
        }

        public static string DefaultDbFileName
        {
            get
            {
                if (m_config == null)
                    return System.Configuration.ConfigurationManager.AppSettings[DEFAULT_DBSCHEMA_KEY];
                else
                    return m_config.AppSettings.Settings[DEFAULT_DBSCHEMA_KEY].Value;
            }
        }

        public static Dictionary<string, string> sqliteDbFileNames
        {
            get
            {
                // Needs an opened file that has a "DatabaseParams" section of type
                // AppSettingsSection. Otherwise the getter returns null.
                if (m_config != null)
                {
                    AppSettingsSection appSettings = m_config.GetSection("DatabaseParams") as AppSettingsSection;
                    if (appSettings != null)
                    {
                        Dictionary<string, string> items = new Dictionary<string, string>();
                        // A missing "sqlite" key throws NullReferenceException. Parts are not
                        // trimmed, so spaces become part of both the key and the value.
                        string[] values = appSettings.Settings["sqlite"].Value.Split(',');
                        foreach (string value in values)
                        {
                            // Entries are keyed by file name without extension. For example,
                            // "a.db,dir/b.sqlite" gives {"a" → "a.db", "b" → "dir/b.sqlite"}, and
                            // two paths with the same base name make Add throw ArgumentException.
                            items.Add(Path.GetFileNameWithoutExtension(value), value);
                        }
                        return items;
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
                    return System.Configuration.ConfigurationManager.AppSettings[SHARED_PARAMETER_PATH_KEY];
                else
                    return m_config.AppSettings.Settings[SHARED_PARAMETER_PATH_KEY].Value;
            }
        }

        #endregion

        #region ConnectionStrings section

        /// <summary>
        /// The list holds each provider's short name once. Inherited machine-level connection
        /// strings are enumerated as well.
        /// </summary>
        public static List<string> ProviderList
        {
            get
            {
                List<string> providers = new List<string>();

                ConnectionStringSettingsCollection connections = null;
                if (m_config == null)
                    connections = System.Configuration.ConfigurationManager.ConnectionStrings;
                else
                    connections = m_config.ConnectionStrings.ConnectionStrings;

                // The short name is the text after the last dot, so "System.Data.SQLite" gives
                // "SQLite" and a name without dots is kept whole. An empty provider name yields ""
                // and is skipped.
                foreach (ConnectionStringSettings connection in connections)
                {
                    string[] values = connection.ProviderName.Split('.');
                    string value = values[values.Length - 1];

                    if (!providers.Contains(value) && value != string.Empty)
                    {
                        providers.Add(value);
                    }
                }
                return providers;
            }
        }

        public static string ProviderName
        {
            get
            {
                // The lookup uses DefaultConnection as the name. If no entry has that name the
                // indexer returns null and reading ProviderName throws NullReferenceException.
                // ConnectionString and the two Get methods behave the same way.
                if (m_config == null)
                    return System.Configuration.ConfigurationManager.ConnectionStrings[DefaultConnection].ProviderName;
                else
                    return m_config.ConnectionStrings.ConnectionStrings[DefaultConnection].ProviderName;
            }
        }

        public static string ConnectionString
        {
            get
            {
                if (m_config == null)
                    return System.Configuration.ConfigurationManager.ConnectionStrings[DefaultConnection].ConnectionString;
                else
                    return m_config.ConnectionStrings.ConnectionStrings[DefaultConnection].ConnectionString;
            }
        }

        /// <summary>
        /// Same lookup as ConnectionString, but for any entry name the caller passes.
        /// </summary>
        public static string GetConnectionString(string connectionName)
        {
            if (m_config == null)
                return System.Configuration.ConfigurationManager.ConnectionStrings[connectionName].ConnectionString;
            else
                return m_config.ConnectionStrings.ConnectionStrings[connectionName].ConnectionString;
        }

        public static string GetProviderName(string connectionName)
        {
            if (m_config == null)
                return System.Configuration.ConfigurationManager.ConnectionStrings[connectionName].ProviderName;
            else
                return m_config.ConnectionStrings.ConnectionStrings[connectionName].ProviderName;
        }

        #endregion

        public static string SharedParameterPrefix
        {
            get
            {
                // Ignores m_config and always reads the default configuration, even after
                // InitConfiguration.
                return System.Configuration.ConfigurationManager.AppSettings[SHARED_PARAMETER_PREFIX_KEY];
            }
        }
    }
}
