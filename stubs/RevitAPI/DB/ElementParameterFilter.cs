// Stand-in for Revit's ElementParameterFilter (passes elements that pass its rule) with string rules (FilterStringRule, FilterStringEquals, ParameterValueProvider) and ParameterFilterUtilities.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class ElementParameterFilter : ElementFilter
    {
        private readonly FilterRule rule;
        public ElementParameterFilter(FilterRule rule) : this(rule, false) { }
        public ElementParameterFilter(FilterRule rule, bool inverted) { this.rule = rule; this.inverted = inverted; }
        internal override bool Match(Element e) { return rule.Match(e); }
    }

    public class ParameterValueProvider
    {
        internal readonly ElementId parameter;
        public ParameterValueProvider(ElementId parameter) { this.parameter = parameter; }
        internal Parameter Of(Element e) { return e.Parameters.Cast<Parameter>().FirstOrDefault(p => p.Id == parameter); }
    }

    public abstract class FilterStringRuleEvaluator { internal abstract bool Test(string value, string rule, bool caseSensitive); }

    public class FilterStringEquals : FilterStringRuleEvaluator
    {
        internal override bool Test(string value, string rule, bool caseSensitive) { return string.Equals(value, rule, caseSensitive ? System.StringComparison.Ordinal : System.StringComparison.OrdinalIgnoreCase); }
    }

    public class FilterStringRule : FilterRule
    {
        private readonly ParameterValueProvider provider;
        private readonly FilterStringRuleEvaluator evaluator;
        private readonly string value;
        private readonly bool caseSensitive;
        public FilterStringRule(ParameterValueProvider valueProvider, FilterStringRuleEvaluator evaluator, string ruleString, bool caseSensitive)
        {
            provider = valueProvider; this.evaluator = evaluator; value = ruleString; this.caseSensitive = caseSensitive;
        }
        internal override bool Match(Element e) { var p = provider.Of(e); return p != null && evaluator.Test(p.AsString(), value, caseSensitive); }
    }

    /// <summary>Stand-in only: the item type of GetAllFilterableCategories as its caller declares it.</summary>
    public class ParameterFilterableValueProvider { }

    public static class ParameterFilterUtilities
    {
        /// <summary>
        /// Always empty here, unlike Revit, which returns the ids of every category usable in
        /// parameter filters.
        /// </summary>
        public static IList<ParameterFilterableValueProvider> GetAllFilterableCategories() { return new List<ParameterFilterableValueProvider>(); }

        /// <summary>The ids of the parameters that elements of all these categories carry.</summary>
        public static ICollection<ElementId> GetFilterableParametersInCommon(Document doc, ICollection<ElementId> categories)
        {
            var cats = categories.Select(c => c.IntegerValue).ToList();
            // Collects the ids from the elements of each category in the document, so a category
            // with no elements makes the result empty; Revit answers from the categories
            // themselves.
            var sets = cats.Select(c => doc.elements.Values.Where(e => e.categoryId == c).SelectMany(e => e.Parameters.Cast<Parameter>().Select(p => p.Id)).Distinct().ToList()).ToList();
            return sets.Count == 0 ? new List<ElementId>() : sets.Aggregate((a, b) => a.Intersect(b).ToList());
        }
    }
}
