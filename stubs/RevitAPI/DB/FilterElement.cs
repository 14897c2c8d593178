// Stand-in for Revit's FilterElement: a view filter (its rules are not modelled); names are unique among filters.
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class FilterElement : Element
    {
        protected FilterElement() { }

        public override string Name
        {
            get { return base.Name; }
            set
            {
                if (doc != null && doc.elements.Values.Any(e => e != this && e is FilterElement && e.name == value))
                    throw new Autodesk.Revit.Exceptions.ArgumentException("Name must be unique.", "name");
                base.Name = value;
            }
        }
    }
}
