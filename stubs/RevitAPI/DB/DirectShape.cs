// Stand-in for Revit's DirectShape and SketchPlane: elements with free geometry, and a plane to sketch on.
namespace Autodesk.Revit.DB
{
    public class DirectShape : Element
    {
        protected DirectShape() { }
    }

    public class SketchPlane : Element
    {
        internal SketchPlane() { }

        public Plane GetPlane() { return plane; }
        internal Plane plane;

        public static SketchPlane Create(Document document, Plane plane) { return document.Add(new SketchPlane { plane = plane, name = "Sketch Plane" }); }
    }
}
