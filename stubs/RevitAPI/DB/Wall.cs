// Stand-in for Revit's Wall: a location line on a level with a wall type; height, offsets and mark as parameters (the height follows the levels once the top is constrained to one).
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class Wall : HostObject
    {
        internal bool flipped;

        protected Wall() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_Walls; } }

        /// <summary>A wall of the default (first basic) wall type along the curve, 10 feet high, unconnected at the top.</summary>
        public static Wall Create(Document document, Curve curve, ElementId levelId, bool structural)
        {
            var type = new FilteredElementCollector(document).OfClass(typeof(WallType)).Cast<WallType>().FirstOrDefault(t => t.Kind == WallKind.Basic);
            return Create(document, curve, type == null ? ElementId.InvalidElementId : type.Id, levelId, 10, 0, false, structural);
        }

        public static Wall Create(Document document, Curve curve, ElementId wallTypeId, ElementId levelId, double height, double offset, bool flip, bool structural)
        {
            if (!(document.GetElement(levelId) is Level)) throw new Autodesk.Revit.Exceptions.ArgumentException("levelId is not a level.", "levelId");
            if (!curve.IsBound) throw new Autodesk.Revit.Exceptions.ArgumentException("The curve is unbound.", "curve");
            var type = document.GetElement(wallTypeId);
            var w = new Wall { typeId = wallTypeId.IntegerValue, levelId = levelId.IntegerValue, flipped = flip, name = type == null ? "" : type.Name };
            document.Add(w);
            w.location = new LocationCurve(w, curve);
            w.AddBuiltIn(BuiltInParameter.WALL_BASE_CONSTRAINT, "Base Constraint", StorageType.ElementId, levelId);
            w.AddBuiltIn(BuiltInParameter.WALL_BASE_OFFSET, "Base Offset", StorageType.Double, offset);
            w.AddBuiltIn(BuiltInParameter.WALL_HEIGHT_TYPE, "Top Constraint", StorageType.ElementId, ElementId.InvalidElementId);
            w.AddBuiltIn(BuiltInParameter.WALL_TOP_OFFSET, "Top Offset", StorageType.Double, 0.0);
            w.AddBuiltIn(BuiltInParameter.WALL_USER_HEIGHT_PARAM, "Unconnected Height", StorageType.Double, height);
            w.AddBuiltIn(BuiltInParameter.ALL_MODEL_MARK, "Mark", StorageType.String, "");
            w.AddBuiltIn(BuiltInParameter.ALL_MODEL_INSTANCE_COMMENTS, "Comments", StorageType.String, "");
            return w;
        }

        /// <summary>A wall is named by its type.</summary>
        public override string Name { get { var t = WallType; return t == null ? name : t.Name; } set { base.Name = value; } }

        public WallType WallType
        {
            get { return doc == null ? null : doc.Lookup(typeId) as WallType; }
            set { ChangeTypeId(value.Id); }
        }

        public double Width { get { var t = WallType; return t == null ? 0 : t.Width; } }
        public bool Flipped { get { return flipped; } }

        /// <summary>The exterior side: the location line's direction turned clockwise (to the right), reversed when flipped.</summary>
        public XYZ Orientation
        {
            get
            {
                var c = ((LocationCurve)location).Curve;
                XYZ d = c is Line l ? l.Direction : (c.GetEndPoint(1) - c.GetEndPoint(0)).Normalize();
                XYZ o = new XYZ(d.Y, -d.X, 0).Normalize();
                return flipped ? o.Negate() : o;
            }
        }

        /// <summary>The wall's solid: a box along a straight location line, its width across it, from the base level (and base offset) up by the unconnected height.</summary>
        public override GeometryElement get_Geometry(Options options)
        {
            var l = (location as LocationCurve)?.Curve as Line;
            if (l == null) return base.get_Geometry(options);
            var level = doc == null ? null : doc.Lookup(levelId) as Level;
            double z = (level == null ? 0 : level.Elevation) + (get_Parameter(BuiltInParameter.WALL_BASE_OFFSET)?.AsDouble() ?? 0);
            double h = get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM)?.AsDouble() ?? 10;
            XYZ side = XYZ.BasisZ.CrossProduct(l.Direction).Normalize() * (Width / 2), lift = new XYZ(0, 0, z - l.GetEndPoint(0).Z);
            XYZ a = l.GetEndPoint(0) + lift, b = l.GetEndPoint(1) + new XYZ(0, 0, z - l.GetEndPoint(1).Z);
            var list = new List<GeometryObject> { Solid.Extrude(new List<XYZ> { a - side, b - side, b + side, a + side }, XYZ.BasisZ, h) };
            list.AddRange(geometry);
            return new GeometryElement(list);
        }

        /// <summary>A top constraint set to a level makes the unconnected height that of the levels: top level and top offset less base level and base offset.</summary>
        internal override void ParameterChanged(Parameter p)
        {
            var bip = p.BuiltIn;
            if (bip != BuiltInParameter.WALL_HEIGHT_TYPE && bip != BuiltInParameter.WALL_TOP_OFFSET && bip != BuiltInParameter.WALL_BASE_OFFSET && bip != BuiltInParameter.WALL_BASE_CONSTRAINT) return;
            var top = doc.Lookup(get_Parameter(BuiltInParameter.WALL_HEIGHT_TYPE)?.AsElementId().IntegerValue ?? -1) as Level;
            var bottom = doc.Lookup(get_Parameter(BuiltInParameter.WALL_BASE_CONSTRAINT)?.AsElementId().IntegerValue ?? levelId) as Level;
            var height = get_Parameter(BuiltInParameter.WALL_USER_HEIGHT_PARAM);
            if (top == null || height == null) return;
            height.value = top.Elevation + (get_Parameter(BuiltInParameter.WALL_TOP_OFFSET)?.AsDouble() ?? 0) - (bottom == null ? 0 : bottom.Elevation) - (get_Parameter(BuiltInParameter.WALL_BASE_OFFSET)?.AsDouble() ?? 0);
        }

        /// <summary>The elements hosted by this wall (windows, doors, openings).</summary>
        public IList<ElementId> FindInserts(bool addRectOpenings, bool includeShadows, bool includeEmbeddedWalls, bool includeSharedEmbeddedInserts)
        {
            return doc.elements.Values.Where(e => e.hostId == id).Select(e => e.Id).ToList();
        }

        internal override IEnumerable<Parameter> ComputedParameters()
        {
            foreach (var p in base.ComputedParameters()) yield return p;
            var lc = location as LocationCurve;
            if (lc != null) yield return Parameter.Computed(this, BuiltInParameter.CURVE_ELEM_LENGTH, "Length", StorageType.Double, lc.Curve.Length);
        }

        internal override void Save(XElement x)
        {
            base.Save(x);
            if (flipped) x.SetAttributeValue("flipped", "true");
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            flipped = (bool?)x.Attribute("flipped") ?? false;
        }
    }
}
