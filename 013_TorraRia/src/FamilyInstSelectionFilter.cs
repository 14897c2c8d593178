using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB;

namespace TorraRia
{
    /// <summary>
    /// Limits interactive picking to family instances; the stored document is not consulted.
    /// </summary>
    public class FamilyInstSelectionFilter : ISelectionFilter
    {
        private readonly Document doc;

        public FamilyInstSelectionFilter(Document document)
        {
            doc = document;
        }

        #region ISelectionFilter Members

        /// <summary>
        /// Test which elements in the Revit UI are able to be selected
        /// </summary>
        /// <param name="elem"></param>
        /// <returns></returns>
        public bool AllowElement(Element elem)
        {
            if (elem is FamilyInstance)
                return true;
            return false;
        }

        /// <summary>
        /// Test which reference instance can be selected
        /// </summary>
        /// <param name="refer"></param>
        /// <param name="pos"></param>
        /// <returns></returns>
        public bool AllowReference(Reference refer, XYZ pos)
        {
            // Rejecting every reference limits picking to whole elements, never faces or edges.
            return false;
        }

        #endregion
    }
}
