// Stand-in for Revit's Instance: an element placed by a transform.
namespace Autodesk.Revit.DB
{
    public class Instance : Element
    {
        protected Instance() { }

        public Transform GetTransform()
        {
            var lp = location as LocationPoint;
            if (lp == null) return Transform.Identity;
            var t = new Transform(lp.frame);
            t.Origin = lp.Point;
            return t;
        }

        public Transform GetTotalTransform() { return GetTransform(); }
    }
}
