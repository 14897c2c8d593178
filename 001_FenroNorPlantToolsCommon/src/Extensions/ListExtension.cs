/*
 * Joins list items into one string and puts the separator only between items. An empty list gives
 * an empty string, and a null list throws when enumerated. The string overload without a separator
 * uses "#".
 */
using System.Text;
using System.Collections.Generic;
namespace FenroNor.PlantToolsCommon.Extensions
{
    public static class ListExtension
    {
        public static string MergeItems(this List<string> list, string separator)
        {
            StringBuilder arrayToString = new StringBuilder();
            // The flag skips the separator before the first item. For example, ["a","b","c"]
            // joined with "," gives "a,b,c", with no trailing separator.
            bool first = true;
            foreach (string s in list)
            {
                if (first)
                {
                    first = false;
                }
                else
                {
                    arrayToString.Append(separator);
                }
                arrayToString.Append(s);
            }

            return arrayToString.ToString();
        }

        public static string MergeItems(this List<string> list)
        {
            return list.MergeItems("#");
        }

        public static string MergeItems(this List<int> list, string separator)
        {
            StringBuilder arrayToString = new StringBuilder();
            bool first = true;
            foreach (int s in list)
            {
                if (first)
                {
                    first = false;
                }
                else
                {
                    arrayToString.Append(separator);
                }
                // Each number is appended in its default text form. For example, [1,2] joined with
                // ";" gives "1;2".
                arrayToString.Append(s);
            }
            return arrayToString.ToString();
        }
    }
}
