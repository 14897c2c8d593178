// Stand-in for Revit's HostObject.
namespace Autodesk.Revit.DB
{
    public class HostObject : Element
    {
        protected HostObject() { }
    }
}
