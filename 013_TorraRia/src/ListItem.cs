/*
 * Pairs a display name with the ElementId of a level, for example for use in a list.
 */
using Autodesk.Revit.DB;

namespace TorraRia
{
    public class ListItem
    {
        public string Name { get; set; }
        public ElementId LevelId { get; set; }

        public ListItem(string name, ElementId levelId)
        {
            this.Name = name;
            this.LevelId = levelId;
        }
    }
}
