// Stand-in for Revit's Reference: a picked element (and the point on it).
namespace Autodesk.Revit.DB
{
    public class Reference
    {
        public Reference(Element element) : this(element.Id, null) { }

        /// <summary>Stand-in only: a pick of an element, at a point on it (null for a plain element pick).</summary>
        public Reference(ElementId elementId, XYZ globalPoint) { ElementId = elementId; GlobalPoint = globalPoint; }

        public ElementId ElementId { get; private set; }
        public XYZ GlobalPoint { get; private set; }

        /// <summary>The element picked inside a linked model (ElementId is then the link instance).</summary>
        public ElementId LinkedElementId { get; set; } = ElementId.InvalidElementId;

        public override string ToString() { return GlobalPoint == null ? ElementId.ToString() : ElementId + "@" + GlobalPoint; }
    }
}
