using System;

namespace FenroNor.PlantToolsCommon
{
	/// <summary>
	/// Represents PlantTools web configuration settings.
	/// </summary>
	public class AppConfig
	{
		/// <summary>
		/// Default constructor.
		/// </summary>
		public AppConfig()
		{
			// default values
			ServerURL = "http://activation.example:80/Activation/";
			// The help URLs are kept per language; properties with public setters are what
			// XmlSerializer reads and writes.
			HelpEnURL = "http://docs.example/PlantTools/EN/PlantTools.html";
			HelpDeURL = "http://docs.example/PlantTools/DE/PlantTools.html";
		}

		#region Properties

		/// <summary>
		/// Gets or sets URL of the activation server.
		/// </summary>
		public string ServerURL { get; set; }

		/// <summary>
		/// Gets or sets URL of the English version of the online help.
		/// </summary>
		public string HelpEnURL { get; set; }

		/// <summary>
		/// Gets or sets URL of the German version of the online help.
		/// </summary>
		public string HelpDeURL { get; set; }

		#endregion

		#region Public methods

		/// <summary>
		/// Stores the settings to an XML file.
		/// </summary>
		/// <param name="fileName">The name of the file settings should be saved to.</param>
		public bool ToXml(string fileName)
		{
			// Any failure, including access or serializer errors, is reported only as false.
			try
			{
				// Open XML file
				System.IO.FileMode mode = System.IO.File.Exists(fileName)
					? System.IO.FileMode.Truncate
					: System.IO.FileMode.Create;
				// Truncate on an existing file means a shorter new document leaves no old bytes
				// behind.
				using (System.IO.FileStream xmlFile = new System.IO.FileStream(fileName, mode, System.IO.FileAccess.Write))
				{
					// Serialize properties to XML file
					System.Xml.Serialization.XmlSerializer serializer =
						new System.Xml.Serialization.XmlSerializer(typeof(AppConfig));
					serializer.Serialize(xmlFile, this);
				}
				return true;
			}
			catch (Exception)
			{
				return false;
			}
		}

		/// <summary>
		/// Loads the settings from an XML file.
		/// </summary>
		/// <param name="fileName">The name of the file from which settings should be loaded.</param>
		public static AppConfig FromXml(string fileName)
		{
			// A missing or unreadable file gives null, and callers must supply defaults
			// themselves.
			return FromXmlFile(fileName, typeof(AppConfig)) as AppConfig;
		}

		#endregion

		#region Helper methods

		protected static object FromXmlFile(string fileName, Type type)
		{
			try
			{
				// Open XML file
				using (System.IO.FileStream xmlFile = new System.IO.FileStream(fileName,
					System.IO.FileMode.Open, System.IO.FileAccess.Read))
				{
					// Deserialize XML to properties
					System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(type);
					// Deserialize builds a new object, so this instance's defaults do not apply to
					// values missing from the file.
					return serializer.Deserialize(xmlFile);
				}
			}
			catch (Exception)
			{
				// in case of error do not initialize but leave it for out caller
				return null;
			}
		}

		#endregion
	}

}
