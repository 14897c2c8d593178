using System;
using System.Collections.Specialized;
using System.Globalization;
using System.Xml;
using Microsoft.Win32;
using log4net;

namespace FenroNor.PlantToolsCommon
{
	/// <summary>
	/// Provides access to services implemented in MruProjectUtil class.
	/// </summary>
	public static class MruProjectUtil
	{
		#region Constants

		private const string FenroNorKey = "FenroNor";
		private const string PlantToolsKey = "PlantTools";

		#endregion

		#region Fields

		/// <summary>
		/// Gets affiliated logger.
		/// </summary>
		private static readonly ILog Log = LogManager.GetLogger(typeof(MruProjectUtil));

		#endregion

		#region Private methodes

		/// <summary>
		/// Reads list of most recently opened projects from AutoCAD profile XML file.
		/// </summary>
		/// <param name="profileFile">Profile file.</param>
		/// <returns>List of most recently opened project.</returns>
		private static StringCollection ReadMRUFromProfile(string profileFile)
		{
			// Failures are logged and give back whatever was collected so far, never null.
			StringCollection result = new StringCollection();
			try
			{
				XmlDocument doc = new XmlDocument();
				// With no resolver, external DTDs and entities are not fetched while loading the
				// profile.
				doc.XmlResolver = null;
				doc.Load(profileFile);
				if (doc.DocumentElement != null)
				{
					XmlNodeList nodes = doc.DocumentElement.SelectNodes("./StorageRoot/AcApData/AdUiTools/ToolsInfo/Tool/MRULIST");
					if (nodes == null || nodes.Count == 0) return result;
					XmlNode node = nodes[0];
					if (node == null || node.Attributes == null) return result;
					System.Collections.Generic.List<XmlAttribute> mruAttributes = new System.Collections.Generic.List<XmlAttribute>();
					foreach (XmlAttribute attr in node.Attributes)
					{
						// This test also matches attributes named only "MRU" or with a non-numeric
						// tail; the parse below then throws and stops the list.
						if (attr.Name.StartsWith("MRU", StringComparison.OrdinalIgnoreCase))
						{
							mruAttributes.Add(attr);
						}
					}
					if (mruAttributes.Count > 0)
					{
						foreach (XmlAttribute attr in mruAttributes)
						{
							int index = Convert.ToInt32(attr.Name.Substring(3), CultureInfo.InvariantCulture);
							// Insert needs index minus one to be at most the current count, so
							// attributes must appear in rising order with no gaps, such as MRU1,
							// MRU2; otherwise the read stops with what it has.
							result.Insert(index - 1, attr.InnerText);
						}
					}
				}
			}
			catch (Exception e)
			{
				Log.Error("[ReadMRUFromProfile] - exception caught", e);
			}

			return result;
		}
		#endregion

		#region Public methods

		/// <summary>
		/// Gets most recently opened projects in specified product.
		/// </summary>
		/// <param name="version">AutoCAD version.</param>
		/// <param name="type">Plant Tools product type.</param>
		/// <returns>List of most recently opened project.</returns>
		public static StringCollection MostRecentlyUsedProjects(AutoCADVersion version, PlantType type)
		{
			StringCollection result = null;
			// do first search in specific user profile
			string fixedProfileStorage = AutoCADRegistryUtil.GetFixedProfileStorage(version, type);
			if (string.IsNullOrEmpty(fixedProfileStorage) == false)
			{
				// A fixed profile that exists but holds no entries still falls through to the
				// unnamed profile.
				result = ReadMRUFromProfile(fixedProfileStorage);
			}
			// if not found search in unnamed profile
			if (result == null || result.Count == 0)
			{
				// A null storage path makes Load throw, which ReadMRUFromProfile logs and turns
				// into an empty list.
				result = ReadMRUFromProfile(AutoCADRegistryUtil.GetUnnamedProfileStorage(version, type));
			}
			if (result == null)
			{
				result = new StringCollection();
			}
			return result;
		}

		/// <summary>
		/// Gets most recently opened projects in specified product.
		/// </summary>
		/// <param name="appName">Appplication name.</param>
		/// <param name="version">AutoCAD version.</param>
		/// <returns>List of most recently opened project.</returns>
		public static StringCollection MostRecentlyUsedProjects(string appName, AutoCADVersion version)
		{
			StringCollection result = new StringCollection();
			try
			{
				// find saved setting in the application's MRUProjects registry key
				string belvoViaToolsSubkeyPath = AutoCADRegistryUtil.CurrentUserSoftwareKey + AutoCADRegistryUtil.RegPathDivider +
														FenroNorKey + AutoCADRegistryUtil.RegPathDivider + PlantToolsKey + AutoCADRegistryUtil.RegPathDivider + appName;
				using (RegistryKey belvoViaToolsSubKey = Registry.CurrentUser.OpenSubKey(belvoViaToolsSubkeyPath))
				if (belvoViaToolsSubKey != null)
				{
					using (RegistryKey mruProjectsSubKey = belvoViaToolsSubKey.OpenSubKey("MRUProjects"))
					if (mruProjectsSubKey != null)
					{
						// Values are named after the enum member text, such as "v2015", so
						// renaming a member orphans saved lists.
						string value = mruProjectsSubKey.GetValue(version.ToString()) as string;
						if (!string.IsNullOrEmpty(value))
						{
							// Stored as paths each followed by ';'; empty pieces, including the
							// trailing one, are dropped.
							string[] projects = value.Split(';');
							foreach (string file in projects)
							{
								if (!string.IsNullOrEmpty(file)) result.Add(file);
							}
						}
					}
				}
				// if no saved settings search in ACAD registry
				if (result.Count == 0)
				{
					// Before 2018 both PID and Plant3D lists are merged, PID first; 2009 has only
					// the PID list, so duplicates can appear in the merged list.
					if (version < AutoCADVersion.v2018)
					{
						result = MostRecentlyUsedProjects(version, PlantType.PID);
						if (version != AutoCADVersion.v2009)
						{
							StringCollection v3dProjects = MostRecentlyUsedProjects(version, PlantType.Plant3D);
							foreach (string s in v3dProjects)
							{
								result.Add(s);
							}
						}
					}
					else
					{
						result = MostRecentlyUsedProjects(version, PlantType.Plant3D);
					}
				}
			}
			catch (Exception ex)
			{
				Log.Error("[MostRecentlyUsedProjects] - caught away exception", ex);
			}
			return result;
		}

		/// <summary>
		/// Saves list of recently used project for specified version of AutoCAD to registry.
		/// </summary>
		/// <param name="appName">Application name.</param>
		/// <param name="version">AutoCAD version.</param>
		/// <param name="mruProjects">List of most recently opened project.</param>
		public static void SaveMostRecentlyUsedProjects(string appName, AutoCADVersion version, StringCollection mruProjects)
		{
			try
			{
				// Must build the same path as the reader in MostRecentlyUsedProjects.
				string belvoViaToolsSubkeyPath = AutoCADRegistryUtil.CurrentUserSoftwareKey + AutoCADRegistryUtil.RegPathDivider + FenroNorKey + AutoCADRegistryUtil.RegPathDivider + PlantToolsKey + AutoCADRegistryUtil.RegPathDivider + appName;
				using (RegistryKey belvoViaToolsSubKey = Registry.CurrentUser.CreateSubKey(belvoViaToolsSubkeyPath))
				if (belvoViaToolsSubKey != null)
				{
					using (RegistryKey mruProjectsSubKey = belvoViaToolsSubKey.CreateSubKey("MRUProjects"))
					if (mruProjectsSubKey != null)
					{
						string value = string.Empty;
						// An empty collection writes an empty string, which the reader treats as
						// nothing saved and falls back to AutoCAD's lists.
						foreach (string mruProject in mruProjects)
						{
							value += mruProject;
							value += ";";
						}
						mruProjectsSubKey.SetValue(version.ToString(), value);
					}
					else
					{
						Log.Error("[SaveMostRecentlyUsedProjects] - failed to open MRUProjects key");
					}
				}
				else
				{
					Log.Error("[SaveMostRecentlyUsedProjects] - failed to open key: " + belvoViaToolsSubkeyPath);
				}
			}
			catch (Exception ex)
			{
				Log.Error("[SaveMostRecentlyUsedProjects] - caught away exception", ex);
			}
		}
		#endregion
	}
}
