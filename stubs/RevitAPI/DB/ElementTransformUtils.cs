// Stand-in for Revit's ElementTransformUtils: copies, moves, rotates and mirrors elements by their location.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public static class ElementTransformUtils
    {
        /// <summary>A copy of the element (its parameters, type, level and host) moved by the translation.</summary>
        public static ICollection<ElementId> CopyElement(Document document, ElementId elementToCopy, XYZ translation)
        {
            var e = document.GetElement(elementToCopy);
            var x = new XElement("Element");
            e.Save(x);
            var copy = (Element)System.Activator.CreateInstance(e.GetType(), true);
            copy.doc = document;
            copy.Load(x);
            copy.uniqueId = null;
            document.Add(copy);
            if (copy.location != null) copy.location.Move(translation);
            return new List<ElementId> { copy.Id };
        }

        /// <summary>Copies elements into another document (or the same): a copy whose name its class already has there gets a number;
        /// the filters and patterns that a copied view refers to are the target's same-named ones, or are copied along.</summary>
        public static ICollection<ElementId> CopyElements(Document sourceDocument, ICollection<ElementId> elementsToCopy, Document destinationDocument, Transform transform, CopyPasteOptions options)
        {
            return elementsToCopy.Select(id => CopyInto(sourceDocument.GetElement(id), destinationDocument).Id).ToList();
        }

        public static ICollection<ElementId> CopyElements(View sourceView, ICollection<ElementId> elementsToCopy, View destinationView, Transform additionalTransform, CopyPasteOptions options)
        {
            return CopyElements(sourceView.Document, elementsToCopy, destinationView.Document, additionalTransform, options);
        }

        private static Element CopyInto(Element e, Document target)
        {
            var x = new XElement("Element");
            e.Save(x);
            var copy = (Element)System.Activator.CreateInstance(e.GetType(), true);
            copy.doc = target;
            copy.Load(x);
            copy.uniqueId = null;
            for (int n = 1; Named(target, e.GetType(), copy.name) != null; n++) copy.name = e.name + " " + n;
            if (copy is View v)
                v.MapReferences(id => { var r = e.doc.GetElement(id); return r == null ? id : (Named(target, r.GetType(), r.name) ?? CopyInto(r, target)).Id; });
            return target.Add(copy);
        }

        private static Element Named(Document document, System.Type type, string name)
        {
            return document.elements.Values.FirstOrDefault(e => e.GetType() == type && e.name == name);
        }

        public static void MoveElement(Document document, ElementId elementToMove, XYZ translation)
        {
            Locate(document, elementToMove).Move(translation);
        }

        public static void RotateElement(Document document, ElementId elementToRotate, Line axis, double angle)
        {
            Locate(document, elementToRotate).Rotate(axis, angle);
        }

        public static bool CanMirrorElement(Document document, ElementId elemId)
        {
            return document.GetElement(elemId) is FamilyInstance fi && fi.location is LocationPoint;
        }

        /// <summary>Mirrors point-placed family instances in place: the point is reflected, the facing follows the reflection and the hand turns over.</summary>
        public static IList<ElementId> MirrorElements(Document document, ICollection<ElementId> elementsToMirror, Plane plane, bool mirrorCopies)
        {
            if (mirrorCopies) throw new System.NotSupportedException("The stand-in mirrors elements in place only.");
            var reflect = Transform.CreateReflection(plane);
            foreach (var id in elementsToMirror)
            {
                var fi = (FamilyInstance)document.GetElement(id);
                var lp = (LocationPoint)fi.location;
                var facing = reflect.OfVector(fi.FacingOrientation);
                if (fi.facingFlipped) facing = -facing;
                lp.Point = reflect.OfPoint(lp.Point);
                var p = lp.Point;
                lp.Rotate(Line.CreateBound(p, p + XYZ.BasisZ), System.Math.Atan2(-facing.X, facing.Y) - lp.Rotation);
                fi.handFlipped = !fi.handFlipped;
            }
            return new List<ElementId>();
        }

        private static Location Locate(Document document, ElementId id)
        {
            var e = document.GetElement(id);
            if (e == null || e.location == null) throw new Autodesk.Revit.Exceptions.ArgumentException("The element cannot be moved.", "elementId");
            return e.location;
        }
    }
}
