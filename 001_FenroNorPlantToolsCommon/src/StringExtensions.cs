/*
 * Adds a Contains overload that takes a StringComparison, for example to test case-insensitively;
 * a null substring throws ArgumentNullException.
 */
using System;

namespace FenroNor.PlantToolsCommon
{
    // Extension function
    public static class StringExtensions
    {
        public static bool Contains(this string str, string substring, StringComparison comp)
        {
            if (substring == null)
            {
                throw new ArgumentNullException("substring");
            }

            return str.IndexOf(substring, comp) >= 0;
        }
    }
}
