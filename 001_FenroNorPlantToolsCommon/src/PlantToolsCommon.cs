using FenroNor.PlantToolsCommon.Resources;

namespace FenroNor.PlantToolsCommon
{
    public static class PlantToolsCommon
    {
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
