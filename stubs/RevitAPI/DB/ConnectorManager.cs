// Stand-in for Revit's ConnectorManager: the connectors of a duct (the ends of its location curve) or of a family instance (the model file's <Connector origin> children).
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class ConnectorManager
    {
        internal ConnectorManager(Element owner) { Owner = owner; }

        public Element Owner { get; private set; }

        public ConnectorSet Connectors
        {
            get
            {
                var set = new ConnectorSet();
                foreach (var c in Of(Owner)) set.Insert(c);
                return set;
            }
        }

        internal static IEnumerable<Connector> Of(Element e)
        {
            if (e is MEPCurve && e.Location is LocationCurve lc)
                return new[] { new Connector(e, 0, lc.Curve.GetEndPoint(0)), new Connector(e, 1, lc.Curve.GetEndPoint(1)) };
            if (e is FamilyInstance fi)
                return fi.connectorOrigins.Select((p, i) => new Connector(e, i, p));
            return Enumerable.Empty<Connector>();
        }
    }
}
