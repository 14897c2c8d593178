// Stand-in for Revit's DefinitionGroup.
namespace Autodesk.Revit.DB
{
    public class DefinitionGroup
    {
        internal DefinitionGroup(string name) { Name = name; Definitions = new Definitions(); }
        public string Name { get; private set; }
        public Definitions Definitions { get; private set; }
    }
}
