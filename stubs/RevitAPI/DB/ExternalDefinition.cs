// Stand-in for Revit's ExternalDefinition: a shared parameter as it stands in the shared parameter file.
using System;

namespace Autodesk.Revit.DB
{
    public class ExternalDefinition : Definition
    {
        internal ExternalDefinition(string name, Guid guid, ParameterType type, DefinitionGroup group, string description)
        {
            Name = name; GUID = guid; ParameterType = type; OwnerGroup = group; Description = description;
        }

        public Guid GUID { get; private set; }
        public DefinitionGroup OwnerGroup { get; private set; }
        public string Description { get; private set; }
        public bool Visible { get; internal set; } = true;
        public bool UserModifiable { get; internal set; } = true;
        public BuiltInParameterGroup ParameterGroup { get { return BuiltInParameterGroup.INVALID; } }
    }
}
