/*
 * Builds the full path of the language-specific help file inside a Documentation folder under the
 * machine's common program files directory. No existence check is made on the result.
 */
using System;
using System.IO;

namespace FenroNor.PlantToolsCommon
{
    public static class PlantToolsDocumentation
    {
        #region Constants

        public const String HelpFileEn = "PlantTools-EN.chm";
        public const String HelpFileDe = "PlantTools-DE.chm";

        #endregion

        public static String GetHelpFilePath(Language language)
        {
            String path = String.Empty;

            String basePath =
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles),
                             @"FenroNor\PlantTools\Documentation");

            // A Language value other than English or German falls through, and the method returns
            // an empty string.
            switch (language)
            {
                case Language.English:
                    path = Path.Combine(basePath, HelpFileEn);
                    break;
                case Language.German:
                    path = Path.Combine(basePath, HelpFileDe);
                    break;
            }

            return path;
        }
    }
}
