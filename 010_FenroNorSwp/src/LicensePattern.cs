/*
 * Checks whether a serial number has the license format: five digits, five digits, six digits and
 * then one or more digits, joined by hyphens.
 */
using System.Text.RegularExpressions;

namespace FenroNor.Swp
{
    public static class LicensePattern
    {
        private const string Pattern = @"\d\d\d\d\d-\d\d\d\d\d-\d\d\d\d\d\d-\d+";

        public static bool IsValidSerialNumberFormat(string serialNumber)
        {
            bool isValidSerialNumberFormat;
            // Null or empty input returns false without running the regex.
            if (!string.IsNullOrEmpty(serialNumber))
            {               
                // IsMatch is not anchored, so the format may appear anywhere inside a longer
                // string and still match.
                isValidSerialNumberFormat = Regex.IsMatch(serialNumber, Pattern);
            }
            else
            {
                isValidSerialNumberFormat = false;
            }
            return isValidSerialNumberFormat;
        }
    }
}
