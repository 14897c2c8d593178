// Stand-in for Revit's RoutingPreferenceManager: the rules of a curve type, read from its <Routing> in the model.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class RoutingPreferenceManager
    {
        private readonly XElement routing;

        internal RoutingPreferenceManager(XElement routing) { this.routing = routing; }

        private List<RoutingPreferenceRule> Rules(RoutingPreferenceRuleGroupType groupType)
        {
            return routing.Elements("Rule").Where(r => (string)r.Attribute("group") == groupType.ToString())
                .Select(r => new RoutingPreferenceRule(new ElementId((int)r.Attribute("part")), (string)r.Attribute("description") ?? "")).ToList();
        }

        public int GetNumberOfRules(RoutingPreferenceRuleGroupType groupType) { return Rules(groupType).Count; }
        public RoutingPreferenceRule GetRule(RoutingPreferenceRuleGroupType groupType, int index) { return Rules(groupType)[index]; }
    }
}
