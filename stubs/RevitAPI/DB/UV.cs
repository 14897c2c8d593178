// Stand-in for Revit's UV: a 2-D point on a face.
namespace Autodesk.Revit.DB
{
    public class UV
    {
        public UV(double u, double v) { U = u; V = v; }
        public double U { get; }
        public double V { get; }
        public static UV Zero { get { return new UV(0, 0); } }
    }
}
