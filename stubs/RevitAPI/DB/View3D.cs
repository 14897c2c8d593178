// Stand-in for Revit's View3D: a view looking down its direction (from above-front; plans look straight down).
namespace Autodesk.Revit.DB
{
    public class View3D : View
    {
        protected View3D() { }
        public override XYZ ViewDirection { get { return new XYZ(-1, 1, -1).Normalize(); } }
        /// <summary>Upwards on the screen: the model's Z axis made square to the view direction.</summary>
        public XYZ UpDirection { get { var z = XYZ.BasisZ; return (z - ViewDirection * z.DotProduct(ViewDirection)).Normalize(); } }
        public XYZ RightDirection { get { return UpDirection.CrossProduct(ViewDirection); } }
    }
}
