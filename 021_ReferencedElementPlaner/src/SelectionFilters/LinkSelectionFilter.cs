/*
 * Stateful selection filter for picking an element inside a linked model. The first callback that
 * finds the other's stored value empty records its own argument and accepts. The second callback
 * then looks up, in the document of the link instance, the element under the reference's
 * LinkedElementId and tests it. A candidate passes by family name, or otherwise by exact runtime
 * type, and in both cases one element can be excluded by id. Stored values are never cleared while
 * the instance lives.
 */
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;

namespace Referenced_Element_Planer.SelectionFilters
{
    public class LinkSelectionFilter : ISelectionFilter
    {

        public LinkSelectionFilter(Type allowableType)
        {
            this.allowableType = allowableType;
            this.allowableFamily = null;
            this.unallowableElement = null;
        }

        public LinkSelectionFilter(Type allowableType, Element unallowableElement)
        {
            this.allowableType = allowableType;
            this.unallowableElement = unallowableElement;
            this.allowableFamily = null;
        }

        /// <summary>
        /// The family constructors fix the type to FamilyInstance, but the family branches test
        /// with is FamilyInstance and never read allowableType.
        /// </summary>
        public LinkSelectionFilter(Family allowableFamily)
        {
            this.allowableType = typeof(FamilyInstance);
            this.allowableFamily = allowableFamily;
            this.unallowableElement = null;
        }

        public LinkSelectionFilter(Family allowableFamily, FamilyInstance unallowableFamilyInstance)
        {
            this.allowableType = typeof(FamilyInstance);
            this.allowableFamily = allowableFamily;
            this.unallowableElement = unallowableFamilyInstance;
        }

        #region ISelectionFilter Members
        /// <summary>
        /// Callback method used in the custom implementation of ISelectionFilter interface.
        /// This version of AllowElement checks to see if the element belongs  to the type provided when instantiating this object.
        /// </summary>
        public bool AllowElement(Element elem)
        {
            if (reference != null)
            {
                var element = (elem as RevitLinkInstance).GetLinkDocument().GetElement(reference.LinkedElementId);
                
                // Family matches compare names only, so any family in the linked document with the
                // same name passes.
                if (allowableFamily != null && unallowableElement != null)
                {
                    return element is FamilyInstance && (element as FamilyInstance).Symbol.Family.Name.Equals(allowableFamily.Name) && !element.Id.Equals(unallowableElement.Id);
                }
                else if (allowableFamily != null)
                {
                    return element is FamilyInstance && (element as FamilyInstance).Symbol.Family.Name.Equals(allowableFamily.Name);
                }
                else if (unallowableElement != null)
                {
                    // GetType().Equals needs the exact runtime type, so a subclass of
                    // allowableType is refused. The excluded id is compared with the id inside the
                    // linked document.
                    return element.GetType().Equals(allowableType) && !element.Id.Equals(unallowableElement.Id);
                }
                else
                {
                    return element.GetType().Equals(allowableType);
                }
            }
            else
            {
                // This path runs when AllowElement comes before any AllowReference: the hovered
                // element is stored for AllowReference to read and accepted without a test.
                this.element = elem;
                return true;
            }
            
        }
        /// <summary>
        /// Callback method used in the custom implementation of ISelectionFilter interface.
        /// This version of AllowReference checks the linked element behind the reference against the same conditions.
        /// </summary>
        public bool AllowReference(Reference reference, XYZ position)
        {

            // Because this path never stores a reference, later AllowElement calls keep replacing
            // the stored element, so each test reads the link instance hovered last.
            if (this.element != null)
            {
                // A host-model element kept by AllowElement has no linked element behind it.
                if (!(this.element is RevitLinkInstance))
                    return false;
                // For example, a reference whose LinkedElementId names a door in the stored link
                // is tested as that door, not as the link instance.
                var element = (this.element as RevitLinkInstance).GetLinkDocument().GetElement(reference.LinkedElementId);
                
                if (allowableFamily != null && unallowableElement != null)
                {
                    return element is FamilyInstance && (element as FamilyInstance).Symbol.Family.Name.Equals(allowableFamily.Name) && !element.Id.Equals(unallowableElement.Id);
                }
                else if (allowableFamily != null)
                {
                    return element is FamilyInstance && (element as FamilyInstance).Symbol.Family.Name.Equals(allowableFamily.Name);
                }
                else if (unallowableElement != null)
                {
                    return element.GetType().Equals(allowableType) && !element.Id.Equals(unallowableElement.Id);
                }
                else
                {
                    return element.GetType().Equals(allowableType);
                }
            }
            else
            {
                this.reference = reference;
                return true;
            }
        }
        #endregion

        #region 字段
        //The allowable type.
        private Type allowableType;
        //The allowable family.
        private Family allowableFamily;
        //The unallowable element.
        private Element unallowableElement;
        //Link
        private Element element;
        private Reference reference;
        #endregion
    }
}
