/*
 * Sort direction, or None for unsorted. The TypeConverter attribute sends value conversion through
 * SortOrderTypeConverter.
 */
using System.ComponentModel;
using FenroNor.PlantToolsCommon.Sort;

namespace FenroNor.PlantToolsCommon.Sort
{
    [TypeConverter(typeof(SortOrderTypeConverter))]
    public enum SortOrderType
    {
        None,
        Ascending,
        Descending
    }

}
