// Stand-in for Revit's ElementParameterFilter: passes elements that pass its rule.
namespace Autodesk.Revit.DB
{
    public class ElementParameterFilter : ElementFilter
    {
        private readonly FilterRule rule;
        public ElementParameterFilter(FilterRule rule) : this(rule, false) { }
        public ElementParameterFilter(FilterRule rule, bool inverted) { this.rule = rule; this.inverted = inverted; }
        internal override bool Match(Element e) { return rule.Match(e); }
    }
}
