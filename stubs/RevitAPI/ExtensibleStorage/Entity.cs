// Stand-in for Revit's extensible-storage Entity: field values of one schema, kept on an element and saved in the model file.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB.ExtensibleStorage
{
    public class Entity : IDisposable
    {
        private readonly Dictionary<string, object> values = new Dictionary<string, object>();

        public Entity() { }
        public Entity(Schema schema) { Schema = schema; }

        public Schema Schema { get; private set; }
        public Guid SchemaGUID { get { return Schema == null ? Guid.Empty : Schema.GUID; } }
        public bool IsValid() { return Schema != null; }

        /// <summary>
        /// Only the schema and the field's name are checked here. Revit's Get and Set also throw
        /// when FieldType differs from the field's value type, or when a field that needs a unit is
        /// read or written without one.
        /// </summary>
        private Field Check(string name)
        {
            if (Schema == null) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The entity is not valid.");
            var f = Schema.GetField(name);
            if (f == null) throw new Autodesk.Revit.Exceptions.ArgumentException("The schema has no field \"" + name + "\".", "fieldName");
            return f;
        }

        public void Set<FieldType>(string fieldName, FieldType value) { Check(fieldName); values[fieldName] = value; }
        public void Set<FieldType>(Field field, FieldType value) { Set(field.FieldName, value); }

        public FieldType Get<FieldType>(string fieldName)
        {
            var f = Check(fieldName);
            object v;
            if (values.TryGetValue(fieldName, out v)) return (FieldType)v;
            if (typeof(FieldType) == typeof(string)) return (FieldType)(object)"";
            if (typeof(FieldType) == typeof(ElementId)) return (FieldType)(object)ElementId.InvalidElementId;
            if (typeof(FieldType) == typeof(XYZ)) return (FieldType)(object)XYZ.Zero;
            if (f.ContainerType == FieldKind.Array) return (FieldType)Activator.CreateInstance(typeof(FieldType).IsInterface ? typeof(List<>).MakeGenericType(typeof(FieldType).GetGenericArguments()) : typeof(FieldType));
            // An unset map field falls through to null here, while Revit gives an empty map.
            return default(FieldType);
        }

        public FieldType Get<FieldType>(Field field) { return Get<FieldType>(field.FieldName); }
        /// <summary>Values are kept in internal units (feet), which is what DUT_DECIMAL_FEET asks for.</summary>
        public FieldType Get<FieldType>(string fieldName, DisplayUnitType unit) { object v = Get<FieldType>(fieldName); return v is double d ? (FieldType)(object)UnitUtils.ConvertFromInternalUnits(d, unit) : (FieldType)v; }
        public void Set<FieldType>(string fieldName, FieldType value, DisplayUnitType unit) { object v = value; Set(fieldName, v is double d ? (FieldType)(object)UnitUtils.ConvertToInternalUnits(d, unit) : value); }

        /// <summary>As Revit does: ids of deleted elements that the entity holds become InvalidElementId.</summary>
        internal void Forget(ICollection<int> deleted)
        {
            foreach (var key in values.Keys.ToList())
            {
                if (values[key] is ElementId id && deleted.Contains(id.IntegerValue)) values[key] = ElementId.InvalidElementId;
                else if (values[key] is IList<ElementId> list)
                    for (int i = 0; i < list.Count; i++) if (deleted.Contains(list[i].IntegerValue)) list[i] = ElementId.InvalidElementId;
            }
        }

        internal Entity Copy()
        {
            var e = new Entity(Schema);
            // an array is copied, as Revit hands out and stores values, not the caller's list
            foreach (var kv in values) e.values[kv.Key] = kv.Value is System.Collections.IList l && !(kv.Value is Array) ? Activator.CreateInstance(kv.Value.GetType(), l) : kv.Value;
            return e;
        }

        public void Dispose() { }

        // ---- the model file: <Entity schema="guid" name="SchemaName"><Field name=".." type="System.Guid" value=".."/></Entity>; an array field has kind="Array" and its values separated by ';' ----

        internal XElement Save()
        {
            var x = new XElement("Entity", new XAttribute("schema", Schema.GUID), new XAttribute("name", Schema.SchemaName));
            foreach (var f in Schema.fields)
            {
                var fx = new XElement("Field", new XAttribute("name", f.FieldName), new XAttribute("type", f.ValueType.FullName));
                object v;
                if (values.TryGetValue(f.FieldName, out v) && f.ContainerType == FieldKind.Simple) fx.SetAttributeValue("value", Format(v));
                if (f.ContainerType == FieldKind.Array)
                {
                    fx.SetAttributeValue("kind", "Array");
                    if (v != null) fx.SetAttributeValue("value", string.Join(";", ((System.Collections.IEnumerable)v).Cast<object>().Select(Format)));
                }
                x.Add(fx);
            }
            return x;
        }

        internal static Entity Load(XElement x)
        {
            var guid = Guid.Parse((string)x.Attribute("schema"));
            var schema = Schema.Lookup(guid);
            if (schema == null)
            {
                schema = new Schema(guid, (string)x.Attribute("name") ?? "");
                foreach (var fx in x.Elements("Field"))
                    schema.fields.Add(new Field(schema, (string)fx.Attribute("name"), TypeOf((string)fx.Attribute("type")), (string)fx.Attribute("kind") == "Array" ? FieldKind.Array : FieldKind.Simple));
                schema = Schema.Register(schema);
            }
            var e = new Entity(schema);
            foreach (var fx in x.Elements("Field"))
            {
                var f = schema.GetField((string)fx.Attribute("name"));
                if (f == null || fx.Attribute("value") == null) continue;
                if (f.ContainerType == FieldKind.Array)
                {
                    var list = (System.Collections.IList)Activator.CreateInstance(typeof(List<>).MakeGenericType(f.ValueType));
                    foreach (var item in ((string)fx.Attribute("value")).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)) list.Add(Parse(f.ValueType, item));
                    e.values[f.FieldName] = list;
                }
                else e.values[f.FieldName] = Parse(f.ValueType, (string)fx.Attribute("value"));
            }
            return e;
        }

        private static Type TypeOf(string name)
        {
            return Type.GetType(name) ?? typeof(Entity).Assembly.GetType(name) ?? typeof(string);
        }

        private static string Format(object v)
        {
            if (v is ElementId id) return id.IntegerValue.ToString(CultureInfo.InvariantCulture);
            if (v is XYZ p) return p.X.ToString("R", CultureInfo.InvariantCulture) + "," + p.Y.ToString("R", CultureInfo.InvariantCulture) + "," + p.Z.ToString("R", CultureInfo.InvariantCulture);
            if (v is double d) return d.ToString("R", CultureInfo.InvariantCulture);
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        private static object Parse(Type t, string s)
        {
            if (t == typeof(Guid)) return Guid.Parse(s);
            if (t == typeof(ElementId)) return new ElementId(int.Parse(s, CultureInfo.InvariantCulture));
            if (t == typeof(XYZ)) { var v = s.Split(',').Select(a => double.Parse(a, CultureInfo.InvariantCulture)).ToArray(); return new XYZ(v[0], v[1], v[2]); }
            return Convert.ChangeType(s, t, CultureInfo.InvariantCulture);
        }
    }
}
