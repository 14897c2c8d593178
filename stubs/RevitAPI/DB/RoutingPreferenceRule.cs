// Stand-in for Revit's RoutingPreferenceRule: one rule, naming the part (fitting type) to use.
namespace Autodesk.Revit.DB
{
    public class RoutingPreferenceRule
    {
        public RoutingPreferenceRule(ElementId MEPPartId, string description) { this.MEPPartId = MEPPartId; Description = description; }

        public ElementId MEPPartId { get; private set; }
        public string Description { get; private set; }
    }
}
