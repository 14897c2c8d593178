using System;

namespace FenroNor.PlantToolsCommon
{
    public static class DateTimeUtils
    {
        /// <summary>
        /// True for DateTime.MinValue, also when a time zone shift (XML round trip) moved it
        /// within the first day.
        /// </summary>
        public static bool IsMinDateTime(DateTime dateTime)
        {
            return dateTime.Date == DateTime.MinValue.Date;
        }

        /// <summary>
        /// Compares two dates; both count as equal when both are the minimum date.
        /// </summary>
        public static int Compare(DateTime dateTime1, DateTime dateTime2)
        {
            if (IsMinDateTime(dateTime1) && IsMinDateTime(dateTime2))
                return 0;
            return DateTime.Compare(dateTime1, dateTime2);
        }
    }
}
