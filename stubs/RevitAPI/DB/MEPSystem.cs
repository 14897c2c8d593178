// Stand-in for Revit's MEPSystem and MEPSystemType: a system (an element the runs name by its id; its members are those runs and the family instances connected to them) and its type.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class MEPSystem : Element
    {
        protected MEPSystem() { }

        public ElementSet Elements
        {
            get
            {
                var set = new ElementSet();
                var runs = doc.elements.Values.OfType<MEPCurve>().Where(c => c.systemId == id).ToList();
                foreach (var e in runs.Concat<Element>(runs.SelectMany(r => r.connections).Select(c => doc.Lookup(c[1])).OfType<FamilyInstance>().Distinct())) set.Insert(e);
                return set;
            }
        }

        /// <summary>The system's own connectors (none here: its members carry them).</summary>
        public ConnectorManager ConnectorManager { get { return new ConnectorManager(this); } }

        /// <summary>The system of a run, or of the first run a family instance is connected to (null: none).</summary>
        internal static MEPSystem Of(Element e)
        {
            if (e is MEPCurve c) return c.MEPSystem;
            return e is FamilyInstance && e.doc != null ? e.connections.Select(x => (e.doc.Lookup(x[1]) as MEPCurve)?.MEPSystem).FirstOrDefault(s => s != null) : null;
        }
    }

    public class MEPSystemType : ElementType
    {
        protected MEPSystemType() { }
    }
}
