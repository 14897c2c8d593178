// Stand-in for Revit's ConnectorManager, ConnectorSet and ConnectorSetIterator: an element's connectors (a curve's two ends and its taps).
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class ConnectorManager
    {
        private readonly Element owner;
        internal ConnectorManager(Element owner) { this.owner = owner; }

        public Element Owner { get { return owner; } }

        public ConnectorSet Connectors
        {
            get
            {
                int n = owner is MEPCurve ? 2 : ((owner as FamilyInstance)?.Symbol?.connectorDefs.Count ?? 0);
                var set = new ConnectorSet();
                for (int i = 0; i < n; i++) set.Insert(Connector.Of(owner, i));
                if (owner is MEPCurve) foreach (var c in owner.connections.Where(c => c[0] >= 2)) set.Insert(Connector.Of(owner, c[0]));
                return set;
            }
        }

        /// <summary>A new tap connector on a curve (index 2..); it is listed once something is connected to it.</summary>
        internal Connector NewCurveConnector() { return Connector.Of(owner, owner.connections.Select(c => c[0]).Concat(new[] { 1 }).Max() + 1); }

        public ConnectorSet UnusedConnectors
        {
            get
            {
                var set = new ConnectorSet();
                foreach (Connector c in Connectors) if (!c.IsConnected) set.Insert(c);
                return set;
            }
        }
    }

    public class ConnectorSet : IEnumerable
    {
        private readonly List<Connector> items = new List<Connector>();
        public int Size { get { return items.Count; } }
        public bool IsEmpty { get { return items.Count == 0; } }
        public bool Insert(Connector item) { if (items.Contains(item)) return false; items.Add(item); return true; }
        public bool Contains(Connector item) { return items.Contains(item); }
        public ConnectorSetIterator ForwardIterator() { return new ConnectorSetIterator(items); }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class ConnectorSetIterator
    {
        private readonly List<Connector> items;
        private int position = -1;
        internal ConnectorSetIterator(List<Connector> items) { this.items = items.ToList(); }
        public bool MoveNext() { return ++position < items.Count; }
        public void Reset() { position = -1; }
        public object Current { get { return items[position]; } }
    }
}
