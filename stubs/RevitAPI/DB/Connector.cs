// Stand-in for Revit's Connector: a connection point of a duct, pipe, cable tray or MEP family instance. Its place,
// direction and size are computed from its owner's location; its connections are kept by both owners and saved in
// the model file (<Connect index=".." to="element:index"/>).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class Connector
    {
        private readonly Element owner;
        private readonly int index;

        internal Connector(Element owner, int index) { this.owner = owner; this.index = index; }

        public Element Owner { get { return owner; } }
        public int Id { get { return index; } }
        public ConnectorManager ConnectorManager { get { return new ConnectorManager(owner); } }

        /// <summary>The connector's definition in the family (origin, direction, shape and sizes in the symbol's coordinates).</summary>
        private XElement Def { get { return ((FamilyInstance)owner).Symbol.connectors[index]; } }
        private MEPCurve Curve { get { return owner as MEPCurve; } }

        public ConnectorType ConnectorType
        {
            get
            {
                if (Curve != null) return index >= 2 ? ConnectorType.Curve : ConnectorType.End;
                var t = (string)Def.Attribute("type");
                return t == null ? ConnectorType.End : (ConnectorType)Enum.Parse(typeof(ConnectorType), t);
            }
        }

        public ConnectorProfileType Shape
        {
            get
            {
                if (Curve != null) return Curve.shape;
                var s = (string)Def.Attribute("shape");
                return s != null ? (ConnectorProfileType)Enum.Parse(typeof(ConnectorProfileType), s) : Def.Attribute("radius") != null ? ConnectorProfileType.Round : ConnectorProfileType.Rectangular;
            }
        }

        public double Width { get { return Curve != null ? Curve.width : Size("width"); } }
        public double Height { get { return Curve != null ? Curve.height : Size("height"); } }
        public double Radius { get { return Curve != null ? Curve.diameter / 2 : Size("radius"); } }

        /// <summary>A size of the definition: a number (feet) or the name of the instance parameter that holds it.</summary>
        private double Size(string attr)
        {
            string s = (string)Def.Attribute(attr);
            double v;
            if (s == null) return 0;
            if (double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out v)) return v;
            var p = owner.LookupParameter(s);
            return p == null ? 0 : p.AsDouble();
        }

        public XYZ Origin { get { return CoordinateSystem.Origin; } }

        /// <summary>Origin at the connector, BasisZ pointing out of the owner.</summary>
        public Transform CoordinateSystem
        {
            get
            {
                if (Curve == null)
                {
                    var d = Def;
                    var local = Frame(ModelXml.ParseXyz((string)d.Attribute("origin")), ModelXml.ParseXyz((string)d.Attribute("direction")).Normalize());
                    return ((FamilyInstance)owner).GetTransform().Multiply(local);
                }
                var c = ((LocationCurve)owner.Location).Curve;
                XYZ p0 = c.GetEndPoint(0), p1 = c.GetEndPoint(1);
                if (index == 0) return Frame(p0, (p0 - p1).Normalize());
                if (index == 1) return Frame(p1, (p1 - p0).Normalize());
                var other = AllRefs.Cast<Connector>().FirstOrDefault();
                if (other == null) return Frame(p0, (p0 - p1).Normalize());
                var at = c.Project(other.Origin).XYZPoint;
                var z = (other.Origin - at).Normalize();
                return Frame(at, z.IsZeroLength() ? other.CoordinateSystem.BasisZ.Negate() : z);
            }
        }

        private static Transform Frame(XYZ origin, XYZ z)
        {
            var up = Math.Abs(z.Z) > 0.999 ? XYZ.BasisX : XYZ.BasisZ;
            var y = (up - z * z.DotProduct(up)).Normalize();
            var t = Transform.CreateTranslation(origin);
            t.BasisZ = z; t.BasisY = y; t.BasisX = y.CrossProduct(z);
            return t;
        }

        /// <summary>Connections whose other element still exists.</summary>
        private IEnumerable<int[]> Links()
        {
            var doc = owner.Document;
            return owner.links.Where(l => l[0] == index && doc != null && doc.Lookup(l[1]) != null).ToList();
        }

        public bool IsConnected { get { return Links().Any(); } }

        public ConnectorSet AllRefs { get { return new ConnectorSet(Links().Select(l => new Connector(owner.Document.Lookup(l[1]), l[2]))); } }

        public bool IsConnectedTo(Connector other) { return Links().Any(l => l[1] == other.owner.id && l[2] == other.index); }

        public void ConnectTo(Connector other)
        {
            if (IsConnectedTo(other)) return;
            owner.Touch(); other.owner.Touch();
            owner.links.Add(new[] { index, other.owner.id, other.index });
            other.owner.links.Add(new[] { other.index, owner.id, index });
        }

        public void DisconnectFrom(Connector other)
        {
            owner.Touch(); other.owner.Touch();
            owner.links.RemoveAll(l => l[0] == index && l[1] == other.owner.id && l[2] == other.index);
            other.owner.links.RemoveAll(l => l[0] == other.index && l[1] == owner.id && l[2] == index);
        }
    }
}
