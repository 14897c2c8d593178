// Stand-in for Revit's SharedParameterApplicableRule: passes elements that have a parameter of the given name.
namespace Autodesk.Revit.DB
{
    public class SharedParameterApplicableRule : FilterRule
    {
        public SharedParameterApplicableRule(string parameterName) { ParameterName = parameterName; }
        public string ParameterName { get; private set; }
        internal override bool Match(Element e) { return e.LookupParameter(ParameterName) != null; }
    }
}
