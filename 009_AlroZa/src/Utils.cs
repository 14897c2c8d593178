using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Data;
using System.Windows.Media;
using Autodesk.Revit.DB;

namespace AlroZa
{
  /// <summary>
  /// Class holding the data for the system name row.
  /// </summary>
  public class SystemNameDataItem
  {
    public string ItemName { get; }
    public DataRowType RowType { get; set; }
    public string Tooltip  { get; set; } = string.Empty;

    /// <summary>
    /// SystemNameDataItem constructor.
    /// </summary>
    /// <param name="itemName">The system name.</param>
    public SystemNameDataItem(string itemName)
    {
      ItemName = itemName;
    }
  }

  /// <summary>
  /// Class holding the data for the position numbers row.
  /// </summary>
  public class PosNumberDataItem
  {
    /// <summary>
    /// The position number(s) as displayed to the user.
    /// </summary>
    public string PositionNumber
    {
      get
      {
        // Keys are sorted as strings, so "02", "10" and "03" order as "02", "03", "10"; this
        // ordering decides which numbers appear as the range ends.
        var nos = new List<string>(PositionNumberDict.Keys);
        nos.Sort();

        if (!nos.Any())
        {
          return string.Empty;
        }
        else
        {
          // Several numbers are shown only as first..last, e.g. keys "01", "04", "07" display as
          // "01..07"; the numbers in between are not listed.
          if (nos.Count > 1)
          {
            return nos[0] + ".." + nos[nos.Count - 1];
          }
          else
          {
            return nos[0];
          }
        }
      }
    }

    /// <summary>
    /// The position numbers relevant to this data item (system name row).
    /// </summary>
    public Dictionary<string, HashSet<ElementId>> PositionNumberDict { get; } = new Dictionary<string, HashSet<ElementId>>();

    /// <summary>
    /// The tooltip to display.
    /// </summary>
    public string Tooltip { get; set; } = string.Empty;

    public DataRowType RowType { get; set; }

    public PosNumberDataItem(string posNr, HashSet<ElementId> elmntIdSet)
    {
      PositionNumberDict.Add(posNr, elmntIdSet);
    }

    /// <summary>
    /// Dictionary.Add throws ArgumentException if the position number is already a key, so each
    /// number may be added only once per row.
    /// </summary>
    public void AddPosNumber(string posNr, HashSet<ElementId> elmntIdSet)
    {
      PositionNumberDict.Add(posNr, elmntIdSet);
    }
  }

  /// <summary>
  /// Selects the background brush for a row according to its row type.
  /// </summary>
  public class PosNumbersBooleanToBrushConverter : IValueConverter
  {
    /// <summary>
    /// Sets the background attribute for each cell.
    /// </summary>
    /// <param name="value">The row type of the cell.</param>
    /// <param name="targetType">The target type.</param>
    /// <param name="parameter">The brushes to choose from.</param>
    /// <param name="culture">Not used.</param>
    /// <returns>The brush for the row type, or a transparent brush.</returns>
    public object Convert(object value, System.Type targetType, object parameter, CultureInfo culture)
    {
      if (value == null)
      {
        return Brushes.Transparent;
      }

      // The brush array order is fixed by the switch below: [0] Multiple, [1] Unchanged, [2]
      // Updated, [3] Removed.
      var brushes = parameter as Brush[];
      SolidColorBrush newBrush = Brushes.Transparent;

      // The unboxing cast throws if the bound value is not a DataRowType. Row types not listed
      // below keep the transparent brush.
      switch ((DataRowType)value)
      {
        case DataRowType.Multiple :
          newBrush = (SolidColorBrush)brushes[0];
          break;

        case DataRowType.Removed :
          newBrush = (SolidColorBrush) brushes[3];
          break;

        case DataRowType.Unchanged :
          newBrush = (SolidColorBrush) brushes[1];
          break;

        case DataRowType.Updated :
          newBrush = (SolidColorBrush) brushes[2];
          break;
      }

      // A null array entry, or an entry that is not a SolidColorBrush, also falls back to
      // transparent.
      return newBrush ?? Brushes.Transparent;
    }

    public object ConvertBack(object value, System.Type targetType, object parameter, CultureInfo culture)
    {
      throw new System.NotSupportedException();
    }
  }
}
