// Stand-in for Revit's SharedParameterElement (this stand-in keeps parameter definitions outside the model: none are found).
namespace Autodesk.Revit.DB
{
    public class SharedParameterElement : Element
    {
        protected SharedParameterElement() { }
    }
}
