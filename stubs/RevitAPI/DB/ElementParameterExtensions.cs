// Stand-in for Revit's indexed property Element.Parameter as Visual Basic calls it (elem.Parameter(x)); C# calls get_Parameter.

namespace Autodesk.Revit.DB
{
    public static class ElementParameterExtensions
    {
        public static Parameter Parameter(this Element element, BuiltInParameter parameterId) { return element.get_Parameter(parameterId); }
        public static Parameter Parameter(this Element element, Definition definition) { return element.get_Parameter(definition); }
        public static Parameter Parameter(this Element element, string name) { return element.LookupParameter(name); }
    }
}
