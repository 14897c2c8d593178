/*
 * Keeps application settings that are loaded from and saved to an XML file, and turns load and
 * save failures into SettingsException. FromXmlFile deserializes the file and records its name.
 * Save then writes back to the last known path, and ToXmlFile writes to a new path and opens its
 * permissions to everyone. The Language and ConnectionSettings setters raise change events, but
 * only when the value differs.
 */
using FenroNor.PlantToolsCommon.Resources;

using System;
using System.Security.AccessControl;
using System.Security.Principal;

namespace FenroNor.PlantToolsCommon
{
	/// <summary>
	/// Single exception type for settings load and save failures; the underlying exception is kept
	/// as the inner exception.
	/// </summary>
	[Serializable]
	public class SettingsException : Exception
	{
		#region Constructors

		public SettingsException()
			: base()
		{
		}

		public SettingsException(string message)
			: base(message)
		{
		}

		public SettingsException(string message, Exception inner)
			: base(message, inner)
		{
		}

		protected SettingsException(System.Runtime.Serialization.SerializationInfo info,
		   System.Runtime.Serialization.StreamingContext context)
			: base(info, context)
		{
		}
		#endregion
	}

	public class BaseSettings
	{
		#region Fields

		/// <summary>
		/// Target path for Save, set by FromXmlFile and by every ToXmlFileInternal call.
		/// </summary>
		protected string m_fileName;
		private Language m_language;
		private bool m_automaticUpdateCheck = true;

		private ConnectionSettings m_connectionSettings = new ConnectionSettings();

		#endregion

		#region Events

		/// <summary>Raised when property Language changed.</summary>
		public event EventHandler LanguageChanged;

		/// <summary>Raised when property ConnectionSettings changed.</summary>
		public event EventHandler ConnectionSettingsChanged;

		#endregion

		#region Public constructor

		public BaseSettings()
		{
		}
		#endregion

		#region Public properties

		public Language Language
		{
			get { return m_language; }
			set
			{
				// The event fires only on a real change, so assigning the current language again
				// notifies no one.
				if (value != m_language)
				{
					m_language = value;
					if (LanguageChanged != null) LanguageChanged(this, EventArgs.Empty);
				}
			}
		}

		public bool AutomaticUpdateCheck
		{
			get { return m_automaticUpdateCheck; }
			set { m_automaticUpdateCheck = value; }
		}

		public ConnectionSettings ConnectionSettings
		{
			get { return m_connectionSettings; }
			set
			{
				// Compared with !=, so assigning the same instance again raises no event, and
				// edits made inside the instance are not reported here.
				if (m_connectionSettings != value)
				{
					m_connectionSettings = value;
					if (ConnectionSettingsChanged != null) ConnectionSettingsChanged(this, EventArgs.Empty);
				}
			}
		}

		/// <summary>
		/// Gets and sets file name of the settings file.
		/// </summary>
		[System.Xml.Serialization.XmlIgnore]
		public string FileName
		{
			get { return m_fileName; }
			set { m_fileName = value; }
		}

		#endregion
		#region Public methods

		/// <summary>
		/// Deserializes and stamps FileName so a later Save writes back to the same file.
		/// </summary>
		public static BaseSettings FromXmlFile(string fileName)
		{
			BaseSettings baseSettings = FromXmlFile<BaseSettings>(fileName);
			baseSettings.FileName = fileName;
			return baseSettings;
		}

		/// <summary>
		/// Writes to the given path, makes it the Save target and grants everyone full control of
		/// the file.
		/// </summary>
		public void ToXmlFile(string fileName)
		{
			ToXmlFileInternal(this, fileName, true);
		}

		/// <summary>
		/// Does nothing until a file name is known, and leaves file permissions untouched.
		/// </summary>
		public void Save()
		{
			if (!string.IsNullOrEmpty(m_fileName))
				ToXmlFileInternal(this, m_fileName, false);
		}

		protected static T FromXmlFile<T>(string fileName)
		{
			// A null or empty name throws ArgumentException before any file access.
			if (string.IsNullOrEmpty(fileName))
			{
				throw new ArgumentException(Resources.PlantToolsCommon.NullOrEmptyParameter, "fileName");
			}
			try
			{
				// Open xml file
				using (System.IO.FileStream xmlFile = new System.IO.FileStream(fileName,
					System.IO.FileMode.Open, System.IO.FileAccess.Read))
				{
					// Deserialize xml to properties
					System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(typeof(T));
					T result = (T)serializer.Deserialize(xmlFile);
					xmlFile.Close();

					return result;
				}
			}
			catch (System.IO.IOException ex)
			{
				throw new SettingsException(string.Format(Resources.PlantToolsCommon.Msg_SetupFileNotFound,
					fileName), ex);
			}
			catch (System.Security.SecurityException ex)
			{
				throw new SettingsException(string.Format(Resources.PlantToolsCommon.Msg_OpenPermissionRequired,
					fileName), ex);
			}
			catch (System.InvalidOperationException ex)
			{
				// XmlSerializer reports malformed or mismatched XML as InvalidOperationException,
				// which is mapped to the invalid-file message.
				throw new SettingsException(string.Format(Resources.PlantToolsCommon.Msg_InvalidSetupFile,
					fileName), ex);
			}
		}

		/// <summary>
		/// Creates the directory first, then records fileName as the Save target before writing, so
		/// it changes even if the write then fails. Existing content is replaced.
		/// </summary>
		public void	ToXmlFileInternal(object data, string fileName, bool setAccessToAll)
		{
			try
			{
				// assure file directory exist
				PathHelper.AssurePathExist(System.IO.Path.GetDirectoryName(fileName));
				// Open xml file
				m_fileName = fileName;
				System.IO.FileMode mode = System.IO.File.Exists(fileName) ? System.IO.FileMode.Truncate : System.IO.FileMode.Create;
				using (System.IO.FileStream xmlFile = new System.IO.FileStream(fileName, mode, System.IO.FileAccess.Write))
				{
					// Serialize properties to xml file
					System.Xml.Serialization.XmlSerializer serializer = new System.Xml.Serialization.XmlSerializer(data.GetType());
					serializer.Serialize(xmlFile, data);
					xmlFile.Close();
				}
				// set permissions for other users to file if nedded
				if (setAccessToAll)
				{
					try
					{
						FileSecurity fSecurity = new FileSecurity();
						// A new FileSecurity with one Allow rule for the world SID is applied. Any
						// failure is swallowed, so an ACL problem never turns a completed write
						// into an error.
						SecurityIdentifier userSid = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
						fSecurity.AddAccessRule(new FileSystemAccessRule(userSid, FileSystemRights.FullControl, AccessControlType.Allow));
						System.IO.File.SetAccessControl(fileName, fSecurity);
					}
					catch
					{
					}
				}
			}
			catch (System.Security.SecurityException ex)
			{
				throw new SettingsException(Resources.PlantToolsCommon.Msg_SavePermissionRequired, ex);
			}
			catch (System.InvalidOperationException ex)
			{
				throw new SettingsException(Resources.PlantToolsCommon.Msg_ErrorDuringFileSaving, ex);
			}
			catch (System.IO.IOException ex)
			{
				throw new SettingsException(Resources.PlantToolsCommon.Msg_ErrorDuringFileSaving, ex);
			}
			catch (UnauthorizedAccessException ex)
			{
				throw new SettingsException(Resources.PlantToolsCommon.Msg_SavePermissionRequired, ex);
			}
			catch (PathHelperException ex)
			{
				// A PathHelperException from directory creation is wrapped but keeps its own
				// message.
				throw new SettingsException(ex.Message, ex);
			}
		}
		#endregion
	}
}
