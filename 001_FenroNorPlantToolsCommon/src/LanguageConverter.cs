/*
 * Maps the Language enum to a culture id and to localized display text for property grids.
 */
using System;
using System.ComponentModel;
using FenroNor.PlantToolsCommon.Resources;

namespace FenroNor.PlantToolsCommon
{
    public static class LanguageHelper
    {
        public static int GetLanguageCultureId(Language lang)
        {
            // Only German gets 407; every other value, English included, gets 409.
            return lang == Language.German ? 407 : 409;
        }
    }

    /// <summary>
    /// Enum type converter for Language type properties used in PropertyGrids
    /// </summary>
    public class LanguageConverter : EnumConverter
    {
        public LanguageConverter(Type enumType) : base(enumType)
        {
        }

        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType)
        {
            // Only conversions to string are localized; null values and other target types go to
            // the base EnumConverter. A value other than English or German shows as an empty
            // string.
            if (value != null && destinationType == typeof(string))
            {
                Language lang = (Language)value;
                switch (lang)
                {
                    case Language.English:
                        return Resources.PlantToolsCommon.Language_English;
                    case Language.German:
                        return Resources.PlantToolsCommon.Language_German;
                    default:
                        return string.Empty;
                }
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }
    }
}
