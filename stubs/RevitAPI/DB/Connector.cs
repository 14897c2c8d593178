// Stand-in for Revit's Connector: a connection point of a duct (its curve's ends) or of a fitting (the model file's <Connector origin>); connectors of two elements at the same point are connected.
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class Connector
    {
        private const double Tolerance = 1e-6;

        internal Connector(Element owner, int id, XYZ origin) { Owner = owner; Id = id; Origin = origin; }

        public Element Owner { get; private set; }
        public int Id { get; private set; }
        public XYZ Origin { get; private set; }
        public ConnectorType ConnectorType { get { return ConnectorType.End; } }

        /// <summary>The connectors of other elements of the document at this connector's point.</summary>
        public ConnectorSet AllRefs
        {
            get
            {
                var set = new ConnectorSet();
                foreach (var e in Owner.Document.elements.Values)
                    if (e != Owner)
                        foreach (var c in ConnectorManager.Of(e).Where(IsConnectedTo)) set.Insert(c);
                return set;
            }
        }

        public bool IsConnected { get { return !AllRefs.IsEmpty; } }

        public bool IsConnectedTo(Connector other)
        {
            return other != null && other.Owner != Owner && other.Origin.DistanceTo(Origin) < Tolerance;
        }
    }
}
