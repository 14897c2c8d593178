// Stand-in for Revit's MEPCurve: a duct, pipe or cable tray run; its two end connectors sit at the ends of its location curve; its system is the element that model attribute system names.
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class MEPCurve : HostObject
    {
        internal int systemId = -1;

        protected MEPCurve() { }

        public ConnectorManager ConnectorManager { get { return new ConnectorManager(this); } }
        public Level ReferenceLevel { get { return doc == null ? null : doc.Lookup(levelId) as Level; } }
        public MEPSystem MEPSystem { get { return doc == null ? null : doc.Lookup(systemId) as MEPSystem; } }

        internal override void Save(XElement x) { base.Save(x); if (systemId != -1) x.SetAttributeValue("system", systemId); }
        internal override void Load(XElement x) { base.Load(x); systemId = (int?)x.Attribute("system") ?? -1; }
    }
}
