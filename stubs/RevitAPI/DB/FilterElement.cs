// Stand-in for Revit's FilterElement: a view filter (its rules are not modelled); names are unique among filters.
namespace Autodesk.Revit.DB
{
    public class FilterElement : Element
    {
        protected FilterElement() { }

        public override string Name
        {
            get { return base.Name; }
            set { SetUniqueName(typeof(FilterElement), value); }
        }
    }
}
