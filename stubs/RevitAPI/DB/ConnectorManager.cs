// Stand-in for Revit's ConnectorManager: the connectors of a run or fitting, saved with the element as <Connector [origin] refs/> rows.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class ConnectorManager
    {
        internal readonly List<Connector> connectors = new List<Connector>();

        /// <summary>One connector per origin; a null origin follows the owner's location curve end of that index.</summary>
        internal ConnectorManager(Element owner, params XYZ[] origins)
        {
            Owner = owner;
            for (int i = 0; i < origins.Length; i++) connectors.Add(new Connector(owner, i, origins[i]));
        }

        public Element Owner { get; private set; }
        public ConnectorSet Connectors { get { return Set(connectors); } }
        public ConnectorSet UnusedConnectors { get { return Set(connectors.Where(c => !c.IsConnected)); } }

        private static ConnectorSet Set(IEnumerable<Connector> items)
        {
            var set = new ConnectorSet();
            foreach (var c in items) set.Insert(c);
            return set;
        }

        internal void Save(XElement x)
        {
            if (connectors.All(c => c.origin == null && c.refs.Count == 0)) return;
            foreach (var c in connectors)
                x.Add(new XElement("Connector", c.origin == null ? null : new XAttribute("origin", ModelXml.Xyz(c.origin)), new XAttribute("refs", string.Join(";", c.refs))));
        }

        /// <summary>The saved connectors of an element, or null when it has none saved.</summary>
        internal static ConnectorManager Load(Element owner, XElement x)
        {
            var rows = x.Elements("Connector").ToList();
            if (rows.Count == 0) return null;
            var m = new ConnectorManager(owner, rows.Select(r => r.Attribute("origin") == null ? null : ModelXml.ParseXyz((string)r.Attribute("origin"))).ToArray());
            for (int i = 0; i < rows.Count; i++)
                m.connectors[i].refs.AddRange(((string)rows[i].Attribute("refs") ?? "").Split(new[] { ';' }, System.StringSplitOptions.RemoveEmptyEntries));
            return m;
        }
    }
}
