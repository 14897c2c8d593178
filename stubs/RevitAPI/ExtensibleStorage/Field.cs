// Stand-in for Revit's extensible-storage Field.
using System;

namespace Autodesk.Revit.DB.ExtensibleStorage
{
    public enum FieldKind { Simple, Array, Map }

    public class Field
    {
        internal Field(Schema schema, string name, Type type, FieldKind kind) { Schema = schema; FieldName = name; ValueType = type; ContainerType = kind; }

        public Schema Schema { get; private set; }
        public string FieldName { get; private set; }
        public bool IsValidObject { get { return Schema != null; } }
        public Type ValueType { get; private set; }
        public FieldKind ContainerType { get; private set; }
        public string Documentation { get; internal set; } = "";
    }
}
