using FenroNor.PlantToolsCommon.Resources;

namespace FenroNor.PlantToolsCommon
{
    public static class PlantToolsCommon
    {
        /// <summary>
        /// Separates the fields of an object serialized to one string, e.g. "2#1.4.0#".
        /// </summary>
        public const char SERIALIZED_OBJECT_DELIMITER = '#';

        /// <summary>
        /// Parses a version of one to four parts ("1", "1.4", "1.4.0.2"); an empty field gives null.
        /// </summary>
        public static System.Version ParsePartVersion(string version)
        {
            if (string.IsNullOrEmpty(version))
                return null;
            return new System.Version(version.Contains(".") ? version : version + ".0");
        }

        /// <summary>
        /// Changes the resource culture for all later messages of this library. Other Language
        /// values leave it unchanged.
        /// </summary>
        public static void SetResourcesLanguage(Language language)
        {
            switch (language)
            {
                case Language.English:
                    FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Culture = new System.Globalization.CultureInfo("en");
                    break;
                case Language.German:
                    FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Culture = new System.Globalization.CultureInfo("de");
                    break;
            }
        }
    }
}
