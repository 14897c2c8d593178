/*
 * Holds a shared server address and saves or loads AppConfig objects as XML files; any I/O or XML
 * error becomes false or null instead of an exception.
 */
using System;
using System.IO;
using System.Xml.Serialization;

namespace EvroTix
{
  public class AppConfig
  {
    private static string m_serverURL = "http://licensing.example:80/Activation/";

    /// <summary>
    /// XmlSerializer needs a public parameterless constructor to create instances when
    /// deserializing.
    /// </summary>
    public AppConfig()
    {
    }

    /// <summary>
    /// Static, so one value is shared by all instances.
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
        // Truncate empties an existing file, so a shorter document leaves no old bytes behind.
        FileMode creationMode =
            File.Exists(fileName) ? FileMode.Truncate : FileMode.CreateNew;
        using (FileStream fileStream = new FileStream(fileName,
            creationMode, FileAccess.Write))
        {
          XmlSerializer serializer = new XmlSerializer(typeof(AppConfig));
          serializer.Serialize(fileStream, this);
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
      return AppConfig.FromXmlFile(fileName,
          typeof(AppConfig)) as AppConfig;
    }

    protected static object FromXmlFile(string fileName, Type type)
    {
      try
      {
        using (FileStream fileStream = new FileStream(fileName,
            FileMode.Open, FileAccess.Read))
        {
          XmlSerializer serializer = new XmlSerializer(type);
          return serializer.Deserialize(fileStream);
        }
      }
      catch (Exception)
      {
        // A missing file or invalid XML gives the caller null rather than an exception.
        return null;
      }
    }
  }
}
