using Autodesk.Revit.DB;

using  Autodesk.Revit.UI.Selection;
using System;

namespace Referenced_Element_Planer.SelectionFilters
{
    /// <summary>
    /// Filter for elements in the host model: by exact type, or by family name, optionally
    /// excluding one element.
    /// </summary>
    public class SelectionFilter : ISelectionFilter
    {
        #region 构造函数
        public SelectionFilter(Type allowableType)
        {
            this.allowableType = allowableType;
            this.allowableFamily = null;
            this.unallowableElement = null;
        }

        public SelectionFilter(Type allowableType, Element unallowableElement)
        {
            this.allowableType = allowableType;
            this.unallowableElement = unallowableElement;
            this.allowableFamily = null;
        }

        public SelectionFilter(Family allowableFamily)
        {
            // A family-based filter always implies the element type FamilyInstance.
            this.allowableType = typeof(FamilyInstance);
            this.allowableFamily = allowableFamily;
            this.unallowableElement = null;
        }

        public SelectionFilter(Family allowableFamily, FamilyInstance unallowableFamilyInstance)
        {
            this.allowableType = typeof(FamilyInstance);
            this.allowableFamily = allowableFamily;
            this.unallowableElement = unallowableFamilyInstance;
        }
        #endregion

        #region ISelectionFilter 成员

        /// <summary>
        /// Callback method used in the custom implementation of ISelectionFilter interface.
        /// This version of AllowElement checks to see if the element belongs  to the type provided when instantiating this object.
        /// </summary>
        public bool AllowElement(Element elem)
        {
            // The family checks run first, so when a family is set, allowableType is never
            // consulted.
            if (allowableFamily != null && unallowableElement != null)
            {
                // Compares family names, so two different families with the same name both pass.
                return elem is FamilyInstance && (elem as FamilyInstance).Symbol.Family.Name.Equals(allowableFamily.Name) && !elem.Id.Equals(unallowableElement.Id);
            }
            else if (allowableFamily != null)
            {
                return elem is FamilyInstance && (elem as FamilyInstance).Symbol.Family.Name.Equals(allowableFamily.Name);
            }
            else if (unallowableElement != null)
            {
                // GetType().Equals needs an exact runtime type; derived types do not match.
                return elem.GetType().Equals(allowableType) && !elem.Id.Equals(unallowableElement.Id);
            }
            else
            {
                return elem.GetType().Equals(allowableType);
            }
        }
        /// <summary>
        /// Callback method used in the custom implementation of ISelectionFilter interface.
        /// This version of AllowReference requires no additional condition on the selected reference.
        /// </summary>
        public bool AllowReference(Reference reference, XYZ position)
        {
            // Every reference on an allowed element is accepted.
            return true;
        }
        #endregion

        #region 字段
        //The allowable type.
        private Type allowableType;
        //The allowable family.
        private Family allowableFamily;
        //The unallowable element.
        private Element unallowableElement;
        #endregion
    }
}
