/*
 * Selection filter that admits a whole element only when it is a family instance, of any family or
 * category, and refuses every reference, so picks of faces, edges or points never pass.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;

namespace Referenced_Element_Planer
{
    public class FamilyInstSelectionFilter : ISelectionFilter
    {
        private Document doc;

        public FamilyInstSelectionFilter(Document document)
        {
            doc = document;
        }

        public bool AllowElement(Element elem)
        {
            if (elem is FamilyInstance)
            {
                return true;
            }
            return false;
        }

        public bool AllowReference(Reference refer, XYZ pos)
        {
            return false;
        }
    }
}
