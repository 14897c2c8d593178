/*
 * Reads every definition of a Revit shared parameter file into flat RawSharedParameterInfo
 * records, and writes lists of objects as CSV text with one column per public property found by
 * reflection. FileName is static, so all records share it and it holds the file read last. The CSV
 * methods extend a caller-supplied title with the column names and return only the data rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Autodesk.Revit.DB;
using System.Reflection;

namespace VelvaTro
{
    public class RawSharedParameterInfo
    {
        /// <summary>
        /// Static, so every record reports the same file: the one passed to the latest
        /// RawGetSharedParametersInfo call.
        /// </summary>
        public static string FileName { get; set; }
        public string Name { get; set; }
        public string GUID { get; set; }
        public string Owner { get; set; }
        public BuiltInParameterGroup Group { get; set; }
        public ParameterType Type { get; set; }
        public bool ReadOnly { get; set; }
        public bool Visible { get; set; }
    }

    public class GetSharedParametersInfo
    {
        public static List<RawSharedParameterInfo> RawGetSharedParametersInfo(DefinitionFile defFile)
        {
            // Set before reading, so it names this file even if reading fails partway.
            RawSharedParameterInfo.FileName = defFile.Filename;
            // Each definition of each group becomes one record, with the group name repeated in
            // every record of that group; ReadOnly is not read here and keeps its default false.
            return
              defFile.Groups.Cast<DefinitionGroup>()
                .SelectMany(dg => dg.Definitions.Cast<ExternalDefinition>(), (dg, d) => new RawSharedParameterInfo
                {
                    Name = d.Name,
                    GUID = d.GUID.ToString(),
                    Owner = d.OwnerGroup.Name,
                    Group = d.ParameterGroup,
                    Type = d.ParameterType,
                    Visible = d.Visible
                }).ToList();
        }

        /// <summary>
        /// Appends the property names to the caller's title, joined by commas, and returns one
        /// comma-separated line per item. Values containing a comma, quote or line break are
        /// quoted.
        /// </summary>
        public static string RawParametersInfoToCSVString(List<RawSharedParameterInfo> infoList, ref string title)
        {
            StringBuilder csv = new StringBuilder();
            // Column order is the order GetProperties returns, which .NET does not guarantee;
            // title and rows use the same array, so they stay aligned.
            PropertyInfo[] infoProperties = typeof(RawSharedParameterInfo).GetProperties();
            foreach (PropertyInfo p in infoProperties)
            {
                title += (p.Name + ",");
            }
            // Drops the trailing comma after the last name.
            title = title.Remove(title.Length - 1);
            foreach (RawSharedParameterInfo pi in infoList)
            {
                foreach (PropertyInfo p in infoProperties)
                {
                    // Reads each property by name through reflection; a null value becomes an
                    // empty field.
                    object val = pi.GetType().InvokeMember(p.Name, BindingFlags.GetProperty, null, pi, null);
                    csv.Append(CsvField(val == null ? string.Empty : val.ToString()) + ",");
                }
                // Drops the trailing comma of the row; an empty list gives an empty string.
                csv.Remove(csv.Length - 1, 1);
                csv.Append(Environment.NewLine);
            }
            return csv.ToString();
        }
        private static string CsvField(string s)
        {
            // Fields without comma, quote or line break pass unchanged; otherwise quotes are
            // doubled and the field is wrapped, for example a"b becomes "a""b".
            if (s.IndexOfAny(new[] { ',', '"', '\r', '\n' }) < 0) return s;
            return "\"" + s.Replace("\"", "\"\"") + "\"";
        }
        /// <summary>
        /// Same as the overload above for any type, with columns taken from T's public properties.
        /// </summary>
        public static string RawParametersInfoToCSVString<T>(List<T> infoList, ref string title)
        {
            StringBuilder csv = new StringBuilder();
            PropertyInfo[] infoProperties = typeof(T).GetProperties();
            foreach (PropertyInfo p in infoProperties)
            {
                title += (p.Name + ",");
            }
            title = title.Remove(title.Length - 1);
            foreach (T pi in infoList)
            {
                foreach (PropertyInfo p in infoProperties)
                {
                    object val = pi.GetType().InvokeMember(p.Name, BindingFlags.GetProperty, null, pi, null);
                    csv.Append(CsvField(val == null ? string.Empty : val.ToString()) + ",");
                }
                csv.Remove(csv.Length - 1, 1);
                csv.Append(Environment.NewLine);
            }
            return csv.ToString();
        }
    }
}
