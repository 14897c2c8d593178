/*
 * A selection filter that accepts any family instance as a whole element. AllowReference always
 * returns false, so no face, edge or point reference can be picked.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;

namespace CalnoTor
{
    public class FamilyInstSelectionFilter : ISelectionFilter
    {
        Document doc = null;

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
            else
            {
                return false;
            }
        }

        public bool AllowReference(Reference refer, XYZ pos)
        {
            return false;
        }
    }
}
