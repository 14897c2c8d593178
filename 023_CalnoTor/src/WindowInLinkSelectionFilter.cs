/*
 * Picks windows inside linked models. AllowElement accepts only link instances and remembers the
 * last one it saw. AllowReference then looks up the picked element in that link's document.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;

namespace CalnoTor
{
    internal class WindowInLinkSelectionFilter : ISelectionFilter
    {
        private RevitLinkInstance m_currentInstance;

        public bool AllowElement(Element e)
        {
            m_currentInstance = e as RevitLinkInstance;
            return m_currentInstance != null;
        }
        public bool AllowReference(Reference refer, XYZ point)
        {

            // Nothing is allowed until a link instance has been accepted. A match must be a family
            // instance or a direct shape in the Windows category.
            if (m_currentInstance == null) return false;
            Document documentLink = m_currentInstance.GetLinkDocument();
            Element element = documentLink.GetElement(refer.LinkedElementId);
            return element != null && (element is FamilyInstance || element is DirectShape) && element.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Windows;
        }

    }
}
