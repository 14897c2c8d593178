// Stand-in for Revit's ViewType, ViewFamily, ViewFamilyType and ModelCurve.
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum ViewType { Undefined = 0, FloorPlan = 1, EngineeringPlan = 2, AreaPlan = 116, CeilingPlan = 3, Elevation = 4, Section = 117, Detail = 118, ThreeD = 119, Schedule = 5, DrawingSheet = 6, Internal = 214, Legend = 11 }
    public enum ViewFamily { Invalid = 0, FloorPlan = 109, CeilingPlan = 110, StructuralPlan = 115, ThreeDimensional = 102, Section = 113, Elevation = 114 }

    public class ViewFamilyType : ElementType
    {
        internal ViewFamily viewFamily = ViewFamily.FloorPlan;
        protected ViewFamilyType() { }
        public ViewFamily ViewFamily { get { return viewFamily; } }
        internal override void Load(System.Xml.Linq.XElement x) { base.Load(x); viewFamily = (ViewFamily)System.Enum.Parse(typeof(ViewFamily), (string)x.Attribute("viewFamily") ?? "FloorPlan"); }
        internal override void Save(System.Xml.Linq.XElement x) { base.Save(x); x.SetAttributeValue("viewFamily", viewFamily); }
    }

    public class ModelCurve : Element
    {
        internal ModelCurve() { }
        public Curve GeometryCurve { get { return (location as LocationCurve)?.Curve; } }
        public SketchPlane SketchPlane { get; internal set; }
    }
}
