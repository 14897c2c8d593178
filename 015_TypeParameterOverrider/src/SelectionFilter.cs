using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;

namespace Type_Parameter_Overrider
{
    public class SelectionFilter : ISelectionFilter
    {
        /// <summary>
        /// When the allowableFamily is null, the allowableType is used as a filter.
        /// Otherwise, the allowableFamily is used as a filter.
        /// </summary>
        System.Type allowableType;
        Family allowableFamily;

        public SelectionFilter(System.Type type)
        {
            allowableType = type;
            allowableFamily = null;
        }

        public SelectionFilter(Family family)
        {
            allowableType = typeof(FamilyInstance);
            allowableFamily = family;
        }
        public bool AllowElement(Element elem)
        {
            try
            {
                if (allowableFamily != null) // check the family
                {
                    // Matches by family Id, so every type of that family passes and instances of
                    // other families fail.
                    return (elem is FamilyInstance) && (elem as FamilyInstance).Symbol.Family.Id.Equals(allowableFamily.Id);
                }
                else // check the type
                {
                    // Exact runtime type match, so subclasses of the allowed type are rejected
                    // too.
                    return elem.GetType().Equals(allowableType);
                }
            }
            catch (System.Exception)
            {
                // Any failure while inspecting an element, such as a missing symbol, rejects that
                // element instead of aborting the pick.
                return false;
            }
        }

        /// <summary>
        /// Only elements are filtered, so any reference on an allowed element can be picked.
        /// </summary>
        public bool AllowReference(Reference reference, XYZ position)
        {
            // No restriction, always selectable
            return true;
        }
    }
}
