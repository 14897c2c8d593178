// Stand-in for Revit's roofs, floors/ceilings, and openings: host elements with plain geometry.
namespace Autodesk.Revit.DB
{
    public class RoofBase : HostObject { protected RoofBase() { } }
    public class CeilingAndFloor : HostObject { protected CeilingAndFloor() { } }
    public class Floor : CeilingAndFloor { protected Floor() { } internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_Floors; } } }
    public class Ceiling : CeilingAndFloor { protected Ceiling() { } }
    public class Opening : Element
    {
        protected Opening() { }
        internal Opening(Element host) { hostId = host == null ? -1 : host.id; }
        public Element Host { get { return doc == null ? null : doc.Lookup(hostId); } }
    }
}
