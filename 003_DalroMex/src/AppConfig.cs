/*
 * Keeps one process-wide server address and saves or loads AppConfig objects as XML files with
 * XmlSerializer. Every I/O or serialization exception is caught and becomes a false or null result
 * instead of reaching the caller.
 */
using System;
using System.IO;
using System.Xml.Serialization;

namespace DalroMex
{
    public class AppConfig
    {
        private static string m_serverURL = "http://activation.example:80/Activation/";

        /// <summary>
        /// This property is static, so all instances share it, and XmlSerializer neither writes nor
        /// reads it in ToXml or FromXml.
        /// </summary>
        public static string ServerURL
        {
            get { return m_serverURL; }
            set
            {
                if (m_serverURL != value)
                {
                    m_serverURL = value;
                }
            }
        }

        public bool ToXml(string fileName)
        {
            try
            {
                // An existing file is truncated rather than overwritten in place, so no bytes from
                // a longer earlier file remain after the new XML.
                FileMode mode = FileMode.CreateNew;
                if (System.IO.File.Exists(fileName))
                {
                    mode = FileMode.Truncate;
                }
                using (System.IO.FileStream fs = new System.IO.FileStream(fileName, mode, FileAccess.Write))
                {
                    XmlSerializer xs = new XmlSerializer(typeof(AppConfig));
                    xs.Serialize(fs, this);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static AppConfig FromXml(string fileName)
        {
            // Returns null when the file is missing, cannot be read, or does not hold valid XML
            // for AppConfig.
            return FromXmlFile(fileName, typeof(AppConfig)) as AppConfig;
        }

        protected static object FromXmlFile(string fileName, Type type)
        {
            try
            {
                using (System.IO.FileStream fs = new System.IO.FileStream(fileName, FileMode.Open, FileAccess.Read))
                {
                    XmlSerializer xs = new XmlSerializer(type);
                    return xs.Deserialize(fs);
                }
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
