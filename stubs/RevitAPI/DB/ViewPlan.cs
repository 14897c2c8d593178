// Stand-in for Revit's ViewPlan, ViewFamilyType and SketchPlane: plan views on a level, with a horizontal sketch plane at its elevation.
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum ViewType { Undefined = 0, FloorPlan = 1, EngineeringPlan = 2, AreaPlan = 116, CeilingPlan = 3, Elevation = 4, Section = 117, Detail = 118, ThreeD = 119, Schedule = 5, DrawingSheet = 6, Internal = 214, Legend = 11 }
    public enum ViewFamily { Invalid = 0, FloorPlan = 109, CeilingPlan = 110, StructuralPlan = 115, ThreeDimensional = 102, Section = 113, Elevation = 114 }

    public class ViewPlan : View
    {
        protected ViewPlan() { }

        public static ViewPlan Create(Document document, ElementId viewFamilyTypeId, ElementId levelId)
        {
            var v = document.Add(new ViewPlan { name = "Plan " + levelId.IntegerValue });
            v.typeId = viewFamilyTypeId.IntegerValue;
            v.levelId = levelId.IntegerValue;
            return v;
        }
    }

    public class ViewFamilyType : ElementType
    {
        internal ViewFamily viewFamily = ViewFamily.FloorPlan;
        protected ViewFamilyType() { }
        public ViewFamily ViewFamily { get { return viewFamily; } }
        internal override void Load(System.Xml.Linq.XElement x) { base.Load(x); viewFamily = (ViewFamily)System.Enum.Parse(typeof(ViewFamily), (string)x.Attribute("viewFamily") ?? "FloorPlan"); }
        internal override void Save(System.Xml.Linq.XElement x) { base.Save(x); x.SetAttributeValue("viewFamily", viewFamily); }
    }

    public class SketchPlane : Element
    {
        internal Plane plane;
        internal SketchPlane() { }
        public Plane GetPlane() { return plane; }

        public static SketchPlane Create(Document document, Plane plane) { return document.Add(new SketchPlane { plane = plane }); }
    }

    public class ModelCurve : Element
    {
        protected ModelCurve() { }
        public Curve GeometryCurve { get { return (location as LocationCurve)?.Curve; } }
        public SketchPlane SketchPlane { get; internal set; }
    }
}
