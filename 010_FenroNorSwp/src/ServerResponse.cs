/*
 * Holds the wire format shared by the activation server responses. Fields are joined by '#',
 * optional ones carry a bracketed code prefix such as "[LV]", and dates are written as invariant
 * yyyy-MM-dd. Subclasses implement GetAsString to write their fields and use the static helpers
 * here to code, decode and parse each field. This includes the ','-separated product records of
 * network licences.
 */
using System;
using System.Globalization;

namespace FenroNor.Swp
{
    /// <summary>
    /// Base class of the activation server responses: '#'-separated fields, optional ones marked by a code prefix.
    /// </summary>
    public abstract class ServerResponse
    {
        protected const char Separator = '#';
        protected const string RentalStartDateCode = "[RSD]";
        protected const string RentalEndDateCode = "[RED]";
        protected const string LowestVersionCode = "[LV]";
        protected const string HighestVersionCode = "[HV]";
        protected const string LowestVersionDescriptionCode = "[LVD]";
        protected const string HighestVersionDescriptionCode = "[HVD]";
        protected const string SubscriptionEndDateCode = "[SED]";
        private const string DateFormat = "yyyy-MM-dd";

        public abstract string GetAsString();

        protected static string DateToString(DateTime date)
        {
            // The invariant culture keeps digits and separators the same on every machine; 31 Jan
            // 2027 becomes "2027-01-31".
            return date.ToString(DateFormat, CultureInfo.InvariantCulture);
        }

        protected static DateTime DateFromString(string str)
        {
            // ParseExact throws FormatException for any other form, including an empty string.
            // CheckLicenseInfoServerResponse therefore checks for an empty date before calling.
            return DateTime.ParseExact(str, DateFormat, CultureInfo.InvariantCulture);
        }

        protected static string RentalStartDateToString(DateTime date)
        {
            return RentalStartDateCode + DateToString(date);
        }

        protected static string RentalEndDateToString(DateTime date)
        {
            return RentalEndDateCode + DateToString(date);
        }

        protected static string SubscriptionEndDateToString(DateTime date)
        {
            return SubscriptionEndDateCode + DateToString(date);
        }

        protected static DateTime RentalStartDateFromString(string str)
        {
            // Strips the code and parses the rest, so "[RSD]2026-01-01" yields 1 Jan 2026. The
            // caller has already matched the prefix.
            return DateFromString(str.Substring(RentalStartDateCode.Length));
        }

        protected static DateTime RentalEndDateFromString(string str)
        {
            return DateFromString(str.Substring(RentalEndDateCode.Length));
        }

        protected static string LowestVersionToString(string version)
        {
            return LowestVersionCode + version;
        }

        protected static string HighestVersionToString(string version)
        {
            return HighestVersionCode + version;
        }

        protected static string LowestVersionDescriptionToString(string description)
        {
            return LowestVersionDescriptionCode + description;
        }

        protected static string HighestVersionDescriptionToString(string description)
        {
            return HighestVersionDescriptionCode + description;
        }

        /// <summary>
        /// Returns the value after the code when the field carries it, otherwise null.
        /// </summary>
        protected static string CodedValue(string field, string code)
        {
            // Uses an ordinal match, so the result depends only on the characters and not on the
            // current culture.
            return field.StartsWith(code, StringComparison.Ordinal) ? field.Substring(code.Length) : null;
        }

        /// <summary>
        /// Reads one product of a network licence: name,count then coded optional fields.
        /// </summary>
        protected static ProductData ProductDataFromString(string str)
        {
            // Fields are split on ',', so the name is fields[0] and the count fields[1]. Fewer
            // than two fields throws IndexOutOfRangeException, and a non-numeric count throws
            // FormatException.
            string[] fields = str.Split(',');
            var product = new ProductData { ProductName = fields[0], Count = int.Parse(fields[1], CultureInfo.InvariantCulture) };
            // Optional fields may come in any order and unknown codes are skipped. For
            // "Prod,5,[LV]1.0,[SED]2027-01-31" the product gets count 5, LowestVersion "1.0" and
            // SubscriptionEndDate 31 Jan 2027.
            for (int i = 2; i < fields.Length; i++)
            {
                string f = fields[i];
                if (f.StartsWith(RentalStartDateCode)) product.RentalStartDate = RentalStartDateFromString(f);
                else if (f.StartsWith(RentalEndDateCode)) product.RentalEndDate = RentalEndDateFromString(f);
                else if (f.StartsWith(SubscriptionEndDateCode)) product.SubscriptionEndDate = DateFromString(CodedValue(f, SubscriptionEndDateCode));
                else if (f.StartsWith(LowestVersionDescriptionCode)) product.LowestVersionDescription = CodedValue(f, LowestVersionDescriptionCode);
                else if (f.StartsWith(HighestVersionDescriptionCode)) product.HighestVersionDescription = CodedValue(f, HighestVersionDescriptionCode);
                else if (f.StartsWith(LowestVersionCode)) product.LowestVersion = CodedValue(f, LowestVersionCode);
                else if (f.StartsWith(HighestVersionCode)) product.HighestVersion = CodedValue(f, HighestVersionCode);
            }
            return product;
        }
    }
}
