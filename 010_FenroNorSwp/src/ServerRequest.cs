/*
 * Base for server requests. Subclasses supply a request type and a string body, and the protected
 * helpers write and read values tagged with a bracketed prefix code.
 */
using System;
using System.Globalization;

namespace FenroNor.Swp
{
    public abstract class ServerRequest
    {
        protected const char Separator = '#';

        protected const string CustomerUtcTimezoneOffsetCode = "[CUTO]";

        protected const string PCNameCode = "[PCNAME]";

        public abstract RequestType RequestType { get; }

        public abstract string GetAsString();

        /// <summary>
        /// Writes one decimal place in the invariant culture. For example, 5.5 gives [CUTO]5.5 and
        /// -3 gives [CUTO]-3.0.
        /// </summary>
        protected static string CustomerUtcTimezoneOffsetToString(double offset)
        {
            string str = String.Format("{0}{1}", CustomerUtcTimezoneOffsetCode, offset.ToString("0.0", CultureInfo.InvariantCulture));
            return str;
        }

        /// <summary>
        /// Removes the prefix by length without checking it, so the input must begin with the code;
        /// Double.Parse throws on non-numeric text.
        /// </summary>
        protected static double CustomerUtcTimezoneOffsetFromString(string str)
        {
            string contentString = str.Remove(0, CustomerUtcTimezoneOffsetCode.Length);
            double offset = Double.Parse(contentString, CultureInfo.InvariantCulture);
            return offset;
        }

        protected static string PCNameToString(string pcName)
        {
            string str = String.Format("{0}{1}", PCNameCode, pcName);
            return str;
        }

        /// <summary>
        /// Unlike the offset reader, this returns null, empty or unprefixed text unchanged.
        /// </summary>
        protected static string PCNameFromString(string str)
        {
            if (!string.IsNullOrEmpty(str))
            {
                if (str.StartsWith(PCNameCode))
                {
                    return str.Remove(0, PCNameCode.Length);
                }
            }
            return str;
        }
    }
}
