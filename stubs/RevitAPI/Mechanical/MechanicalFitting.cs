// Stand-in for Revit's Autodesk.Revit.DB.Mechanical.MechanicalFitting: the MEPModel of a duct fitting.
namespace Autodesk.Revit.DB.Mechanical
{
    public class MechanicalFitting : MEPModel
    {
        internal MechanicalFitting(FamilyInstance owner) : base(owner) { }
    }
}
