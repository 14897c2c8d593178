// Stand-in for Revit's MEPCurveType and its routing preferences: <Rule group="Elbows" part="id"/> children of the type in the model file (none: no manager).
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public enum RoutingPreferenceRuleGroupType { Undefined = -1, Segments = 0, Elbows = 1, Junctions = 2, Crosses = 3, Transitions = 4, Unions = 5, MechanicalJoints = 6, TransitionsRectangularToRound = 7, TransitionsRectangularToOval = 8, TransitionsOvalToRound = 9 }

    public class MEPCurveType : ElementType
    {
        internal readonly List<XElement> rules = new List<XElement>();
        protected MEPCurveType() { }

        public RoutingPreferenceManager RoutingPreferenceManager { get { return rules.Count == 0 ? null : new RoutingPreferenceManager(this); } }

        internal override void Save(XElement x) { base.Save(x); x.Add(rules); }
        internal override void Load(XElement x) { base.Load(x); rules.Clear(); rules.AddRange(x.Elements("Rule").Select(r => new XElement(r))); }
    }

    public class RoutingPreferenceManager
    {
        private readonly MEPCurveType type;
        internal RoutingPreferenceManager(MEPCurveType type) { this.type = type; }
        private IEnumerable<XElement> Group(RoutingPreferenceRuleGroupType g) { return type.rules.Where(r => (string)r.Attribute("group") == g.ToString()); }
        public int GetNumberOfRules(RoutingPreferenceRuleGroupType groupType) { return Group(groupType).Count(); }
        public RoutingPreferenceRule GetRule(RoutingPreferenceRuleGroupType groupType, int index) { return new RoutingPreferenceRule(new ElementId((int)Group(groupType).ElementAt(index).Attribute("part"))); }
    }

    public class RoutingPreferenceRule
    {
        internal RoutingPreferenceRule(ElementId partId) { MEPPartId = partId; }
        public ElementId MEPPartId { get; private set; }
        public int NumberOfCriteria { get { return 0; } }
        public RoutingCriterionBase GetCriterion(int index) { throw new Autodesk.Revit.Exceptions.ArgumentException("The rule has no criteria.", "index"); }
    }

    public abstract class RoutingCriterionBase { }
}
