/*
 * Restricts picking to Pipe elements, and AllowReference accepts every reference.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI.Selection;

namespace CalnoTor
{
    class PipeSelectionFilter : ISelectionFilter
    {
        public bool AllowElement(Element e)
        {
            return e is Pipe;
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            return true;
        }
    }
}
