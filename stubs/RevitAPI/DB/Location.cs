// Stand-in for Revit's Location.
namespace Autodesk.Revit.DB
{
    public class Location
    {
        internal Element owner;

        public virtual bool Move(XYZ translation) { return false; }
        public virtual bool Rotate(Line axis, double angle) { return false; }
    }
}
