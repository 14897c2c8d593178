// Stand-in for Revit's Connector, ConnectorSet, ConnectorManager and MEPModel: the end connectors of an MEP curve
// (at its location curve's ends, facing outwards, sized from its width/height/diameter parameters) and of a family instance (at its location).
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum ConnectorType { Invalid = 0, End = 1, Curve = 2, Physical = 19, Logical = 128, AnyEnd = 129 }
    public enum ConnectorProfileType { Invalid = -1, Round = 0, Rectangular = 1, Oval = 2 }

    public class Connector
    {
        internal readonly List<Connector> refs = new List<Connector>();
        internal Connector(Element owner, XYZ origin, XYZ direction) { Owner = owner; Origin = origin; Direction = direction; }

        public Element Owner { get; }
        public XYZ Origin { get; }
        internal XYZ Direction { get; }
        public ConnectorType ConnectorType { get { return ConnectorType.End; } }
        public ConnectorProfileType Shape { get { return Radius > 0 ? ConnectorProfileType.Round : ConnectorProfileType.Rectangular; } }
        public double Width { get { return Size(BuiltInParameter.RBS_CURVE_WIDTH_PARAM); } }
        public double Height { get { return Size(BuiltInParameter.RBS_CURVE_HEIGHT_PARAM); } }
        public double Radius { get { return Size(BuiltInParameter.RBS_CURVE_DIAMETER_PARAM) / 2; } }
        public bool IsConnected { get { return refs.Count > 0; } }
        public ConnectorSet AllRefs { get { return new ConnectorSet(refs); } }

        public Transform CoordinateSystem
        {
            get
            {
                var t = Transform.Identity;
                t.Origin = Origin;
                t.BasisZ = Direction;
                t.BasisX = (System.Math.Abs(Direction.Z) > 0.9 ? XYZ.BasisX : XYZ.BasisZ.CrossProduct(Direction)).Normalize();
                t.BasisY = Direction.CrossProduct(t.BasisX);
                return t;
            }
        }

        public void ConnectTo(Connector other) { if (!refs.Contains(other)) refs.Add(other); if (!other.refs.Contains(this)) other.refs.Add(this); }
        public void DisconnectFrom(Connector other) { refs.Remove(other); other.refs.Remove(this); }

        private double Size(BuiltInParameter bip)
        {
            var p = Owner.get_Parameter(bip);
            return p == null ? 0 : p.AsDouble();
        }
    }

    public class ConnectorSet : IEnumerable<Connector>
    {
        readonly List<Connector> items;
        internal ConnectorSet(IEnumerable<Connector> c) { items = c.ToList(); }
        public int Size { get { return items.Count; } }
        public bool IsEmpty { get { return items.Count == 0; } }
        public IEnumerator<Connector> GetEnumerator() { return items.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }

    public class ConnectorManager
    {
        internal readonly List<Connector> connectors;
        internal ConnectorManager(List<Connector> c) { connectors = c; }
        public ConnectorSet Connectors { get { return new ConnectorSet(connectors); } }
        public Element Owner { get; internal set; }

        /// <summary>The end connectors an element shows: an MEP curve's two ends, a family instance's location.</summary>
        internal static ConnectorManager For(Element e)
        {
            var list = new List<Connector>();
            if (e.Location is LocationCurve lc)
            {
                XYZ a = lc.Curve.GetEndPoint(0), b = lc.Curve.GetEndPoint(1), d = (b - a).Normalize();
                list.Add(new Connector(e, a, -d));
                list.Add(new Connector(e, b, d));
            }
            else if (e.Location is LocationPoint lp) list.Add(new Connector(e, lp.Point, (e as FamilyInstance)?.GetTransform().BasisX ?? XYZ.BasisX));
            return new ConnectorManager(list) { Owner = e };
        }
    }

    public class MEPModel
    {
        internal MEPModel(Element e) { ConnectorManager = ConnectorManager.For(e); }
        public ConnectorManager ConnectorManager { get; }
    }
}
