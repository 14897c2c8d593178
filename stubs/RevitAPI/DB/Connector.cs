// Stand-in for Revit's Connector: an end of a duct/pipe run (at its location curve's end) or of a fitting (at a fixed point); connections are kept as "element id:index" keys, so they are saved with the model and roll back with it.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class Connector
    {
        internal readonly Element owner;
        internal readonly int index;
        internal readonly XYZ origin;
        internal readonly List<string> refs = new List<string>();

        internal Connector(Element owner, int index, XYZ origin) { this.owner = owner; this.index = index; this.origin = origin; }

        internal string Key { get { return owner.id + ":" + index; } }

        public Element Owner { get { return owner; } }
        public XYZ Origin { get { return origin ?? ((LocationCurve)owner.Location).Curve.GetEndPoint(index); } }
        public bool IsConnected { get { return AllRefs.Size > 0; } }

        public ConnectorSet AllRefs
        {
            get
            {
                var set = new ConnectorSet();
                foreach (var r in refs)
                {
                    var k = r.Split(':');
                    var e = owner.doc == null ? null : owner.doc.Lookup(int.Parse(k[0]));
                    var m = e is MEPCurve c ? c.ConnectorManager : e is FamilyInstance fi ? fi.connectorManager : null;
                    var other = m == null ? null : m.connectors.ElementAtOrDefault(int.Parse(k[1]));
                    if (other != null && other.refs.Contains(Key)) set.Insert(other);
                }
                return set;
            }
        }

        public void ConnectTo(Connector connector)
        {
            owner.Touch();
            connector.owner.Touch();
            refs.Add(connector.Key);
            connector.refs.Add(Key);
        }
    }
}
