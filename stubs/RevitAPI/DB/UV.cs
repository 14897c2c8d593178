// Stand-in for Revit's UV: a 2-D point or vector on a surface, computed for real.
namespace Autodesk.Revit.DB
{
    public class UV
    {
        public UV() { }
        public UV(double u, double v) { U = u; V = v; }
        public double U { get; private set; }
        public double V { get; private set; }
    }

    // Stand-in for Revit's BoundingBoxUV.
    public class BoundingBoxUV
    {
        public UV Min { get; set; } = new UV();
        public UV Max { get; set; } = new UV();
    }
}
