// Stand-in for Revit's GeometryInstance: symbol geometry placed by a transform.
namespace Autodesk.Revit.DB
{
    public class GeometryInstance : GeometryObject
    {
        internal GeometryInstance(Transform transform, GeometryElement symbolGeometry) { Transform = transform; SymbolGeometry = symbolGeometry; }

        public Transform Transform { get; private set; }
        public GeometryElement SymbolGeometry { get; private set; }
        public GeometryElement GetSymbolGeometry() { return SymbolGeometry; }
        public GeometryElement GetInstanceGeometry() { return SymbolGeometry.GetTransformed(Transform); }
        internal override GeometryObject Transformed(Transform t) { return new GeometryInstance(t.Multiply(Transform), SymbolGeometry); }
    }
}
