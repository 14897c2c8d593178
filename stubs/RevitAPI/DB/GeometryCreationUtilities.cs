// Stand-in for Revit's GeometryCreationUtilities: extrusions of one closed polygonal loop, computed for real.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public static class GeometryCreationUtilities
    {
        public static Solid CreateExtrusionGeometry(IList<CurveLoop> profileLoops, XYZ extrusionDir, double extrusionDist)
        {
            var pts = profileLoops[0].Select(c => c.GetEndPoint(0)).ToList();
            return Solid.Extrude(pts, extrusionDir, extrusionDist);
        }
    }

    public enum BooleanOperationsType { Union, Difference, Intersect }

    // Stand-in for Revit's BooleanOperationsUtils: boolean operations of solids are a modelling kernel's work, not rebuilt here.
    public static class BooleanOperationsUtils
    {
        public static Solid ExecuteBooleanOperation(Solid solid0, Solid solid1, BooleanOperationsType booleanType)
        {
            throw new Autodesk.Revit.Exceptions.InvalidOperationException("Boolean operations of solids are not available in the stand-in.");
        }
    }

    // Stand-in for Revit's SolidSolidCutUtils: cuts between elements' solids are a modelling kernel's work, not rebuilt here.
    public static class SolidSolidCutUtils
    {
        public static void AddCutBetweenSolids(Document document, Element solidToBeCut, Element cuttingSolid)
        {
            throw new Autodesk.Revit.Exceptions.InvalidOperationException("Cuts between solids are not available in the stand-in.");
        }
    }
}
