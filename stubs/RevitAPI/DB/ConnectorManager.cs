// Stand-in for Revit's ConnectorManager, ConnectorSet and ConnectorSetIterator: an element's connectors.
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
                return set;
            }
        }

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
