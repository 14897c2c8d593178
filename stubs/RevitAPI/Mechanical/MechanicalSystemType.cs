// Stand-in for Revit's MechanicalSystemType.
namespace Autodesk.Revit.DB.Mechanical
{
    public class MechanicalSystemType : MEPSystemType
    {
        protected MechanicalSystemType() { }
    }
}
