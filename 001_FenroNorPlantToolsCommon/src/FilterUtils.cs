using System;
using System.Collections.Generic;
using System.Globalization;
using FenroNor.PlantToolsCommon.Sort;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Provides common filter expression functions.
    /// </summary>
    public static class FilterUtils
    {
        /// <summary>
        /// Format of the default user filter
        /// </summary>
        private const string DefaultUserFilterFormat = "({0} {1})";

        /// <summary>
        /// Create a formatted filter from user input.
        /// This format fits user input, but is not suitable for auto generated filter.
        /// </summary>
        /// <param name="fieldName">Column name</param>
        /// <param name="userInput">User input</param>
        /// <returns>Formatted filter expression</returns>
        public static string CreateSimpleFilterFromUserInput(string fieldName, string userInput)
        {
            // userInput is inserted verbatim. Example: "Name" and "LIKE 'A*'" give "(Name LIKE
            // 'A*')".
            return string.Format(DefaultUserFilterFormat, fieldName, userInput);
        }


        /// <summary>
        /// Create a formatted filter from user input.
        /// This format fits user input, but is not suitable for auto generated filter.
        /// </summary>
        /// <param name="valueType">Value type of the specified column</param>
        /// <param name="fieldName">Column name</param>
        /// <param name="userInput">User input</param>
        /// <returns>Formatted filter expression</returns>
        public static string CreateFilterFromUserInput(Type valueType, string fieldName, string userInput)
        {
            string filter;

            if (valueType == typeof(string))
            {
                // Null strings compare as an empty string. Example: "(IsNull(Name,'') = 'x')".
                filter = string.Format("(IsNull({0},'{1}') {2})", fieldName, string.Empty, userInput);
            }
            else if (valueType == typeof(int))
            {
                // Nulls are replaced by int.MinValue, so comparisons treat them as the lowest
                // number.
                filter = string.Format("(IsNull({0}, {1}) {2})", fieldName, int.MinValue, userInput);
            }
            else if (valueType == typeof(double))
            {
                filter = string.Format("(IsNull({0}, {1}) {2})", fieldName, int.MinValue, userInput);
            }
            else if (valueType == typeof(bool))
            {
                // Null booleans compare as False.
                filter = string.Format("(IsNull({0},{1}) {2})", fieldName, Boolean.FalseString, userInput);
            }
            else
            {
                filter = string.Format(DefaultUserFilterFormat, fieldName, userInput);
            }

            return filter;
        }

        /// <summary>
        /// Create a formated filter from a cell value.
        /// This filter is the criterion that how current cell is filtered.
        /// </summary>
        /// <param name="valueType">type of the column ofwhich the cell belongs</param>
        /// <param name="fieldName">column name</param>
        /// <param name="value">value of the cell</param>
        /// <param name="filterBySelection">
        /// If false, the created expression will be the opposite of current value,
        /// this is usefull for DataGridView filters creating.
        /// </param>
        /// <returns>The formated filter expression</returns>        
        public static string CreateFilterFromValue(Type valueType, string fieldName, object value, bool filterBySelection)
        {
            string filter;

            if (valueType == typeof(string))
            {
                string textValue = string.Empty;
                // Null and DBNull both become an empty string, so the filter matches null cells
                // and empty ones alike.
                if (value != null && value != DBNull.Value)
                {
                    textValue = (string) value;
                }
                if (textValue == null) textValue = string.Empty;
                // Single quotes are doubled for the expression literal. Example: O'Neil becomes
                // 'O''Neil'.
                filter = string.Format("(IsNull([{0}],'{1}')='{2}')", fieldName, string.Empty, textValue.Replace("'", "''"));
            }
            else if (valueType == typeof(int))
            {
                if (value != null && value != DBNull.Value)
                {
                    int intValue = (int) value;
                    // The value is formatted with the current culture's integer format.
                    filter = string.Format("(([{0}] IS NOT NULL) AND ([{0}]={1}))", fieldName, intValue);
                }
                else
                {
                    filter = string.Format("([{0}] IS NULL)", fieldName);
                }
            }
            else if (valueType == typeof(double))
            {
                if (value != null && value != DBNull.Value)
                {
                    double doubleValue = (double) value;
                    filter = string.Format("(([{0}] IS NOT NULL) AND ([{0}]={1}))", fieldName, doubleValue.ToString("R", CultureInfo.InvariantCulture));
                }
                else
                {
                    filter = string.Format("([{0}] IS NULL)", fieldName);
                }
            }
            else if (valueType == typeof(bool))
            {
                // Null is treated as false, so selecting a false or empty cell matches both.
                bool boolValue = false;
                if (value != null && value != DBNull.Value)
                {
                    boolValue = (bool) value;
                }
                if (boolValue)
                {
                    filter = string.Format("[{0}]={1}", fieldName, boolValue.ToString());
                }
                else
                {
                    filter = string.Format(
                        "(IsNull([{0}],{1})={2})",
                        fieldName,
                        Boolean.FalseString,
                        Boolean.FalseString);
                }
            }
            else
            {
                if (value == null || value == DBNull.Value)
                {
                    filter = string.Format("([{0}] IS NULL)", fieldName);
                }
                else
                {
                    filter = string.Format("([{0}]='{1}')", fieldName, Convert.ToString(value).Replace("'", "''"));
                }
            }

            // NOT negates the whole expression built above.
            if (!filterBySelection)
            {
                filter = "NOT " + filter;
            }

            return filter;
        }

        /// <summary>
        /// Create a formated filter from a cell value.
        /// This filter is the criterion that how current cell is filtered.
        /// </summary>
        /// <param name="valueType">type of the column ofwhich the cell belongs</param>
        /// <param name="fieldName">column name</param>
        /// <param name="value">value of the cell</param>
        /// <param name="filterBySelection">
        /// If false, the created expression will be the opposite of current value,
        /// this is usefull for DataGridView filters creating.
        /// </param>
        /// <returns>The formated filter expression</returns>        
        public static string CreateFilterFromValueForDevExpress(Type valueType, string fieldName, object value, bool filterBySelection)
        {
            // This version never prefixes NOT. Negation is built into each expression with <>, Is
            // Not Null or Not IsNullOrEmpty.
            string filter;
            if (valueType == typeof(string))
            {
                string stringValue = value == null ? null : value.ToString();
                // Null and empty strings are treated alike and matched with IsNullOrEmpty.
                if (String.IsNullOrEmpty(stringValue))
                {
                    filter = filterBySelection
                                 ? string.Format("(IsNullOrEmpty([{0}]))", fieldName)
                                 : string.Format("(Not IsNullOrEmpty([{0}]))", fieldName);
                }
                else
                {
                    stringValue = stringValue.Replace("'", "''");
                    filter = filterBySelection
                                 ? string.Format("([{0}]='{1}')", fieldName, stringValue)
                                 : string.Format("([{0}]<>'{1}')", fieldName, stringValue);
                }
            }
            else if (valueType == typeof(int))
            {
                if (value == null || value == DBNull.Value)
                {
                    filter = filterBySelection
                                 ? string.Format("([{0}] Is Null)", fieldName)
                                 : string.Format("([{0}] Is Not Null)", fieldName);
                }
                else
                {
                    int intValue = (int) value;
                    filter = filterBySelection
                                 ? string.Format("([{0}]={1})", fieldName, intValue)
                                 : string.Format("([{0}]<>{1})", fieldName, intValue);
                }
            }
            else if (valueType == typeof(double))
            {
                if (value == null || value == DBNull.Value)
                {
                    filter = filterBySelection
                                 ? string.Format("([{0}] Is Null)", fieldName)
                                 : string.Format("([{0}] Is Not Null)", fieldName);
                }
                else
                {
                    double doubleValue = (double) value;
                    filter = filterBySelection
                                 ? string.Format("([{0}]={1})", fieldName, doubleValue.ToString("R", CultureInfo.InvariantCulture))
                                 : string.Format("([{0}]<>{1})", fieldName, doubleValue.ToString("R", CultureInfo.InvariantCulture));
                }
            }
            else if (valueType == typeof(bool))
            {
                if (value == DBNull.Value || value == null)
                {
                    filter = filterBySelection
                                 ? string.Format("([{0}] Is Null)", fieldName)
                                 : string.Format("([{0}] Is Not Null)", fieldName);
                }
                else
                {
                    bool boolValue = (bool) value;
                    filter = filterBySelection
                                 ? string.Format("([{0}]={1})", fieldName, boolValue.ToString())
                                 : string.Format("([{0}]<>{1})", fieldName, boolValue.ToString());
                }
            }
            else
            {
                if (value == null || value == DBNull.Value)
                {
                    filter = filterBySelection
                                 ? string.Format("([{0}] Is Null)", fieldName)
                                 : string.Format("([{0}] Is Not Null)", fieldName);
                }
                else
                {
                    string escapedValue = Convert.ToString(value).Replace("'", "''");
                    filter = filterBySelection
                                 ? string.Format("([{0}]='{1}')", fieldName, escapedValue)
                                 : string.Format("([{0}]<>'{1}')", fieldName, escapedValue);
                }
            }

            return filter;
        }

        /// <summary>
        /// Combine 2 filters into 1.
        /// </summary>
        /// <param name="filter1">filter 1</param>
        /// <param name="filter2">filter 2</param>
        /// <returns>the combined filter expression</returns>
        public static string CombineFilters(string filter1, string filter2)
        {
            // An empty operand is dropped, so the result never contains empty parentheses. Two
            // empty inputs return filter2 as given.
            if (string.IsNullOrEmpty(filter1)) return filter2;
            if (string.IsNullOrEmpty(filter2)) return filter1;
            return string.Format("({0}) AND ({1})", filter1, filter2);
        }

        /// <summary>
        /// Combine 2 filters into 1.
        /// </summary>
        /// <param name="filter1">filter 1</param>
        /// <param name="filter2">filter 2</param>
        /// <param name="filterOperator">filter operator, usually "AND" or "OR"</param>
        /// <returns>the combined filter expression</returns>
        public static string CombineFilters(string filter1, string filter2, string filterOperator)
        {
            if (string.IsNullOrEmpty(filter1)) return filter2;
            if (string.IsNullOrEmpty(filter2)) return filter1;
            // filterOperator is inserted verbatim between the parenthesized filters.
            return string.Format("({0}) {1} ({2})", filter1, filterOperator, filter2);
        }

        /// <summary>
        /// Create a sort filter string.
        /// </summary>
        /// <param name="sortLevels">
        /// Sort levels, one column a level. Sort levels must be sorted from high to low.
        /// </param>
        /// <returns>Sort filter string</returns>
        public static string CreateSortString(List<SortLevel> sortLevels)
        {
            // The builder is created at the first usable column, so it stays null when there is
            // none.
            System.Text.StringBuilder sortStringBuilder = null;
            foreach (SortLevel sortLevel in sortLevels)
            {
                // Levels with an empty or null column are skipped.
                if (!string.IsNullOrEmpty(sortLevel.Column))
                {
                    if (sortStringBuilder != null)
                    {
                        sortStringBuilder.Append(',');
                    }
                    else
                    {
                        sortStringBuilder = new System.Text.StringBuilder();
                    }

                    sortStringBuilder.Append('[');
                    sortStringBuilder.Append(sortLevel.Column);
                    sortStringBuilder.Append(']');

                    // Ascending is the default, so only DESC is written. Example: "[A],[B] DESC".
                    if (sortLevel.SortOrder == SortOrderType.Descending)
                    {
                        sortStringBuilder.Append(" DESC");
                    }
                }
            }

            if (sortStringBuilder != null)
            {
                return sortStringBuilder.ToString();
            }

            // Returns null, not an empty string, when no level has a column.
            return null;
        }
    }
}
