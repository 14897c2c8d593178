using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.Linq.Expressions;
using System.Text;
using System.Text.RegularExpressions;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Static helpers for joining strings, handling "prefix.column" names, common prefixes, number
    /// masks and inch-aware natural sorting.
    /// </summary>
    public static class StringUtils
    {
        /// <summary>
        /// Auxilliary function to concatenate a string collection
        /// </summary>
        /// <param name="col">string collection</param>
        /// <param name="separator">character used to separate the strings</param>
        /// <returns>the concatenation result or empty string, if collection is empty</returns>
        public static String Concatenate(StringCollection col, char separator)
        {
            return Concatenate(col, separator.ToString());
        }

        /// <summary>
        /// Auxilliary function to concatenate a string collection
        /// </summary>
        /// <param name="col">string collection</param>
        /// <param name="separator">character used to separate the strings</param>
        /// <returns>the concatenation result or empty string, if collection is empty</returns>
        public static String Concatenate(StringCollection col, String separator)
        {
            // The builder stays null until the first item arrives, so it doubles as the "is first
            // item" flag and an empty collection yields String.Empty without any allocation.
            StringBuilder sb = null;

            foreach (String value in col)
            {
                if (sb == null)
                {
                    sb = new StringBuilder();
                    sb.Append(value);
                }
                else
                {
                    sb.Append(separator);
                    sb.Append(value);
                }
            }

            if (sb == null)
            {
                return String.Empty;
            }
            else
            {
                return sb.ToString();
            }
        }

        /// <summary>
        /// Deletes any decoration of the given columnName and retrieves the undecorated column name.
        /// </summary>
        public static string GetUndecoratedColumnName(string columnName)
        {
            // The last dot is used, so "db.table.col" gives "col"; GetDecoration uses the first
            // dot instead and would give "db".
            int lastDotIndex = columnName.LastIndexOf('.');
            // If there is decoration.
            if (lastDotIndex != -1)
            {
                return columnName.Substring(lastDotIndex + 1);
            }
            return columnName;
        }

        /// <summary>
        /// Retrieve the decoration already applyed on a column name
        /// </summary>
        public static string GetDecoration(string decoratedName)
        {
            if (String.IsNullOrEmpty(decoratedName))
            {
                return string.Empty;
            }

            // The first dot is used, so "db.table.col" gives "db", and a name with no dot has no
            // decoration.
            int firstDotIndex = decoratedName.IndexOf('.');

            if (firstDotIndex != -1)
            {
                return decoratedName.Substring(0, firstDotIndex);
            }
            else
            {
                return String.Empty;
            }
        }

        /// <summary>
        /// Check if the column is already decorated.
        /// </summary>
        public static bool IsColumnNameDecorated(string columnName)
        {
            if (String.IsNullOrEmpty(columnName))
            {
                // An empty name throws here too, although ArgumentNullException is the type thrown
                // for it.
                throw new ArgumentNullException("columnName");
            }

            return columnName.LastIndexOf('.') != -1;
        }

        /// <summary>
        /// A null or unparsable string on either side returns false instead of throwing, so two
        /// invalid values never compare equal.
        /// </summary>
        public static bool AreGuidsEqual(string guid1, string guid2)
        {
            try
            {
                return new Guid(guid1) == new Guid(guid2);
            }
            catch (Exception)
            {
            }
            return false;
        }

        public static string ProcessVariables(this string str, PathVariables variables)
        {
			string returnStr = str;

			if (variables != null)
			{
				// Process variables
				foreach (KeyValuePair<string, string> kPair in variables.GetVariables())
				{
					// The key is inserted into the pattern unescaped, so regex metacharacters in a
					// key change what matches; "[X]" is replaced by X's value everywhere in the
					// text.
					Regex rx = new Regex(String.Format(@"\[{0}]", kPair.Key));
					returnStr = rx.Replace(returnStr, kPair.Value);
				}
			}

			return returnStr;
        }

        public static string GetPrefix(params string[] compare)
        {
            string returnPrefix = "";

            // A single argument is returned as it is; an empty array throws
            // IndexOutOfRangeException on compare[0].
            if (compare.Length < 2)
            {
                return compare[0];
            }

            string fullName = compare[0];
            for (int i = 0; i < fullName.Length; i++)
            {
                foreach (string s in compare)
                {
                    // Stops at the first position where any string is shorter or differs; for
                    // "abc1", "abc2" and "ab" the result is "ab".
                    if (i >= s.Length || fullName[i] != s[i])
                    {
                        return returnPrefix;
                    }
                }
                returnPrefix += fullName[i].ToString();
            }

            return returnPrefix;
        }

        /// <summary>
        /// With allowNegative a standard "nN" format string comes back; otherwise the mask is built
        /// character by character from the culture's group sizes, using the format placeholders
        /// '.' and ',' that are shown with the culture's separators.
        /// </summary>
        public static string GetNumberMaskString(bool allowNegative = true, int numberDecimalDigits = -1)
        {
            CultureInfo cultInfo = CultureInfo.CurrentCulture;

            if (numberDecimalDigits < 0)
            {
                numberDecimalDigits = cultInfo.NumberFormat.NumberDecimalDigits;
            }

            // If we allow negative numbers, we use default format.
            if (allowNegative)
            {
                return String.Format("n{0}", numberDecimalDigits);
            }

            // Else we treat each information separately.
            List<int> grpSizes = cultInfo.NumberFormat.NumberGroupSizes.ToList<int>();
            List<char> format = new List<char>();

            // Define decimals
            if (numberDecimalDigits > 0)
            {
                for (int i = 0; i < numberDecimalDigits; i++)
                {
                    format.Add('0');
                }
                format.Add('.');
            }

            // Positive character number (excluding the mask, because the mask does not display numeric value and the the any characters added in the input)
            int charsNumber = 13;
            if (numberDecimalDigits > 0)
            {
                charsNumber += 1 + numberDecimalDigits;
            }
            bool isFirstInteger = true;

            // The culture's first group size applies first; when no further sizes are left the
            // last one keeps repeating, as .NET group sizes do. A size of 0 turns grouping off.
            int nbGrouping = grpSizes[0];
            grpSizes.RemoveAt(0);

            // Add integral numbers
            int nbGrouped = 0;
            // The mask is built from the right, least significant digit first, and reversed
            // afterwards; only the units digit is '0', so a zero still shows one digit.
            do
            {
                if (nbGrouping > 0)
                {
                    if (nbGrouped == nbGrouping)
                    {
                        format.Add(',');
                        nbGrouped = 0;
                        if (grpSizes.Count > 0)
                        {
                            nbGrouping = grpSizes[0];
                            grpSizes.RemoveAt(0);
                        }
                    }
                    nbGrouped++;
                }
                // First integral value must the one not empty (even when we have a 0 value).
                format.Add(isFirstInteger ? '0' : '#');
                // Now we no more the first integral value
                isFirstInteger = false;
            }
            while (format.Count <= charsNumber);

            // Example with two decimals, groups of 3 and "," / ".": the mask comes out
            // "###,###,##0.00" plus further leading '#' up to the length limit.
            format.Reverse();
            return new string(format.ToArray());
        }

        /// <summary>
        /// Converts an inch size to a fixed-width decimal string so plain text ordering follows
        /// numeric size; "1-1/2\"" gives "00000001.50000000".
        /// </summary>
        public static string InchToDecimal(string inch)
        {
            double rvalue = 0;
            foreach (string part in inch.Replace("\"", string.Empty).Split(new char[] { ' ', '\t', '-' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (part.Contains("/"))
                {
                    string[] splitedFraction = part.Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
                    rvalue += (Convert.ToDouble(splitedFraction[0]) / Convert.ToDouble(splitedFraction[1]));
                }
                else
                {
                    rvalue += Convert.ToDouble(part);
                }
            }

            return rvalue.ToString("00000000.00000000");
        }

        /// <summary>
        /// Matches a mixed number ("1 1/2" or "1-1/2"), a fraction ("3/4") or a whole number, each
        /// with an optional inch mark, trying them in that order.
        /// </summary>
        static Regex _checkForUSSize = new Regex(@"(?<USSize>\d+([\s]+|[-])\d+/\d+[\""]?|(\d+/\d+[\""]?)|(\d+[\""]?))", RegexOptions.IgnoreCase);

        private static string SortableSizeKey(string sizeKey)
        {
            string usSize = string.Empty;

            try
            {
                // The trailing inch mark is removed so the replaced text and InchToDecimal see the
                // same characters.
                usSize = _checkForUSSize.Match(sizeKey).Groups["USSize"].Value.TrimEnd(new char[] { '"' });
            }
            catch (ArgumentException)
            {
            }

            if (!string.IsNullOrEmpty(usSize))
            {
                // Only the first size found is replaced with its fixed-width decimal; every
                // occurrence of that same text in the key changes.
                return sizeKey.Replace(usSize, InchToDecimal(usSize));
            }

            return sizeKey;
        }

        /// <summary>
        /// Splits each string into text and digit runs and compares them run by run; sortDict
        /// caches the splits across calls, so one dictionary can be passed in for a whole sort.
        /// </summary>
        public static int NaturalCompare(string firstString, string secondString, Dictionary<string, string[]> sortDict = null)
        {
            if (firstString == secondString)
            {
                return 0;
            }

            if (sortDict == null)
            {
                sortDict = new Dictionary<string, string[]>();
            }

            string[] firstParts;
            if (!sortDict.TryGetValue(firstString, out firstParts))
            {
                // Spaces are removed after size conversion, and the capturing group keeps the
                // digit runs in the result array.
                firstParts = Regex.Split(SortableSizeKey(firstString).Replace(" ", string.Empty), "([0-9]+)");
                sortDict.Add(firstString, firstParts);
            }

            string[] secondParts;
            if (!sortDict.TryGetValue(secondString, out secondParts))
            {
                secondParts = Regex.Split(SortableSizeKey(secondString).Replace(" ", string.Empty), "([0-9]+)");
                sortDict.Add(secondString, secondParts);
            }

            for (int i = 0; i < firstParts.Length && i < secondParts.Length; i++)
            {
                if (firstParts[i] != secondParts[i])
                {
                    return NaturalCompareSub(firstParts[i], secondParts[i]);
                }
            }

            // When all common runs are equal the string with more runs sorts first, which is the
            // opposite of ordinal string ordering.
            if (secondParts.Length > firstParts.Length)
            {
                return 1;
            }
            else if (firstParts.Length > secondParts.Length)
            {
                return -1;
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Runs that both parse as int compare numerically, so "9" comes before "10"; otherwise
        /// culture-sensitive string comparison is used. A digit run too long for int falls back to
        /// string comparison.
        /// </summary>
        static int NaturalCompareSub(string firstString, string secondString)
        {
            int value1;
            if (!int.TryParse(firstString, out value1))
            {
                return firstString.CompareTo(secondString);
            }

            int value2;
            if (!int.TryParse(secondString, out value2))
            {
                return firstString.CompareTo(secondString);
            }

            return value1.CompareTo(value2);
        }
    }
}
