/*
 * Saves an AppConfig instance to an XML file and reads one back through XmlSerializer. The server
 * setting is a static property kept apart from the serialized instance.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using System.IO;

namespace OpeningsTransfer
{
    #region license Data

    public class AppConfig
    {
        public AppConfig() { }
        private static string m_serverURL = "http://activation.example:80/Activation/";
        /// <summary>
        /// XmlSerializer ignores static members, so ToXml does not write ServerURL and FromXml does
        /// not restore it.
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
                // An existing file is truncated and overwritten; otherwise a new file is created.
                // Any failure returns false instead of throwing.
                System.IO.FileMode openMode =System.IO.File.Exists(fileName) ? 
                    FileMode.Truncate : FileMode.CreateNew;
                using (System.IO.FileStream fs = new System.IO.FileStream(fileName,
                    openMode, System.IO.FileAccess.Write))

                {
                    System.Xml.Serialization.XmlSerializer serializer =
                        new System.Xml.Serialization.XmlSerializer(typeof(AppConfig));
                    serializer.Serialize(fs, this);
                }
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        public static AppConfig FromXml(string fileName)
        {
            return FromXmlFile(fileName, typeof(AppConfig)) as AppConfig;
        }

        /// <summary>
        /// Returns null on any failure, such as a missing file or XML that does not match the type.
        /// FromXml also gets null when the result is not an AppConfig.
        /// </summary>
        protected static object FromXmlFile(string fileName, Type type)
        {
            try
            {
                using (System.IO.FileStream fs =
                    new System.IO.FileStream(fileName, System.IO.FileMode.Open,
                    System.IO.FileAccess.Read))
                {
                    System.Xml.Serialization.XmlSerializer serializer =
                        new System.Xml.Serialization.XmlSerializer(type);

                    return serializer.Deserialize(fs);
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

    }
    #endregion license Data
}
