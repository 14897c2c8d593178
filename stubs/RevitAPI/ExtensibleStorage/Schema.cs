// Stand-in for Revit's extensible-storage Schema: registered per session by GUID; the model file carries the schemas of its entities.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB.ExtensibleStorage
{
    public enum AccessLevel { Public, Vendor, Application }

    public class Schema : IDisposable
    {
        private static readonly Dictionary<Guid, Schema> registry = new Dictionary<Guid, Schema>();
        internal readonly List<Field> fields = new List<Field>();

        internal Schema(Guid guid, string name) { GUID = guid; SchemaName = name; }

        public Guid GUID { get; private set; }
        public string SchemaName { get; private set; }
        public string VendorId { get; internal set; } = "";
        public AccessLevel ReadAccessLevel { get; internal set; }
        public AccessLevel WriteAccessLevel { get; internal set; }

        public static Schema Lookup(Guid guid) { Schema s; lock (registry) return registry.TryGetValue(guid, out s) ? s : null; }

        public IList<Field> ListFields() { return fields.ToList(); }
        public static IList<Schema> ListSchemas() { lock (registry) return registry.Values.ToList(); }
        public Field GetField(string name) { return fields.FirstOrDefault(f => f.FieldName == name); }

        internal static Schema Register(Schema s)
        {
            lock (registry)
            {
                Schema old;
                if (registry.TryGetValue(s.GUID, out old)) return old;
                registry[s.GUID] = s;
                return s;
            }
        }

        internal static bool Exists(Guid guid) { lock (registry) return registry.ContainsKey(guid); }

        /// <summary>
        /// Empty here, unlike Revit, where Dispose releases the object's native resources.
        /// </summary>
        public void Dispose() { }
    }
}
