/*
 * Resolves registry paths and values for AutoCAD-based products, keyed by AutoCAD version and
 * product type. GetVersionRootKey builds the product path; every other method starts from it. Some
 * add FixedProfile, and some find the active profile under Profiles. They then read values from
 * that profile's General subkey or, for the content folder, from the local-machine Variables
 * subkey. Each step returns null when something is missing, and that null passes straight through
 * to the caller. The code only reads the registry.
 */
using Microsoft.Win32;
using log4net;

namespace FenroNor.PlantToolsCommon
{
	/// <summary>
	/// Provides access to services implemented in AutoCADRegistryUtil class.
	/// </summary>
	public static class AutoCADRegistryUtil
	{
		#region Fields

		/// <summary>
		/// Gets affiliated logger.
		/// </summary>
		private static readonly ILog Log = LogManager.GetLogger(typeof(AutoCADRegistryUtil));

		/// <summary>
		/// Path pieces shared by every path built here and by callers composing their own subkeys.
		/// The local-machine and current-user software keys differ only in letter case.
		/// </summary>
		public const string RegPathDivider = "\\";
		public const string LocalSoftwareKey = "SOFTWARE";
		public const string CurrentUserSoftwareKey = "Software";
		public const string AutoDeskKey = "Autodesk" + RegPathDivider + "AutoCAD";
		public const string CurrentVersionKey = "CurVer";
		public const string ProfileStorageKey = "ProfileStorage";
		public const string PlantContentFolderKey = "PLANTCONTENTFOLDER";
		public const string GeneralKey = "General";

		#endregion

		#region ACAD version specific registry methods

		/// <summary>
		/// Builds the full registry path, hive name included, of one product under one AutoCAD
		/// release. The version picks the release subkey and, together with the type, the product
		/// subkey. From v2018 on, the product subkey no longer depends on the type. An unlisted
		/// version throws ArgumentOutOfRangeException.
		/// </summary>
		public static string GetVersionRootKey(AutoCADVersion version, PlantType type, bool localMachine = false)
		{
			string profilesBase = (localMachine ? LocalSoftwareKey : CurrentUserSoftwareKey) +
				RegPathDivider + AutoDeskKey + RegPathDivider;

			// key carries the hive name because Registry.GetValue needs it, while keyForSearch
			// stays relative for OpenSubKey on the current-user hive.
			string key = (localMachine ? "HKEY_LOCAL_MACHINE" : "HKEY_CURRENT_USER") +
				RegPathDivider + profilesBase;
			string keyForSearch = profilesBase;
			string productKey = string.Empty;
			string versionKey = string.Empty;
			switch (version)
			{
				case AutoCADVersion.v2009:
					versionKey = "R17.2";
					if (type == PlantType.PID) productKey = "ACAD-7016";
					else if (type == PlantType.Plant3D) productKey = "ACAD-7017";
					break;
				case AutoCADVersion.v2010:
					versionKey = "R18.0";
					if (type == PlantType.PID) productKey = "ACAD-8016";
					else if (type == PlantType.Plant3D) productKey = "ACAD-8017";
					break;
				case AutoCADVersion.v2011:
					versionKey = "R18.1";
					if (type == PlantType.PID) productKey = "ACAD-9016";
					else if (type == PlantType.Plant3D) productKey = "ACAD-9017";
					break;
				case AutoCADVersion.v2012:
					versionKey = "R18.2";
					if (type == PlantType.PID) productKey = "ACAD-A016";
					else if (type == PlantType.Plant3D) productKey = "ACAD-A017";
					break;
				case AutoCADVersion.v2013:
					versionKey = "R19.0";
					if (type == PlantType.PID) productKey = "ACAD-B016";
					else if (type == PlantType.Plant3D) productKey = "ACAD-B017";
					break;
				case AutoCADVersion.v2014:
					versionKey = "R19.1";
					if (type == PlantType.PID) productKey = "ACAD-D016";
					else if (type == PlantType.Plant3D) productKey = "ACAD-D017";
					break;
				case AutoCADVersion.v2015:
					versionKey = "R20.0";
					if (type == PlantType.PID) productKey = "ACAD-E016";
					else if (type == PlantType.Plant3D) productKey = "ACAD-E017";
					break;
				case AutoCADVersion.v2016:
					versionKey = "R20.1";
					if (type == PlantType.PID) productKey = "ACAD-F016";
					else if (type == PlantType.Plant3D) productKey = "ACAD-F017";
					break;
				case AutoCADVersion.v2017:
					versionKey = "R21.0";
					if (type == PlantType.PID) productKey = "ACAD-0016";
					else if (type == PlantType.Plant3D) productKey = "ACAD-0017";
					break;
				case AutoCADVersion.v2018:
					versionKey = "R22.0";
					productKey = "ACAD-1017";
					break;
				case AutoCADVersion.v2019:
					versionKey = "R23.0";
					productKey = "ACAD-2017";
					break;
				case AutoCADVersion.v2020:
					versionKey = "R23.1";
					productKey = "ACAD-3017";
					break;
				default:
					throw new System.ArgumentOutOfRangeException("version");
			}
			key = key + versionKey;
			keyForSearch = keyForSearch + versionKey;
			// For the local machine the path is returned without checking that it exists, e.g.
			// v2013 with PID gives HKEY_LOCAL_MACHINE\SOFTWARE\Autodesk\AutoCAD\R19.0\ACAD-B016.
			if (localMachine)
			{
				return key + RegPathDivider + productKey;
			}
			else
			{
				// For the current user, the release's CurVer value decides. If it begins with the
				// product key, its whole value becomes the last segment. Otherwise the first
				// release subkey that begins with the product key and contains a colon is used.
				// Null means CurVer is missing or empty, or no subkey matched.
				object curVerValue = Registry.GetValue(key, CurrentVersionKey, null);
				if (curVerValue != null)
				{
					string curVerString = curVerValue as string;
					if (!string.IsNullOrEmpty(curVerString))
					{
						if (curVerString.StartsWith(productKey))
						{
							return key + RegPathDivider + curVerString;
						}
						else
						{
							// search for another one configured
							using (RegistryKey profilesBaseKey = Registry.CurrentUser.OpenSubKey(keyForSearch, false))
							if (profilesBaseKey != null)
							{
								foreach (string s in profilesBaseKey.GetSubKeyNames())
								{
									if (s.StartsWith(productKey) && s.Contains(":"))
									{
										return key + RegPathDivider + s;
									}
								}
							}
						}
					}
				}
			}
			return null;
		}

		/// <summary>
		/// Appends FixedProfile to the current-user product path; null when that path cannot be
		/// resolved.
		/// </summary>
		public static string GetFixedProfileKey(AutoCADVersion version, PlantType type)
		{
			string versionKey = GetVersionRootKey(version, type);
			if (string.IsNullOrEmpty(versionKey)) return null;
			return versionKey + RegPathDivider + "FixedProfile";
		}

		/// <summary>
		/// Reads ProfileStorage from FixedProfile\General; null if the path fails, the value is
		/// absent or it is not a string.
		/// </summary>
		public static string GetFixedProfileStorage(AutoCADVersion version, PlantType type)
		{
			string key = GetFixedProfileKey(version, type);
			if (string.IsNullOrEmpty(key)) return null;
			return Registry.GetValue(key + RegPathDivider + GeneralKey, ProfileStorageKey, null) as string;
		}

		/// <summary>
		/// Finds the active profile: the default value of the Profiles key names the profile
		/// subkey, so a default value of P gives a path ending in Profiles\P.
		/// </summary>
		public static string GetUnnamedProfileKey(AutoCADVersion version, PlantType type)
		{
			string versionKey = GetVersionRootKey(version, type);
			if (string.IsNullOrEmpty(versionKey))
			{
				Log.Info("GetUnnamedProfileStorage is null");
				return null;
			}
			string unnamedProfileKey = versionKey + RegPathDivider + "Profiles";
			Log.Info("GetUnnamedProfileStorage unnamedProfileKey = " + unnamedProfileKey);
			// An empty value name makes Registry.GetValue read the key's default value; it returns
			// null when the key or that value is missing.
			object keyValue = Registry.GetValue(unnamedProfileKey, string.Empty, null);
			if (keyValue != null)
			{
				string s = keyValue as string;
				unnamedProfileKey = unnamedProfileKey + RegPathDivider + s;
				Log.Info("GetUnnamedProfileStorage unnamedProfileKey is " + unnamedProfileKey);
				return unnamedProfileKey;
			}
			return null;
		}

		public static string GetUnnamedProfileStorage(AutoCADVersion version, PlantType type)
		{
			string key = GetUnnamedProfileKey(version, type);
			if (string.IsNullOrEmpty(key))
			{
				Log.Info("GetUnnamedProfileStorage is null");
				return null;
			}
			string unnamedProfileKey = key + RegPathDivider + GeneralKey;
			Log.Info("GetUnnamedProfileStorage unnamedProfileKey is " + unnamedProfileKey);
			object value = Registry.GetValue(unnamedProfileKey, ProfileStorageKey, null);
			if (value == null)
			{
				return null;
			}
			Log.Info("GetUnnamedProfileStorage return " + value);
			return value as string;
		}

		/// <summary>
		/// Unlike the other readers, this uses the local-machine product path and reads the default
		/// value of its Variables\PLANTCONTENTFOLDER subkey.
		/// </summary>
		public static string GetPlantContentFolder(AutoCADVersion version, PlantType type)
		{
			string versionKey = GetVersionRootKey(version, type, true);
			if (string.IsNullOrEmpty(versionKey)) return null;
			return Registry.GetValue(versionKey + @"\Variables\" + PlantContentFolderKey, string.Empty, null) as string;
		}

		/// <summary>
		/// Reads TemplatePath from the active profile's General subkey; GetPlantSupportPath reads
		/// DGNMAPPINGPATH the same way.
		/// </summary>
		public static string GetTemplatePath(AutoCADVersion version, PlantType type)
		{
			string key = GetUnnamedProfileKey(version, type);
			if (string.IsNullOrEmpty(key)) return null;
			return Registry.GetValue(key + RegPathDivider + GeneralKey, "TemplatePath", null) as string;
		}

		public static string GetPlantSupportPath(AutoCADVersion version, PlantType type)
		{
			string key = GetUnnamedProfileKey(version, type);
			if (string.IsNullOrEmpty(key)) return null;
			return Registry.GetValue(key + RegPathDivider + GeneralKey, "DGNMAPPINGPATH", null) as string;
		}

		#endregion
	}
}
