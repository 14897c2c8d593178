/*
 * Base for PLS responses: subclasses supply GetAsString and share the '|' field separator and
 * helpers that write and read dates as yyyy-MM-dd.
 */
using System;

namespace FenroNor.Swp
{
    public abstract class PLSResponse
    {
        protected const char Separator = '|';
        protected const char DateTimeSeparator = '-';

        public abstract string GetAsString();

        protected static DateTime ParseDate(string str)
        {
            if (string.IsNullOrEmpty(str))
                throw new ArgumentException("Invalid argument", "str");

            // Exactly three dash-separated parts are required; int.Parse rejects non-numeric
            // parts, and the DateTime constructor rejects out-of-range values such as month 13.
            string[] comp = str.Split(DateTimeSeparator);
            if (comp.Length != 3)
                throw new ArgumentException("Invalid argument", "str");

            int year = int.Parse(comp[0]);
            int month = int.Parse(comp[1]);
            int day = int.Parse(comp[2]);
            var dt = new DateTime(year, month, day);

            return dt;
        }

        protected static string DateToString(DateTime dt)
        {
            var res = dt.ToString(string.Format("yyyy{0}MM{0}dd", DateTimeSeparator));

            return res;
        }
    }
}
