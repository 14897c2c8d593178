// Stand-in for Revit's SchemaBuilder.
using System;

namespace Autodesk.Revit.DB.ExtensibleStorage
{
    public class SchemaBuilder : IDisposable
    {
        private readonly Schema schema;

        public SchemaBuilder(Guid guid) { schema = new Schema(guid, ""); }

        public SchemaBuilder SetSchemaName(string name)
        {
            if (!AcceptableName(name)) throw new Autodesk.Revit.Exceptions.ArgumentException("The schema name is not acceptable.", "name");
            typeof(Schema).GetProperty("SchemaName").SetValue(schema, name);
            return this;
        }

        public SchemaBuilder SetReadAccessLevel(AccessLevel level) { schema.ReadAccessLevel = level; return this; }
        public SchemaBuilder SetWriteAccessLevel(AccessLevel level) { schema.WriteAccessLevel = level; return this; }
        public SchemaBuilder SetVendorId(string vendorId) { schema.VendorId = vendorId; return this; }

        public FieldBuilder AddSimpleField(string fieldName, Type fieldType) { return Add(fieldName, fieldType, FieldKind.Simple); }
        public FieldBuilder AddArrayField(string fieldName, Type fieldType) { return Add(fieldName, fieldType, FieldKind.Array); }
        /// <summary>
        /// The documentation is dropped in this stub, unlike Revit, which keeps it on the finished
        /// schema.
        /// </summary>
        public SchemaBuilder SetDocumentation(string documentation) { return this; }

        private FieldBuilder Add(string name, Type type, FieldKind kind)
        {
            if (!AcceptableName(name) || schema.GetField(name) != null) throw new Autodesk.Revit.Exceptions.ArgumentException("The field name is not acceptable or already used.", "fieldName");
            var f = new Field(schema, name, type, kind);
            schema.fields.Add(f);
            return new FieldBuilder(f);
        }

        private static bool AcceptableName(string name)
        {
            if (string.IsNullOrEmpty(name) || !(char.IsLetter(name[0]) || name[0] == '_')) return false;
            foreach (char c in name) if (!(char.IsLetterOrDigit(c) || c == '_')) return false;
            return true;
        }

        public Schema Finish()
        {
            if (Schema.Exists(schema.GUID)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("A schema with this GUID already exists.");
            return Schema.Register(schema);
        }

        public void Dispose() { }
    }

    public class FieldBuilder
    {
        private readonly Field field;
        internal FieldBuilder(Field field) { this.field = field; }
        public FieldBuilder SetDocumentation(string documentation) { field.Documentation = documentation; return this; }
        /// <summary>
        /// The unit type is ignored in this stub, unlike Revit, which records it on the field.
        /// </summary>
        public FieldBuilder SetUnitType(UnitType unitType) { return this; }
    }
}
