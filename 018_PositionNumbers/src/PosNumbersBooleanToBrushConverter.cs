/*
 * Maps a bound DataRowType value to a brush taken from the Brush array passed as the converter
 * parameter. Null values, unlisted row types and null brushes all give Transparent, and converting
 * back is not supported.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace PositionNumbers
{
  public class PosNumbersBooleanToBrushConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
      if (value == null)
        return Brushes.Transparent;
      // Array order is Multiple, Unchanged, Updated, Removed. A missing array, a shorter array or
      // a non-SolidColorBrush entry throws for those row types.
      var brushArr = parameter as Brush[];             
      
      SolidColorBrush brush = Brushes.Transparent;
      switch ((DataRowType)value)
      {
        case DataRowType.Multiple:
          brush = (SolidColorBrush)brushArr[0];
          break;
        case DataRowType.Unchanged:
          brush = (SolidColorBrush)brushArr[1];
          break;
        case DataRowType.Updated:
          brush = (SolidColorBrush)brushArr[2];
          break;
        case DataRowType.Removed:
          brush = (SolidColorBrush)brushArr[3];
          break;
        default:
          break;
      }
      return brush ?? Brushes.Transparent;
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
      throw new NotSupportedException();
    }
  }
}
