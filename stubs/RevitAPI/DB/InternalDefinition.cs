// Stand-in for Revit's InternalDefinition: the definition of a parameter as it stands in the document.
namespace Autodesk.Revit.DB
{
    public class InternalDefinition : Definition
    {
        internal InternalDefinition(string name, BuiltInParameter bip, ParameterType type) { Name = name; BuiltInParameter = bip; ParameterType = type; }
        public BuiltInParameter BuiltInParameter { get; private set; }

        /// <summary>The id of its ParameterElement: this stand-in keeps no such elements.</summary>
        public ElementId Id { get { return ElementId.InvalidElementId; } }
    }
}
