// Stand-in for Revit's MEPCurveType: a duct, pipe, cable tray or conduit type; its routing preferences come from the
// model file (<Routing><Rule group="Unions" part="40"/></Routing>; no <Routing>: none).
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class MEPCurveType : ElementType
    {
        internal XElement routing;

        protected MEPCurveType() { }

        public RoutingPreferenceManager RoutingPreferenceManager { get { return routing == null ? null : new RoutingPreferenceManager(routing); } }

        internal override void Save(XElement x)
        {
            base.Save(x);
            if (routing != null) x.Add(new XElement(routing));
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            routing = x.Element("Routing") == null ? null : new XElement(x.Element("Routing"));
        }
    }
}
