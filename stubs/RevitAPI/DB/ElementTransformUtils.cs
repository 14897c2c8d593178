// Stand-in for Revit's ElementTransformUtils: copies, moves, rotates and mirrors elements by their location.
using System.Collections.Generic;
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
