using System;

namespace FenroNor.Swp
{
    /// <summary>
    /// Range of product versions a license is valid for. An empty bound leaves that side open.
    /// Versions are compared part by part as numbers ("2019.1" &lt; "2019.10"); missing parts count as 0.
    /// </summary>
    public class VersionsInterval
    {
        public VersionsInterval()
        {
        }

        public VersionsInterval(string lowestVersion, string highestVersion, string lowestVersionDescription, string highestVersionDescription)
        {
            LowestVersion = lowestVersion;
            HighestVersion = highestVersion;
            LowestVersionDescription = lowestVersionDescription;
            HighestVersionDescription = highestVersionDescription;
        }

        public string LowestVersion { get; set; }

        public string HighestVersion { get; set; }

        public string LowestVersionDescription { get; set; }

        public string HighestVersionDescription { get; set; }

        /// <summary>
        /// True when at least one bound is given, every given bound is a version and lowest &lt;= highest.
        /// </summary>
        public bool IsIntervalValid
        {
            get
            {
                bool hasLowest = !string.IsNullOrEmpty(LowestVersion), hasHighest = !string.IsNullOrEmpty(HighestVersion);
                if (hasLowest && hasHighest)
                    return CompareVersions(LowestVersion, HighestVersion) <= 0;
                return (hasLowest && CompareVersions(LowestVersion, LowestVersion) == 0)
                    || (hasHighest && CompareVersions(HighestVersion, HighestVersion) == 0);
            }
        }

        public bool IsVersionValid(string version)
        {
            return IsVersionValid(version, LowestVersion, HighestVersion);
        }

        /// <summary>
        /// True when version lies within [lowestVersion, highestVersion]; a version that cannot be read is not valid.
        /// </summary>
        public static bool IsVersionValid(string version, string lowestVersion, string highestVersion)
        {
            if (!string.IsNullOrEmpty(lowestVersion) && !(CompareVersions(lowestVersion, version) <= 0))
                return false;
            if (!string.IsNullOrEmpty(highestVersion) && !(CompareVersions(version, highestVersion) <= 0))
                return false;
            return true;
        }

        public override bool Equals(object obj)
        {
            var other = obj as VersionsInterval;
            return other != null && LowestVersion == other.LowestVersion && HighestVersion == other.HighestVersion
                && LowestVersionDescription == other.LowestVersionDescription && HighestVersionDescription == other.HighestVersionDescription;
        }

        public override int GetHashCode()
        {
            return (LowestVersion + "|" + HighestVersion).GetHashCode();
        }

        /// <summary>
        /// Sign of a - b, or null when either is not a dotted number.
        /// </summary>
        private static int? CompareVersions(string a, string b)
        {
            string[] pa = (a ?? string.Empty).Split('.'), pb = (b ?? string.Empty).Split('.');
            int? result = 0;
            for (int i = 0; i < Math.Max(pa.Length, pb.Length); i++)
            {
                long x = 0, y = 0;
                if ((i < pa.Length && !long.TryParse(pa[i], out x)) || (i < pb.Length && !long.TryParse(pb[i], out y)))
                    return null;
                if (result == 0 && x != y)
                    result = x < y ? -1 : 1;
            }
            return result;
        }
    }
}
