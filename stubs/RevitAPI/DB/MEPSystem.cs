// Stand-in for Revit's MEPSystem and MEPSystemType: a system (an element the runs name by its id) and its type.
namespace Autodesk.Revit.DB
{
    public class MEPSystem : Element
    {
        protected MEPSystem() { }
    }

    public class MEPSystemType : ElementType
    {
        protected MEPSystemType() { }
    }
}
