/*
 * Reads add-in switches and the bypass family list from the appSettings of a configuration file
 * that InitConfiguration opens. While no file has been opened, the two boolean properties fall
 * back to the host process's appSettings; BypassFamilyNames reads only the opened file.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;

using Autodesk.Revit.DB;

using log4net;

namespace SOLNENIA
{
    internal static class Configuration
    {
        static private readonly ILog logger = LogManager.GetLogger(typeof(Configuration));

        static System.Configuration.Configuration m_config = null;
        private const string BYPASS_DIRECTION_ABOVE_KEY = "BypassDirectionAbove";
        private const string AUTO_SELECT_KEY = "AutoSelect";
        private const string BYPASS_FAMILY_NAMES_KEY = "BypassFamilyNames";

        public static void InitConfiguration(string exeConfigPath)
        {
            try
            {
                // OpenExeConfiguration takes the executable path and opens the file beside it with
                // ".config" added. On failure the error is traced and m_config keeps its earlier
                // value.
                m_config = ConfigurationManager.OpenExeConfiguration(exeConfigPath);
            }
            catch (Exception e)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
                Trace.Indent();
                Trace.WriteLine(e.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        public static bool BypassDirectionAbove
		{
			get {
				    // In this fallback a missing key gives a null string, which Convert.ToBoolean
				    // turns into false. Any text other than true or false (in any case) throws.
				    if(m_config == null)
				     return Convert.ToBoolean(ConfigurationManager.AppSettings[BYPASS_DIRECTION_ABOVE_KEY]);

				return Convert.ToBoolean(m_config.AppSettings.Settings[BYPASS_DIRECTION_ABOVE_KEY].Value);

			}
		}

        public static List<string> BypassFamilyNames
        {
            get
            {
                // Splits on commas without trimming, so "A, B" yields "A" and " B".
                return new List<string>(m_config.AppSettings.Settings[BYPASS_FAMILY_NAMES_KEY].Value.Split(','));
            }
        }

        public static bool AutoSelect
		{
			get
			{
                if (m_config == null)
                    return Convert.ToBoolean(ConfigurationManager.AppSettings[AUTO_SELECT_KEY]);

                return Convert.ToBoolean(m_config.AppSettings.Settings[AUTO_SELECT_KEY].Value);

            }
        }
    }
}
