// Stand-in for Revit's ElementTransformUtils: moves an element's location.
namespace Autodesk.Revit.DB
{
    public static class ElementTransformUtils
    {
        public static void MoveElement(Document document, ElementId elementToMove, XYZ translation)
        {
            var e = document.GetElement(elementToMove);
            if (e == null) throw new Autodesk.Revit.Exceptions.ArgumentException("The element does not exist.", "elementToMove");
            if (e.Location == null || !e.Location.Move(translation)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The element cannot be moved.");
        }
    }
}
