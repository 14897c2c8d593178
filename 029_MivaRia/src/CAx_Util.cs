using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace MivaRia
{
    /// <summary>
    /// The wall/ceiling and level helpers that the opening commands call on CAx_Util; the rest of
    /// CAx_Util is 027's (SOLNENIA.CAx_Util).
    /// </summary>
    public static class CAx_Util
    {
        /// <summary>
        /// The picked wall, floor or ceiling and the transform into the host model: for an element
        /// of a linked model the link instance's transform, otherwise the identity.
        /// </summary>
        public static void GetWallOrCeilingElement(UIDocument uidoc, Reference reference, out Transform transform, out Element element)
        {
            Document doc = uidoc.Document;
            transform = Transform.Identity;
            element = doc.GetElement(reference);
            RevitLinkInstance link = element as RevitLinkInstance;
            if (link != null && reference.LinkedElementId != ElementId.InvalidElementId)
            {
                transform = link.GetTotalTransform();
                element = link.GetLinkDocument().GetElement(reference.LinkedElementId);
            }
        }

        /// <summary>
        /// A frame at origin with its x axis along direction (horizontal y, z up).
        /// </summary>
        public static Transform GetCoordinateTransform(XYZ origin, XYZ direction)
        {
            Transform t = Transform.Identity;
            t.Origin = origin;
            t.BasisX = direction.Normalize();
            t.BasisZ = XYZ.BasisZ;
            t.BasisY = XYZ.BasisZ.CrossProduct(t.BasisX);
            return t;
        }

        /// <summary>
        /// The level of the picked (possibly linked) element; for a linked one the host model's
        /// level of the same name.
        /// </summary>
        public static Level GetLevel(UIDocument uidoc, Reference reference)
        {
            GetWallOrCeilingElement(uidoc, reference, out Transform t, out Element element);
            Level level = element.Document.GetElement(element.LevelId) as Level;
            if (level == null || element.Document == uidoc.Document)
                return level;
            foreach (Level l in new FilteredElementCollector(uidoc.Document).OfClass(typeof(Level)))
                if (l.Name == level.Name)
                    return l;
            return null;
        }

        /// <summary>
        /// Whether the parameter, if there is one, belongs to the set (027's test, by id).
        /// </summary>
        public static bool ContainedInCollection(Parameter p, ParameterSet set)
        {
            return p != null && SOLNENIA.CAx_Util.ContainedInCollection(p, set);
        }
    }
}
