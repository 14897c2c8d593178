/*
 * Record for one element in the per-project opening map: its project and file, flags, a start
 * point and direction, and the integer ids of its linked openings. ToString lists every public
 * property through reflection.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Text;
using Autodesk.Revit.DB;

namespace Openings
{
    public class OpeningIdReference
    {
        public Guid ProjectGuid { get; set; }
        public string FileName { get; set; }
        public bool IsPlaceholder { get; set; }
        public bool IsInsulation { get; set; }
        public XYZ StartPoint { get; set; }
        public XYZ Direction { get; set; }
        /// <summary>
        /// Starts as an empty list, so the updater can call Contains, Remove and Any without a null
        /// check.
        /// </summary>
        public List<int> OpeningIds { get; set; } = new List<int>();

        public OpeningIdReference(Guid projectGuid, string fileName)
        {
            ProjectGuid = projectGuid;
            FileName = fileName;
            IsPlaceholder = false;
        }

        public override string ToString()
        {
            var props = GetType().GetProperties();
            var sb = new StringBuilder();

            foreach (var prop in props)
            {
                // A null property is printed as "(null)"; every other value uses its own ToString,
                // one property per line.
                var value = prop.GetValue(this, null) ?? "(null)";
                sb.AppendLine(prop.Name + ": " + value.ToString());
            }

            return sb.ToString();
        }
    }
}
