// Stand-in for Revit's DefinitionGroup.
namespace Autodesk.Revit.DB
{
    public class DefinitionGroup
    {
        internal string id;
        internal DefinitionFile file;

        internal DefinitionGroup(string name) { Name = name; Definitions = new Definitions { group = this }; }
        public string Name { get; private set; }
        public Definitions Definitions { get; private set; }
    }
}
