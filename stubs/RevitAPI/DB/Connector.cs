// Stand-in for Revit's Connector: an end of a duct, pipe or cable tray (at its location curve's ends, pointing out; index 2.. a tap on the curve, facing what is connected to it) or a connector of a family instance (defined on its symbol, placed by the instance's transform); connections are kept on both elements and saved with the model.
using System;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB.Plumbing;

namespace Autodesk.Revit.DB
{
    /// <summary>
    /// Connections are kept only as element-to-element links, so AllRefs lists physical neighbours
    /// only. Revit's AllRefs also yields the logical connector of the MEPSystem that a connector
    /// belongs to.
    /// </summary>
    public enum ConnectorType { Invalid = 0, End = 1, Curve = 2, Physical = 19, Logical = 64, Reference = 128, AnyEnd = 129, NodeReference = 256, MasterSurface = 512, MasterSurfaceReference = 640 }
    public enum ConnectorProfileType { Invalid = -1, Round = 0, Rectangular = 1, Oval = 2 }

    public class Connector
    {
        private readonly Element owner;
        private readonly int index;

        private Connector(Element owner, int index) { this.owner = owner; this.index = index; }

        /// <summary>The one object per connector of an element (so that connectors compare by reference, as in Revit).</summary>
        internal static Connector Of(Element owner, int index)
        {
            Connector c;
            if (!owner.connectorObjects.TryGetValue(index, out c)) owner.connectorObjects[index] = c = new Connector(owner, index);
            return c;
        }

        public int Id { get { return index; } }
        public Element Owner { get { return owner; } }
        public ConnectorType ConnectorType { get { return owner is MEPCurve && index >= 2 ? ConnectorType.Curve : ConnectorType.End; } }
        public ConnectorManager ConnectorManager { get { return new ConnectorManager(owner); } }

        private XElement Definition { get { return (owner as FamilyInstance)?.Symbol?.connectorDefs.ElementAtOrDefault(index); } }
        private string Attr(string name) { return (string)Definition?.Attribute(name); }

        /// <summary>Origin at the connector, BasisZ pointing out of the element, BasisY up for a horizontal run (width along BasisX, height along BasisY).</summary>
        public Transform CoordinateSystem
        {
            get
            {
                XYZ origin, z, x = null;
                var other = index >= 2 ? AllRefs.Cast<Connector>().FirstOrDefault() : null;
                if (other != null)
                {
                    origin = ((LocationCurve)owner.Location).Curve.Project(other.Origin).XYZPoint;
                    var d = other.Origin - origin;
                    z = d.IsZeroLength() ? other.CoordinateSystem.BasisZ.Negate() : d.Normalize();
                }
                else if (owner.Location is LocationCurve lc)
                {
                    var c = lc.Curve;
                    origin = c.GetEndPoint(index == 1 ? 1 : 0);
                    z = (c.GetEndPoint(1) - c.GetEndPoint(0)).Normalize();
                    if (index != 1) z = z.Negate();
                }
                else
                {
                    var t = ((Instance)owner).GetTransform();
                    var fi = owner as FamilyInstance;
                    Func<string, XYZ> local = n => { var v = ModelXml.ParseXyz(Attr(n)); return new XYZ(fi.HandFlipped ? -v.X : v.X, fi.FacingFlipped ? -v.Y : v.Y, v.Z); };
                    origin = t.OfPoint(local("origin"));
                    z = t.OfVector(local("direction")).Normalize();
                    if (Attr("xAxis") != null) x = t.OfVector(local("xAxis")).Normalize();
                }
                if (x == null) x = Math.Abs(z.Z) > 0.999 ? XYZ.BasisX : XYZ.BasisZ.CrossProduct(z).Normalize();
                var cs = Transform.Identity;
                cs.Origin = origin; cs.BasisZ = z; cs.BasisX = x; cs.BasisY = z.CrossProduct(x);
                return cs;
            }
        }

        public XYZ Origin { get { return CoordinateSystem.Origin; } }

        public ConnectorProfileType Shape
        {
            get
            {
                // A curve's connector is only ever Round or Rectangular here, so an oval duct
                // reads as Rectangular. Revit reports Oval for an oval duct's connectors.
                if (owner is MEPCurve) return owner is Pipe || owner.get_Parameter(BuiltInParameter.RBS_CURVE_DIAMETER_PARAM) != null ? ConnectorProfileType.Round : ConnectorProfileType.Rectangular;
                return Attr("shape") == null ? ConnectorProfileType.Round : (ConnectorProfileType)Enum.Parse(typeof(ConnectorProfileType), Attr("shape"));
            }
        }

        private double Size(BuiltInParameter bip, string attr)
        {
            if (owner is MEPCurve) return owner.get_Parameter(bip)?.AsDouble() ?? 0;
            double v;
            if (Attr(attr) == null) return 0;
            if (double.TryParse(Attr(attr), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out v)) return v;
            return owner.LookupParameter(Attr(attr))?.AsDouble() ?? 0;
        }

        public double Radius { get { return owner is MEPCurve ? Size(owner is Pipe ? BuiltInParameter.RBS_PIPE_DIAMETER_PARAM : BuiltInParameter.RBS_CURVE_DIAMETER_PARAM, null) / 2 : Size(0, "radius"); } }
        public double Width { get { return Size(BuiltInParameter.RBS_CURVE_WIDTH_PARAM, "width"); } }
        public double Height { get { return Size(BuiltInParameter.RBS_CURVE_HEIGHT_PARAM, "height"); } }

        /// <summary>
        /// Here only a duct, pipe or cable tray connector has a system, and a family instance's
        /// connector always gives null. Revit also gives the system for an equipment or fitting
        /// connector.
        /// </summary>
        public MEPSystem MEPSystem { get { return (owner as MEPCurve)?.MEPSystem; } }

        public PipeSystemType PipeSystemType
        {
            get
            {
                if (owner is MEPCurve) return (MEPSystem as PipingSystem)?.SystemType ?? PipeSystemType.UndefinedSystemType;
                return Attr("systemType") == null ? PipeSystemType.UndefinedSystemType : (PipeSystemType)Enum.Parse(typeof(PipeSystemType), Attr("systemType"));
            }
        }

        public bool IsConnected { get { return owner.connections.Any(c => c[0] == index); } }

        public ConnectorSet AllRefs
        {
            get
            {
                var set = new ConnectorSet();
                foreach (var c in owner.connections.Where(c => c[0] == index))
                {
                    var other = owner.doc.Lookup(c[1]);
                    if (other != null) set.Insert(Of(other, c[2]));
                }
                return set;
            }
        }

        public bool IsConnectedTo(Connector connector) { return owner.connections.Any(c => c[0] == index && c[1] == connector.owner.id && c[2] == connector.index); }

        public void ConnectTo(Connector connector)
        {
            if (IsConnectedTo(connector)) return;
            owner.Touch(); connector.owner.Touch();
            owner.connections.Add(new[] { index, connector.owner.id, connector.index });
            connector.owner.connections.Add(new[] { connector.index, owner.id, index });
        }

        public void DisconnectFrom(Connector connector)
        {
            owner.Touch(); connector.owner.Touch();
            owner.connections.RemoveAll(c => c[0] == index && c[1] == connector.owner.id && c[2] == connector.index);
            connector.owner.connections.RemoveAll(c => c[0] == connector.index && c[1] == owner.id && c[2] == index);
        }
    }
}
