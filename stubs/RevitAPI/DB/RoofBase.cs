// Stand-in for Revit's roofs, floors/ceilings, and openings: host elements with plain geometry (slabs: the solid of their outline and type).
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class RoofBase : HostObject { protected RoofBase() { } public override GeometryElement get_Geometry(Options options) { return Slab(options); } }
    public class CeilingAndFloor : HostObject { protected CeilingAndFloor() { } public override GeometryElement get_Geometry(Options options) { return Slab(options); } }
    public class Floor : CeilingAndFloor { protected Floor() { } internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_Floors; } } }
    public class Ceiling : CeilingAndFloor { protected Ceiling() { } }
    public class Opening : Element
    {
        protected Opening() { }
        internal Opening(Element host, List<XYZ> corners)
        {
            hostId = host == null ? -1 : host.id;
            levelId = host == null ? -1 : host.levelId;
            BoundaryRect = corners;
            geometry.Add(PolyLine.Create(corners));
        }
        public IList<XYZ> BoundaryRect { get; private set; }
        public Element Host { get { return doc == null ? null : doc.Lookup(hostId); } }
    }
}
