// Stand-in for Revit's Reference: a picked element (and the point on it), or an element of a linked model picked through its link instance.
namespace Autodesk.Revit.DB
{
    public class Reference
    {
        public Reference(Element element) : this(element.Id, null) { }

        /// <summary>Stand-in only: a pick of an element, at a point on it (null for a plain element pick).</summary>
        public Reference(ElementId elementId, XYZ globalPoint) { ElementId = elementId; GlobalPoint = globalPoint; }

        /// <summary>Stand-in only: a pick of element linkedElementId of the model that link instance elementId shows.</summary>
        public Reference(ElementId elementId, ElementId linkedElementId, XYZ globalPoint) : this(elementId, globalPoint) { LinkedElementId = linkedElementId; }

        public ElementId ElementId { get; private set; }
        public XYZ GlobalPoint { get; private set; }
        public ElementReferenceType ElementReferenceType { get; internal set; } = ElementReferenceType.REFERENCE_TYPE_NONE;

        /// <summary>The element picked inside a linked model (ElementId is then the link instance).</summary>
        public ElementId LinkedElementId { get; set; } = ElementId.InvalidElementId;

        /// <summary>"id" or "link id:0:RVTLINK:linked id" (the form Revit's stable representations take, without unique ids).</summary>
        public string ConvertToStableRepresentation(Document document) { return LinkedElementId == ElementId.InvalidElementId ? ElementId.ToString() : ElementId + ":0:RVTLINK:" + LinkedElementId; }

        public static Reference ParseFromStableRepresentation(Document document, string representation)
        {
            var parts = representation.Split(':');
            var id = new ElementId(int.Parse(parts[0]));
            return parts.Length >= 4 ? new Reference(id, new ElementId(int.Parse(parts[3])), null) : new Reference(id, null);
        }

        public override string ToString() { return GlobalPoint == null ? ElementId.ToString() : ElementId + "@" + GlobalPoint; }
    }
}
