// Stand-in for Revit's IntersectionResultArray and SetComparisonResult (results of Curve.Intersect).
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class IntersectionResultArray : List<IntersectionResult>
    {
        public int Size { get { return Count; } }
        public bool IsEmpty { get { return Count == 0; } }
    }

    public enum SetComparisonResult { Disjoint = 2, Overlap = 4, Subset = 8, Superset = 16, Equal = 64 }
}
