/*
 * Row model for the openings grid. DataItem carries the database row and model parameter
 * dictionaries plus typed fields that grid columns bind to. Two read-only string views format
 * stored values through Util.FootToMeter with three decimals and a '.' separator.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace LanvaRen
{
    public struct ParamPair
    {
        private object ElementParameter
        {
            get;
            set;
        }
        private object DatabaseParameter
        {
            get;
            set;
        }
    }

    public class DataItem
    {
        public bool Deleted;
        /// <summary>
        /// In AdjustOpeningParameters, DataDict holds database values and ParaDict holds model
        /// values, both keyed by the same column names.
        /// </summary>
        public Dictionary<string, object> DataDict { get; set; }
        public Dictionary<string, object> ParaDict { get; set; }

        /// <summary>
        /// SyncWithDB sets this to Removed or New when a parameter differs, and lists only items
        /// with one of those two.
        /// </summary>
        public DataRowType RowType { get; set; }
        public Int64 ID_Number { get; set; }
        public string FamilyName { get; set; }
        public string LevelName_B { get; set; }
        public string LevelName_O { get; set; }
        public double Level { get; set; }
        /// <summary>
        /// Formatting uses '.' and three decimals regardless of the current culture, so a converted
        /// 2.34567 shows as "2.346". The setter discards its value, so binding can only display it.
        /// </summary>
        public string SLevel
        {
            get
            {
                // convert to string from internal to metric
                NumberFormatInfo nfi = new NumberFormatInfo();
                nfi.NumberDecimalSeparator = ".";
                nfi.NumberDecimalDigits = 3;
                string text = string.Empty;
                double value = VelvaTro_Utils.Util.FootToMeter(Level); 
                return text = value.ToString("F", nfi);
            }
            set
            {
            }
        }
        public string LocationPoint { get; set; }
        /// <summary>
        /// LocationPoint must hold at least three comma-separated numbers with '.' decimals. Fewer
        /// parts throw IndexOutOfRangeException, and non-numeric parts throw FormatException. Each
        /// part is converted on its own and joined with ", "; null gives an empty string.
        /// </summary>
        public string SLocationPoint
        {
            get
            {
                string text = string.Empty;
                if (LocationPoint != null)
                {
                    string[] stringValues = LocationPoint.Split(',');
                    NumberFormatInfo nfi = new NumberFormatInfo();
                    nfi.NumberDecimalSeparator = ".";
                    double xvalue = double.Parse(stringValues[0], nfi);
                    xvalue = VelvaTro_Utils.Util.FootToMeter(xvalue);
                    double yvalue = double.Parse(stringValues[1], nfi);
                    yvalue = VelvaTro_Utils.Util.FootToMeter(yvalue);
                    double zvalue = double.Parse(stringValues[2], nfi);
                    zvalue = VelvaTro_Utils.Util.FootToMeter(zvalue);
                    nfi.PerMilleSymbol = string.Empty;
                    nfi.NumberDecimalDigits = 3;
                    text = xvalue.ToString("F", nfi) + ", " + yvalue.ToString("F", nfi) + ", " + zvalue.ToString("F", nfi);
                }
                return text;
            }
            set
            {
            }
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
    }
}
