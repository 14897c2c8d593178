/*
 * Accepts only window family instances as whole elements, and rejects DirectShape windows and
 * every reference.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;

namespace CalnoTor
{
    public class WindowSelectionFilter : ISelectionFilter
    {
        // Check for windows
        public bool AllowElement(Element elem)
        {
            // The type test comes first, so the category is read only for family instances.
            if (elem is FamilyInstance && elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Windows)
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
