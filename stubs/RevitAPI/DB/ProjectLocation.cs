// Stand-in for Revit's ProjectLocation and ProjectPosition: the project's survey position, here the internal origin with no rotation.
namespace Autodesk.Revit.DB
{
    public class ProjectLocation
    {
        internal ProjectLocation() { }
        public ProjectPosition GetProjectPosition(XYZ point) { return new ProjectPosition(0, 0, 0, 0); }
    }

    public class ProjectPosition
    {
        public ProjectPosition(double eastWest, double northSouth, double elevation, double angle) { EastWest = eastWest; NorthSouth = northSouth; Elevation = elevation; Angle = angle; }
        public double EastWest { get; set; }
        public double NorthSouth { get; set; }
        public double Elevation { get; set; }
        public double Angle { get; set; }
    }
}
