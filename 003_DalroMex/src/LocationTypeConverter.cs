using System;
using System.ComponentModel;
using System.Globalization;
using DalroMex.Resources;


using DalroMex.Resources;


namespace DalroMex
{
    using VelvaTro = DalroMex.Resources.VelvaTro;

    public class LocationTypeConverter : EnumConverter
    {
        public LocationTypeConverter(Type enumType) : base(enumType)
        {

        }

        /// <summary>
        /// Shows LocationType values as localized resource text for strings; other conversions use
        /// the enum converter.
        /// </summary>
        public override Object ConvertTo(ITypeDescriptorContext context,
            CultureInfo culture, Object value, Type destinationType)
        {
            if (value != null && destinationType == typeof(System.String))
            {
                LocationType locationType = (LocationType)value;

                switch (locationType)
                {
                    case LocationType.General:
                        return VelvaTro.Location_General;
                    case LocationType.Project:
                        return VelvaTro.Location_Project;
                    case LocationType.Custom:
                        return VelvaTro.Location_Custom;
                }
                // A value outside the three known members shows as an empty string rather than its
                // name.
                return "";
            }


            return base.ConvertTo(context, culture, value, destinationType);
        }
    }
}
