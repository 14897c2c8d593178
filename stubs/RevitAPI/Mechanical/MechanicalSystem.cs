// Stand-in for Revit's Autodesk.Revit.DB.Mechanical.MechanicalSystem: a duct system.
namespace Autodesk.Revit.DB.Mechanical
{
    public class MechanicalSystem : MEPSystem
    {
        protected MechanicalSystem() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_DuctSystem; } }

        /// <summary>
        /// Gives Elements here; in Revit it gives the system's ducts and fittings.
        /// </summary>
        public ElementSet DuctNetwork { get { return Elements; } }
    }
}
