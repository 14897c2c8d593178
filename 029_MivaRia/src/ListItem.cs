/*
 * Holds a display name paired with the ElementId of a level.
 */
using Autodesk.Revit.DB;

namespace MivaRia
{
    public class ListItem
    {

        public string Name { get; set; }

        public ElementId LevelId { get; set; }

        public ListItem(string name, ElementId levelId)
        {
            Name = name;
            LevelId = levelId;
        }
    }
}
