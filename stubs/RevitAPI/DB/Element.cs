// Stand-in for Revit's Element: id, name, category, type, level, host, location, parameters, geometry and extensible-storage entities of one model element, saved to and loaded from the model file.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace Autodesk.Revit.DB
{
    public class Element : IDisposable
    {
        internal Document doc;
        internal int id;
        internal string name = "";
        internal int categoryId = -1;
        internal int typeId = -1, levelId = -1, hostId = -1;
        internal string uniqueId;
        internal Location location;
        internal readonly List<Parameter> parameters = new List<Parameter>();
        internal readonly List<GeometryObject> geometry = new List<GeometryObject>();
        internal readonly Dictionary<Guid, Entity> entities = new Dictionary<Guid, Entity>();
        /// <summary>Connections of this element's connectors: { own connector index, other element id, other connector index }.</summary>
        internal readonly List<int[]> connections = new List<int[]>();
        internal readonly Dictionary<int, Connector> connectorObjects = new Dictionary<int, Connector>();

        protected Element() { }

        public ElementId Id { get { return new ElementId(id); } }
        public Document Document { get { return doc; } }
        public string UniqueId { get { return uniqueId; } }
        public bool IsValidObject { get { return doc != null && doc.elements.TryGetValue(id, out var e) && e == this; } }

        public virtual string Name
        {
            get { return name; }
            set { Touch(); name = value; }
        }

        /// <summary>Sets a name that must be unique among the elements of the kind (views, filters).</summary>
        internal void SetUniqueName(Type kind, string value)
        {
            if (doc != null && doc.elements.Values.Any(e => e != this && kind.IsInstanceOfType(e) && e.name == value))
                throw new Autodesk.Revit.Exceptions.ArgumentException("Name must be unique.", "name");
            Touch();
            name = value;
        }

        public Category Category { get { return categoryId == -1 || doc == null ? null : doc.Settings.Categories.Lookup(categoryId); } }
        public ElementId LevelId { get { return new ElementId(levelId); } }
        /// <summary>Elements here are never in groups.</summary>
        public ElementId GroupId { get { return ElementId.InvalidElementId; } }

        internal bool pinned;
        public bool Pinned { get { return pinned; } set { Touch(); pinned = value; } }

        /// <summary>Elements of this stand-in are never links, imports or hidden in a view.</summary>
        public bool IsExternalFileReference() { return false; }
        public bool IsHidden(View view) { return false; }
        public Location Location { get { return location; } }

        public ElementId GetTypeId() { return new ElementId(typeId); }

        /// <summary>The file this element refers to (a link type's model file), null for other elements.</summary>
        public ExternalFileReference GetExternalFileReference() { return (this as RevitLinkType)?.FileReference(); }

        /// <summary>The element's parameters by name.</summary>
        public ParameterMap ParametersMap
        {
            get
            {
                var map = new ParameterMap();
                foreach (Parameter p in Parameters) if (!map.Contains(p.Definition.Name)) map.Insert(p.Definition.Name, p);
                return map;
            }
        }

        /// <summary>
        /// This stub never checks that the id names a type the element can take; Revit's
        /// ChangeTypeId throws an ArgumentException for an id that is not a valid type for the
        /// element.
        /// </summary>
        public void ChangeTypeId(ElementId typeId)
        {
            Touch();
            int old = this.typeId;
            this.typeId = typeId.IntegerValue;
            TypeChanged(old);
        }

        /// <summary>Called after the element's type changed.</summary>
        internal virtual void TypeChanged(int oldTypeId) { }

        public ParameterSet Parameters
        {
            get
            {
                var set = new ParameterSet();
                foreach (var p in parameters) set.Insert(p);
                foreach (var p in ComputedParameters()) set.Insert(p);
                return set;
            }
        }

        public Parameter get_Parameter(BuiltInParameter parameterId)
        {
            var p = parameters.FirstOrDefault(x => x.BuiltIn == parameterId);
            return p ?? ComputedParameters().FirstOrDefault(x => x.BuiltIn == parameterId);
        }

        /// <summary>
        /// This stub falls back to a lookup by name, so a parameter of a different definition with
        /// the same name can match; Revit matches the definition itself and gives null when the
        /// element has no parameter of that definition.
        /// </summary>
        public Parameter get_Parameter(Definition definition) { return parameters.FirstOrDefault(x => x.Definition == definition) ?? LookupParameter(definition.Name); }
        public Parameter LookupParameter(string name) { return parameters.FirstOrDefault(x => x.Definition.Name == name) ?? ComputedParameters().FirstOrDefault(x => x.Definition.Name == name); }
        public IList<Parameter> GetParameters(string name) { return parameters.Where(x => x.Definition.Name == name).Concat(ComputedParameters().Where(x => x.Definition.Name == name)).ToList(); }

        /// <summary>Read-only parameters whose values come from the element itself (type name, family, ...).</summary>
        internal virtual IEnumerable<Parameter> ComputedParameters()
        {
            var type = doc == null ? null : doc.Lookup(typeId);
            if (type != null)
            {
                yield return Parameter.Computed(this, BuiltInParameter.ELEM_TYPE_PARAM, "Type", StorageType.ElementId, type.Id);
                yield return Parameter.Computed(this, BuiltInParameter.ALL_MODEL_TYPE_NAME, "Type Name", StorageType.String, type.Name);
            }
            var system = MEPSystem.Of(this);
            if (system != null) yield return Parameter.Computed(this, BuiltInParameter.RBS_SYSTEM_NAME_PARAM, "System Name", StorageType.String, system.Name);
        }

        /// <summary>
        /// This stub ignores the options (detail level, view, computed references) and returns the
        /// same stored objects whatever is passed; in Revit the options change what geometry comes
        /// back.
        /// </summary>
        public virtual GeometryElement get_Geometry(Options options)
        {
            return geometry.Count == 0 ? null : new GeometryElement(geometry);
        }

        /// <summary>
        /// This stub ignores the view and always builds the box from stored geometry and location;
        /// Revit can give a view-specific box when a view is passed.
        /// </summary>
        public BoundingBoxXYZ get_BoundingBox(View view)
        {
            var pts = new List<XYZ>();
            var g = get_Geometry(new Options());
            if (g != null) Collect(g, Transform.Identity, pts);
            var lc = location as LocationCurve;
            if (lc != null) pts.AddRange(lc.Curve.Tessellate());
            var lp = location as LocationPoint;
            if (lp != null) pts.Add(lp.Point);
            if (pts.Count == 0) return null;
            var o = new Outline(pts[0], pts[0]);
            foreach (var p in pts) o.AddPoint(p);
            return new BoundingBoxXYZ { Min = o.MinimumPoint, Max = o.MaximumPoint };
        }

        /// <summary>The geometry object a pick refers to: the one nearest the picked point (the location curve for a plain pick).</summary>
        public GeometryObject GetGeometryObjectFromReference(Reference reference)
        {
            // This stub finds the object by distance to the picked point; Revit resolves the
            // reference itself to the object it was created from.
            var objects = new List<GeometryObject>();
            var g = get_Geometry(new Options());
            if (g != null) Flatten(g, Transform.Identity, objects);
            if (location is LocationCurve lc) objects.Add(lc.Curve);
            if (objects.Count == 0) return null;
            if (reference == null || reference.GlobalPoint == null) return objects[0];
            return objects.OrderBy(o => Distance(o, reference.GlobalPoint)).First();
        }

        private static void Flatten(GeometryElement g, Transform t, List<GeometryObject> into)
        {
            foreach (var o in g)
            {
                if (o is GeometryInstance gi) Flatten(gi.SymbolGeometry, t.Multiply(gi.Transform), into);
                else into.Add(t.IsIdentity ? o : o.Transformed(t));
            }
        }

        private static double Distance(GeometryObject o, XYZ p)
        {
            if (o is Curve c) return c.Distance(p);
            if (o is PolyLine pl) return pl.GetCoordinates().Zip(pl.GetCoordinates().Skip(1), (a, b) => a.IsAlmostEqualTo(b) ? a.DistanceTo(p) : Line.CreateBound(a, b).Distance(p)).DefaultIfEmpty(double.MaxValue).Min();
            return double.MaxValue;
        }

        private static void Collect(GeometryElement g, Transform t, List<XYZ> pts)
        {
            foreach (var o in g)
            {
                if (o is Curve c) pts.AddRange(c.Tessellate().Select(t.OfPoint));
                else if (o is PolyLine pl) pts.AddRange(pl.GetCoordinates().Select(t.OfPoint));
                else if (o is Solid s) pts.AddRange(s.faces.SelectMany(f => f.loop).Select(t.OfPoint));
                else if (o is GeometryInstance gi) Collect(gi.SymbolGeometry, t.Multiply(gi.Transform), pts);
            }
        }

        // ---- extensible storage ----

        public Entity GetEntity(Schema schema)
        {
            Entity e;
            return entities.TryGetValue(schema.GUID, out e) ? e.Copy() : new Entity();
        }

        public bool DeleteEntity(Schema schema)
        {
            if (!entities.ContainsKey(schema.GUID)) return false;
            Touch();
            return entities.Remove(schema.GUID);
        }

        public void SetEntity(Entity entity)
        {
            if (!entity.IsValid()) throw new Autodesk.Revit.Exceptions.ArgumentException("The entity is not valid.");
            Touch();
            entities[entity.Schema.GUID] = entity.Copy();
        }


        /// <summary>
        /// This stub's Dispose does nothing; Revit's Element.Dispose releases the object behind the
        /// managed element.
        /// </summary>
        public void Dispose() { }

        // ---- updater triggers ----

        public static ChangeType GetChangeTypeGeometry() { return new ChangeType(ChangeType.Kind.Geometry); }
        public static ChangeType GetChangeTypeAny() { return new ChangeType(ChangeType.Kind.Any); }
        public static ChangeType GetChangeTypeElementAddition() { return new ChangeType(ChangeType.Kind.Addition); }
        public static ChangeType GetChangeTypeElementDeletion() { return new ChangeType(ChangeType.Kind.Deletion); }
        public static ChangeType GetChangeTypeParameter(Parameter parameter) { return new ChangeType(ChangeType.Kind.Parameter, parameter.Id.IntegerValue); }
        public static ChangeType GetChangeTypeParameter(ElementId parameterId) { return new ChangeType(ChangeType.Kind.Parameter, parameterId.IntegerValue); }

        // ---- change tracking ----

        /// <summary>Records a change: Revit refuses it outside a transaction.</summary>
        internal void Touch()
        {
            if (doc != null) doc.Modified(this);
        }

        // ---- the model file ----

        internal virtual void Save(XElement x)
        {
            x.SetAttributeValue("id", id);
            x.SetAttributeValue("class", GetType().Name);
            x.SetAttributeValue("name", name);
            if (uniqueId != null) x.SetAttributeValue("uniqueId", uniqueId);
            if (categoryId != -1) x.SetAttributeValue("category", ModelXml.CategoryName(categoryId));
            if (typeId != -1) x.SetAttributeValue("type", typeId);
            if (levelId != -1) x.SetAttributeValue("level", levelId);
            if (hostId != -1) x.SetAttributeValue("host", hostId);
            if (pinned) x.SetAttributeValue("pinned", "true");
            if (location is LocationPoint lp)
            {
                x.SetAttributeValue("point", ModelXml.Xyz(lp.Point));
                if (!lp.Upright) { x.SetAttributeValue("basisX", ModelXml.Xyz(lp.frame.BasisX)); x.SetAttributeValue("basisY", ModelXml.Xyz(lp.frame.BasisY)); }
                else if (lp.Rotation != 0) x.SetAttributeValue("rotation", ModelXml.Num(lp.Rotation));
            }
            if (location is LocationCurve lc) x.Add(new XElement("Location", ModelXml.SaveGeometry(lc.Curve)));
            foreach (var p in parameters) x.Add(p.Save());
            if (geometry.Count > 0) x.Add(new XElement("Geometry", geometry.Select(ModelXml.SaveGeometry)));
            foreach (var e in entities.Values) x.Add(e.Save());
            foreach (var c in connections) x.Add(new XElement("Connection", new XAttribute("index", c[0]), new XAttribute("to", c[1]), new XAttribute("toIndex", c[2])));
        }

        internal virtual void Load(XElement x)
        {
            id = (int)x.Attribute("id");
            name = (string)x.Attribute("name") ?? "";
            uniqueId = (string)x.Attribute("uniqueId") ?? Guid.NewGuid().ToString() + "-" + id.ToString("x8");
            categoryId = x.Attribute("category") == null ? DefaultCategory : ModelXml.CategoryId((string)x.Attribute("category"));
            typeId = (int?)x.Attribute("type") ?? -1;
            levelId = (int?)x.Attribute("level") ?? -1;
            hostId = (int?)x.Attribute("host") ?? -1;
            pinned = (bool?)x.Attribute("pinned") ?? false;
            location = null;
            if (x.Attribute("point") != null) location = new LocationPoint(this, ModelXml.ParseXyz((string)x.Attribute("point")), ModelXml.Num(x, "rotation", 0));
            if (x.Attribute("basisX") != null) ((LocationPoint)location).frame = ModelXml.Frame(ModelXml.ParseXyz((string)x.Attribute("basisX")), ModelXml.ParseXyz((string)x.Attribute("basisY")));
            var loc = x.Element("Location");
            if (loc != null) location = new LocationCurve(this, (Curve)ModelXml.LoadGeometry(loc.Elements().First()));
            parameters.Clear();
            foreach (var p in x.Elements("Parameter")) parameters.Add(Parameter.Load(this, p));
            geometry.Clear();
            var g = x.Element("Geometry");
            if (g != null) geometry.AddRange(g.Elements().Select(ModelXml.LoadGeometry));
            entities.Clear();
            foreach (var e in x.Elements("Entity")) { var en = Entity.Load(e); entities[en.Schema.GUID] = en; }
            connections.Clear();
            foreach (var c in x.Elements("Connection")) connections.Add(new[] { (int)c.Attribute("index"), (int)c.Attribute("to"), (int)c.Attribute("toIndex") });
        }

        /// <summary>Called after a stored parameter of this element was set.</summary>
        internal virtual void ParameterChanged(Parameter p) { }

        /// <summary>The category an element of this class gets when the model file names none.</summary>
        internal virtual int DefaultCategory { get { return -1; } }

        /// <summary>Adds a parameter the element always has (new elements), keyed by a built-in id.</summary>
        internal Parameter AddBuiltIn(BuiltInParameter bip, string name, StorageType storage, object value)
        {
            var p = get_Parameter(bip);
            if (p != null && parameters.Contains(p)) return p;
            p = new Parameter(this, new InternalDefinition(name, bip, ParameterType.Invalid), storage, value);
            parameters.Add(p);
            return p;
        }

        public override string ToString() { return GetType().Name + " " + id + " \"" + name + "\""; }
    }
}
