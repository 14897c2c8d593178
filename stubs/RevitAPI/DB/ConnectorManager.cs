// Stand-in for Revit's ConnectorManager: the connectors of a duct, pipe, cable tray (two ends, plus one per tap
// connected on the curve) or of a family instance (those its symbol's family defines).
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class ConnectorManager
    {
        private readonly Element owner;

        internal ConnectorManager(Element owner) { this.owner = owner; }

        public Element Owner { get { return owner; } }
        public ConnectorSet Connectors { get { return new ConnectorSet(All(owner)); } }

        internal static List<Connector> All(Element e)
        {
            var list = new List<Connector>();
            if (e is MEPCurve)
                list.AddRange(new[] { 0, 1 }.Concat(e.links.Select(l => l[0]).Where(i => i >= 2).Distinct()).Select(i => new Connector(e, i)));
            else if (e is FamilyInstance fi && fi.Symbol != null)
                list.AddRange(fi.Symbol.connectors.Select((d, i) => new Connector(e, i)));
            return list;
        }

        /// <summary>A new tap connector on a curve; it exists once something is connected to it.</summary>
        internal Connector NewCurveConnector()
        {
            return new Connector(owner, owner.links.Select(l => l[0]).Concat(new[] { 1 }).Max() + 1);
        }
    }
}
