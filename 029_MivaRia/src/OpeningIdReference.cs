/*
 * Records one link between an opening and a channel element in a project file, with both ids kept
 * as integer values. The longer constructor also sets a placeholder flag, a start point and a
 * direction. ToString lists every public property by reflection, one per line.
 */
using Autodesk.Revit.DB;
using System;
using System.Reflection;
using System.Text;

namespace MivaRia
{
    public class OpeningIdReference
    {
        public Guid ProjectGuid { get; set; }
        public string FileName { get; set; }

        /// <summary>
        /// Compared against deleted element ids when stale references are pruned from the project
        /// table.
        /// </summary>
        public int OpeningId { get; set; }
        public int ChannelId { get; set; }

        public bool IsPlaceholder { get; set; }

        public XYZ StartPoint { get; set; }
        public XYZ Direction { get; set; }

        // ReSharper disable once TooManyDependencies
        public OpeningIdReference(Guid projectGuid, string fileName, ElementId openingId, ElementId channelId)
        {
            ProjectGuid = projectGuid;
            FileName = fileName;
            OpeningId = openingId.IntegerValue;
            ChannelId = channelId.IntegerValue;
            // StartPoint and Direction stay null with this constructor.
            IsPlaceholder = false;
        }

        // ReSharper disable once TooManyDependencies
        public OpeningIdReference(Guid projectGuid, string fileName, ElementId openingId, ElementId channelId,
            bool isPlaceholder, XYZ startPoint, XYZ direction)
        {
            ProjectGuid = projectGuid;
            FileName = fileName;
            OpeningId = openingId.IntegerValue;
            ChannelId = channelId.IntegerValue;
            IsPlaceholder = isPlaceholder;
            StartPoint = startPoint;
            Direction = direction;
        }

        public override string ToString()
        {
            // A null property prints as "(null)", and others use their own ToString; e.g. a line
            // reads "OpeningId: 123".
            PropertyInfo[] props = this.GetType().GetProperties();
            StringBuilder sb = new StringBuilder();
            foreach (PropertyInfo prop in props)
            {
                object val = prop.GetValue(this, null) ?? "(null)";
                sb.AppendLine(prop.Name + ": " + val);
            }

            return sb.ToString();
        }
    }
}
