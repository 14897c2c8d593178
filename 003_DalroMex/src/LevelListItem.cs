/*
 * Pairs a level's display name with its Revit ElementId, for example as one list entry.
 */
using Autodesk.Revit.DB;

namespace DalroMex
{
    public class LevelListItem
    {
        public string Name { get; set; }
        public ElementId LevelId { get; set; }

        public LevelListItem(string name, ElementId levelId)
        {
            Name = name;
            LevelId = levelId;
        }
    }
}
