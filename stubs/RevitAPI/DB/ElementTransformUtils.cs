// Stand-in for Revit's ElementTransformUtils: copies (a copy is the element saved and loaded under a new id; connections only among the copied elements stay), moves, rotations and mirrors of element locations, computed for real.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public static class ElementTransformUtils
    {
        public static ICollection<ElementId> CopyElement(Document document, ElementId elementToCopy, XYZ translation)
        {
            return CopyElements(document, new List<ElementId> { elementToCopy }, translation);
        }

        public static ICollection<ElementId> CopyElements(Document document, ICollection<ElementId> elementsToCopy, XYZ translation)
        {
            var map = new Dictionary<int, Element>();
            foreach (var id in elementsToCopy)
            {
                var e = document.GetElement(id);
                var x = new XElement("Element");
                e.Save(x);
                var copy = (Element)System.Activator.CreateInstance(e.GetType(), true);
                copy.doc = document;
                copy.Load(x);
                copy.uniqueId = null;
                if (copy.location is LocationPoint lp) copy.location = new LocationPoint(copy, lp.Point, lp.frame);
                if (copy.location is LocationCurve lc) copy.location = new LocationCurve(copy, lc.Curve);
                document.Add(copy);
                map[e.id] = copy;
            }
            foreach (var copy in map.Values)
            {
                copy.connections.RemoveAll(c => !map.ContainsKey(c[1]));
                foreach (var c in copy.connections) c[1] = map[c[1]].id;
                if (copy.location != null) copy.location.Move(translation);
            }
            return map.Values.Select(c => c.Id).ToList();
        }

        public static void MoveElement(Document document, ElementId elementToMove, XYZ translation) { document.GetElement(elementToMove).location.Move(translation); }

        public static void MoveElements(Document document, ICollection<ElementId> elementsToMove, XYZ translation) { foreach (var id in elementsToMove) MoveElement(document, id, translation); }

        public static void RotateElement(Document document, ElementId elementToRotate, Line axis, double angle) { document.GetElement(elementToRotate).location.Rotate(axis, angle); }

        public static void RotateElements(Document document, ICollection<ElementId> elementsToRotate, Line axis, double angle) { foreach (var id in elementsToRotate) RotateElement(document, id, axis, angle); }

        public static bool CanMirrorElements(Document document, ICollection<ElementId> elemIds) { return elemIds.All(i => document.GetElement(i)?.location != null); }

        /// <summary>Mirrors the elements in place (mirrorCopies false) across the plane: location curves and points reflected, a point-placed instance's hand flipped.</summary>
        public static bool CanMirrorElement(Document document, ElementId elemId) { return CanMirrorElements(document, new List<ElementId> { elemId }); }

        public static IList<ElementId> MirrorElements(Document document, ICollection<ElementId> elementsToMirror, Plane plane, bool mirrorCopies)
        {
            var ids = mirrorCopies ? CopyElements(document, elementsToMirror, XYZ.Zero) : elementsToMirror;
            System.Func<XYZ, XYZ> reflect = p => p - plane.Normal * (2 * (p - plane.Origin).DotProduct(plane.Normal));
            foreach (var id in ids)
            {
                var e = document.GetElement(id);
                if (e.location is LocationCurve lc) lc.Curve = Line.CreateBound(reflect(lc.Curve.GetEndPoint(0)), reflect(lc.Curve.GetEndPoint(1)));
                else if (e.location is LocationPoint lp && e is Instance inst)
                {
                    XYZ x = reflect(lp.frame.BasisX) - reflect(XYZ.Zero), y = reflect(lp.frame.BasisY) - reflect(XYZ.Zero);
                    e.location = new LocationPoint(e, reflect(lp.Point), ModelXml.Frame(x.Negate(), y));
                    if (e is FamilyInstance fi) fi.handFlipped = !fi.handFlipped;
                    e.Touch();
                }
            }
            return mirrorCopies ? ids.ToList() : new List<ElementId>();
        }
    }
}
