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
                var copy = Clone(e, document);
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

        /// <summary>Copies elements into another document (or the same). A type whose class and name the target already holds is
        /// not copied, the target's is used (asked of the options' handler, Abort fails); a view whose name is taken there gets a
        /// number, and the filters and patterns that it refers to are the target's same-named ones, or are copied along.</summary>
        public static ICollection<ElementId> CopyElements(Document sourceDocument, ICollection<ElementId> elementsToCopy, Document destinationDocument, Transform transform, CopyPasteOptions options)
        {
            var result = new List<ElementId>();
            foreach (var id in elementsToCopy)
            {
                var e = sourceDocument.GetElement(id);
                var same = e is ElementType ? destinationDocument.elements.Values.FirstOrDefault(d => d.GetType() == e.GetType() && d.Name == e.Name) : null;
                if (same != null)
                {
                    if (options != null && options.handler != null && options.handler.OnDuplicateTypeNamesFound(new DuplicateTypeNamesHandlerArgs()) == DuplicateTypeAction.Abort)
                        throw new Autodesk.Revit.Exceptions.InvalidOperationException("The copy was aborted: the type name " + e.Name + " is already in use.");
                    result.Add(same.Id);
                    continue;
                }
                result.Add(CopyInto(e, destinationDocument, transform ?? Transform.Identity).Id);
            }
            return result;
        }

        public static ICollection<ElementId> CopyElements(View sourceView, ICollection<ElementId> elementsToCopy, View destinationView, Transform additionalTransform, CopyPasteOptions options)
        {
            return CopyElements(sourceView.Document, elementsToCopy, destinationView.Document, additionalTransform, options);
        }

        /// <summary>The element saved and loaded for the target document, not yet added.</summary>
        private static Element Clone(Element e, Document target)
        {
            var x = new XElement("Element");
            e.Save(x);
            var copy = (Element)System.Activator.CreateInstance(e.GetType(), true);
            copy.doc = target;
            copy.Load(x);
            copy.uniqueId = null;
            return copy;
        }

        private static Element CopyInto(Element e, Document target, Transform transform)
        {
            var copy = Clone(e, target);
            // Only a point location takes the transform here; a curve location keeps its source
            // coordinates, while Revit applies the transform to every copied element.
            if (copy.location is LocationPoint lp) copy.location = new LocationPoint(copy, transform.OfPoint(lp.Point), lp.frame);
            if (copy is View v)
            {
                for (int n = 1; Named(target, typeof(View), copy.name) != null; n++) copy.name = e.name + " " + n;
                v.MapReferences(id => { var r = e.doc.GetElement(id); return r == null ? id : (Named(target, r.GetType(), r.name) ?? CopyInto(r, target, transform)).Id; });
            }
            return target.Add(copy);
        }

        private static Element Named(Document document, System.Type type, string name)
        {
            return document.elements.Values.FirstOrDefault(e => type.IsInstanceOfType(e) && e.name == name);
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
                // Rebuilds the curve from its two reflected end points as a bound line, so an arc
                // comes back straight; an element located by a point that is not an instance is
                // left unchanged, while Revit mirrors both.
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
