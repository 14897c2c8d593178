/*
 * Holds one opening's data for display, plus a converter that turns a DataRowType into a brush.
 * DataItem keeps the database and project value dictionaries that SyncWithDB compares, and plain
 * properties the grid binds to. Two read-only text properties format Level and LocationPoint
 * through Util.FootToMeter. OTWriteBooleanToBrushConverter picks one of five brushes passed as the
 * binding parameter.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using VelvaTro_Utils;

namespace OpeningsTransfer
{
    public struct ParamPair
    {
        private object ElementParameter { get; set; }
        private object DatabaseParameter { get; set; }
    }

    public class DataItem
    {
        #region Initialization
        public DataItem()
        {
        }

        public DataItem(Dictionary<string, object> dataDict, Dictionary<string, object> paraDict)
        {
            DataDict = dataDict;
            ParaDict = paraDict;
        }

        /// <summary>
        /// DataDict holds the database values and ParaDict the project values, keyed by the same
        /// parameter names.
        /// </summary>
        public Dictionary<string, object> DataDict { get; set; }
        public Dictionary<string, object> ParaDict { get; set; }

        public bool Deleted = false;

        public DataRowType RowType { get; set; }

        public long ID_Number { get; set; }

        public string FamilyName { get; set; }

        public string LevelName_B { get; set; }

        public string LevelName_O { get; set; }

        public double Level { get; set; }

        public string SLevel
        {
            get
            {
                // "F" without a precision uses NumberDecimalDigits, so the text always has three
                // decimals and a '.' separator whatever the culture; for example, 2.5 becomes
                // "2.500".
                NumberFormatInfo nfi = new NumberFormatInfo
                {
                    NumberDecimalSeparator = ".",
                    NumberDecimalDigits = 3
                };
                return Util.FootToMeter(this.Level).ToString("F", nfi);
            }
        }

        public string LocationPoint { get; set; }

        public string SLocationPoint
        {
            get
            {
                string s = string.Empty;
                if (LocationPoint != null)
                {
                    // LocationPoint must read "x,y,z" with '.' decimals, since ',' separates the
                    // parts. Fewer than three parts, or a part that does not parse, throws. A null
                    // LocationPoint gives an empty string.
                    string[] words = LocationPoint.Split(',');

                    NumberFormatInfo nfi = new NumberFormatInfo
                    { NumberDecimalSeparator = "." };
                    double x = double.Parse(words[0], nfi);
                    x = Util.FootToMeter(x);
                    double y = double.Parse(words[1], nfi);
                    y = Util.FootToMeter(y);
                    double z = double.Parse(words[2], nfi);
                    z = Util.FootToMeter(z);

                    nfi.PerMilleSymbol = string.Empty;
                    nfi.NumberDecimalDigits = 3;
                    s = x.ToString("F", nfi) + ", " + y.ToString("F", nfi) + ", " + z.ToString("F", nfi);
                }
                return s;
            }
            // The empty setter discards any assigned value, so the text always comes from
            // LocationPoint.
            set { }
        }

        public string ExportedUniqueId { get; set; }

        public string ImportedUniqueId { get; set; }

        public DateTime LastRead { get; set; }

        public DateTime LastWrite { get; set; }

        public string Height { get; set; }
        public string Width { get; set; }
        public string Depth { get; set; }

        public string Gewerk { get; set; }

        public bool Basis_Bauteil_Tragend { get; set; }

        #endregion Initialization
    }
    /// <summary>
    /// ValueConverter: Converts DataRowType to Brush.
    /// </summary>
    public class OTWriteBooleanToBrushConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value == null) return Brushes.Transparent;

            // parameter must be a Brush array with at least five SolidColorBrush entries, indexed
            // Updated 0, UpdatedExt 1, Unchanged 2, New 3, Removed 4. A null value, any other
            // DataRowType, or a null entry gives Transparent.
            Brush[] brushes = parameter as Brush[];

            SolidColorBrush brush = Brushes.Transparent;

            switch ((DataRowType)value)
            {
                case DataRowType.New: brush = (SolidColorBrush)brushes[3]; break;
                case DataRowType.Removed: brush = (SolidColorBrush)brushes[4]; break;
                case DataRowType.Unchanged: brush = (SolidColorBrush)brushes[2]; break;
                case DataRowType.Updated: brush = (SolidColorBrush)brushes[0]; break;
                case DataRowType.UpdatedExt: brush = (SolidColorBrush)brushes[1]; break;
            }

            return brush != null ? brush : Brushes.Transparent;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Conversion works in one direction only.
            throw new NotSupportedException();
        }
    }
}
