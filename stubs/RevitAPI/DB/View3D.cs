// Stand-in for Revit's View3D and ViewPlan: views looking down their direction (3-D views from above-front, plans straight down).
namespace Autodesk.Revit.DB
{
    public class View3D : View
    {
        protected View3D() { }
        public override XYZ ViewDirection { get { return new XYZ(-1, 1, -1).Normalize(); } }
    }

    public class ViewPlan : View
    {
        protected ViewPlan() { }

        /// <summary>Towards the viewer, as Revit gives it for plans: up.</summary>
        public override XYZ ViewDirection { get { return XYZ.BasisZ; } }

        public static ViewPlan Create(Document document, ElementId viewFamilyTypeId, ElementId levelId)
        {
            var v = document.Add(new ViewPlan { name = "Plan " + levelId.IntegerValue });
            v.typeId = viewFamilyTypeId.IntegerValue;
            v.levelId = levelId.IntegerValue;
            return v;
        }
    }
}
