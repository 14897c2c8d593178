using System;

namespace FenroNor.PlantToolsCommon
{
	public static class AutoCADVersionHelper
	{
		#region Public methods
		#region AutoCAD related

		/// <summary>
		/// Gets AutoCAD version number corresponding to AutoCAD version.
		/// </summary>
		/// <param name="version">AutoCAD version.</param>
		/// <returns>Version of AutoCAD or other acccording app.</returns>
		public static AutoCADVersion GetVersionFromMajor(Version version)
		{
			switch (version.ToString(2))
			{
				case "17.2":
					return AutoCADVersion.v2009;
				case "18.0":
					return AutoCADVersion.v2010;
				case "18.1":
					return AutoCADVersion.v2011;
				case "18.2":
					return AutoCADVersion.v2012;
				case "19.0":
					return AutoCADVersion.v2013;
				case "19.1":
					return AutoCADVersion.v2014;
				case "20.0":
					return AutoCADVersion.v2015;
				case "20.1":
					return AutoCADVersion.v2016;
				case "21.0":
					return AutoCADVersion.v2017;
				case "22.0":
					return AutoCADVersion.v2018;
				case "23.0":
					return AutoCADVersion.v2019;
				case "23.1":
					return AutoCADVersion.v2020;
				default:
					throw new NotSupportedException("AutoCAD version not supported");
			}
		}
		#endregion

		#region Plant3d related

		/// <summary>
		/// Checks weather project version is supported.
		/// </summary>
		/// <param name="acadVersion">AutoCAD version.</param>
		/// <param name="projectVersion">Project version.</param>
		/// <returns>Whether the project version is supported or not.</returns>
		public static bool IsProjectVersionSupported(AutoCADVersion acadVersion, string projectVersion)
		{
			// Numbers below 10 are major releases; 91 and 92 come after 9 in this numbering.
			int version;
			// Int pareses success, project version is number
			if (int.TryParse(projectVersion, out version))
			{
				// Map plant 3d version into AutoCAD version.
				if (version <= 2)
					return acadVersion == AutoCADVersion.v2009;
				switch (version)
				{
					case 3:
						return acadVersion == AutoCADVersion.v2010;
					case 4:
						return acadVersion == AutoCADVersion.v2011;
					case 5:
						return acadVersion == AutoCADVersion.v2012;
					case 6:
						return acadVersion == AutoCADVersion.v2013;
					case 7:
						return acadVersion == AutoCADVersion.v2014;
					case 8:
						return acadVersion == AutoCADVersion.v2015;
					case 9:
						return acadVersion == AutoCADVersion.v2016;
					case 91:
						return acadVersion == AutoCADVersion.v2017;
					case 92:
						// Project version 92 is accepted by three releases, while
						// GetProjectVersion tells them apart by the minor number.
						if (acadVersion == AutoCADVersion.v2018 ||
							acadVersion == AutoCADVersion.v2019 ||
							acadVersion == AutoCADVersion.v2020)
							return true;
						break;
				}
			}
			// Non-numeric strings and numbers above 9 other than 91 and 92 end up here.
			return false;
		}

		/// <summary>
		/// Gets corresponding Plant3d version number corresponding to Plant3d version.
		/// </summary>
		/// <param name="version">Plant3d version.</param>
		/// <param name="versionMinor">Plant3d version minor.</param>
		/// <returns>AutoCAD project version.</returns>
		public static AutoCADVersion GetProjectVersion(string version, string versionMinor)
		{
			int actualVersion;
			// A minor part that is not a number quietly counts as 0.
			if (int.TryParse(version, out actualVersion))
			{
				int actualVersionMinor = 0;
				if(string.IsNullOrEmpty(versionMinor) == false)
				{
					int.TryParse(versionMinor, out actualVersionMinor);
				}
				// Map project version into AutoCAD version.
				if (actualVersion <= 2)
					return AutoCADVersion.v2009;
				switch (actualVersion)
				{
					case 3:
						return AutoCADVersion.v2010;
					case 4:
						return AutoCADVersion.v2011;
					case 5:
						return AutoCADVersion.v2012;
					case 6:
						return AutoCADVersion.v2013;
					case 7:
						return AutoCADVersion.v2014;
					case 8:
						return AutoCADVersion.v2015;
					case 9:
						return AutoCADVersion.v2016;
					case 91:
						return AutoCADVersion.v2017;
					case 92:
						// Only minors 0, 1 and 2 map, so version 92 with any other minor throws
						// below.
						if(actualVersionMinor == 0)
							return AutoCADVersion.v2018;
						if (actualVersionMinor == 1)
							return AutoCADVersion.v2019;
						if (actualVersionMinor == 2)
							return AutoCADVersion.v2020;
						break;
				}
			}
			throw new NotSupportedException(string.Format("Project version {0} not supported", version));
		}

		/// <summary>
		/// Convert AutoCADVersion version to string to use in filename.
		/// </summary>
		/// <param name="version">ACAD version.</param>
		/// <returns>String represents version in filename.</returns>
		public static string GetAutoCADVersionDisplayName(AutoCADVersion version)
		{
			// Names follow the release year, such as v2015 to "2015".
			switch (version)
			{
				case AutoCADVersion.v2009:
					return "2009";
				case AutoCADVersion.v2010:
					return "2010";
				case AutoCADVersion.v2011:
					return "2011";
				case AutoCADVersion.v2012:
					return "2012";
				case AutoCADVersion.v2013:
					return "2013";
				case AutoCADVersion.v2014:
					return "2014";
				case AutoCADVersion.v2015:
					return "2015";
				case AutoCADVersion.v2016:
					return "2016";
				case AutoCADVersion.v2017:
					return "2017";
				case AutoCADVersion.v2018:
					return "2018";
				case AutoCADVersion.v2019:
					return "2019";
				case AutoCADVersion.v2020:
					return "2020";
				default:
					throw new ArgumentOutOfRangeException("version");
			}
		}
		#endregion
		#endregion
	}
}
