/*
 * Lets the user pick only MEP curves, such as pipes or ducts, and accepts any reference on them.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;

namespace CalnoTor
{
    class MEPCurveSelectionFilter : ISelectionFilter
    {
        public bool AllowElement(Element e)
        {
            return e is MEPCurve;
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            return true;
        }
    }
}
