// Stand-in for Revit's ViewType and ModelCurve (a model line on a sketch plane).
namespace Autodesk.Revit.DB
{
    public enum ViewType { Undefined = 0, FloorPlan = 1, EngineeringPlan = 2, AreaPlan = 116, CeilingPlan = 3, Elevation = 4, Section = 117, Detail = 118, ThreeD = 119, Schedule = 5, DrawingSheet = 6, Internal = 214, Legend = 11 }

    public class ModelCurve : Element
    {
        internal ModelCurve() { }
        public Curve GeometryCurve { get { return (location as LocationCurve)?.Curve; } }
        public SketchPlane SketchPlane { get; internal set; }
    }
}
