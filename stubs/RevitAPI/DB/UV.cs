// Stand-in for Revit's UV: a 2-D point or vector on a surface, computed for real.
namespace Autodesk.Revit.DB
{
    public class UV
    {
        public UV() { }
        public UV(double u, double v) { U = u; V = v; }
        public double U { get; private set; }
        public double V { get; private set; }
        public static UV Zero { get { return new UV(0, 0); } }
        public double GetLength() { return System.Math.Sqrt(U * U + V * V); }
        public static UV operator -(UV a, UV b) { return new UV(a.U - b.U, a.V - b.V); }
        public static UV operator +(UV a, UV b) { return new UV(a.U + b.U, a.V + b.V); }
        public static UV operator *(double f, UV a) { return new UV(f * a.U, f * a.V); }
    }

    // Stand-in for Revit's BoundingBoxUV.
    public class BoundingBoxUV
    {
        public UV Min { get; set; } = new UV();
        public UV Max { get; set; } = new UV();
    }
}
