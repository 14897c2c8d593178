using System.Globalization;
using FenroNor.Swp.Resources;
using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
	// Provides static methods applicable for whole Swp module.
	public static class Swp
	{
		// Should be called by each module which needs Swp during boot after detection of language but before first UI is shown.
		public static void SetResourcesLanguage(Language language)
		{
			// Any language other than English or German leaves the culture unchanged, so texts
			// keep whatever culture was set before.
			switch (language)
			{
				case Language.English:
					Resources.Swp.Culture = new CultureInfo("en");
					break;
				case Language.German:
					Resources.Swp.Culture = new CultureInfo("de");
					break;
			}

			// The common module's texts are switched too, since the form also shows its Cancel
			// text.
			PlantToolsCommon.PlantToolsCommon.SetResourcesLanguage(language);
		}
	}
}
