// Stand-in for Revit's FamilyInstance: a placed family symbol, optionally hosted, with hand/facing flips.
using System.Collections.Generic;
using System.Xml.Linq;
using Autodesk.Revit.DB.Structure;

namespace Autodesk.Revit.DB
{
    public class FamilyInstance : Instance
    {
        internal bool handFlipped, facingFlipped;
        internal StructuralType structuralType;
        internal readonly List<XYZ> connectorOrigins = new List<XYZ>();

        protected internal FamilyInstance() { }

        public FamilySymbol Symbol
        {
            get { return doc == null ? null : doc.Lookup(typeId) as FamilySymbol; }
            set { ChangeTypeId(value.Id); }
        }

        public Element Host { get { return doc == null ? null : doc.Lookup(hostId); } }
        /// <summary>Its connectors: a duct fitting's is a MechanicalFitting; null for a family without connectors.</summary>
        public MEPModel MEPModel
        {
            get
            {
                if (connectorOrigins.Count == 0) return null;
                return categoryId == (int)BuiltInCategory.OST_DuctFitting ? new Autodesk.Revit.DB.Mechanical.MechanicalFitting(this) : new MEPModel(this);
            }
        }

        public bool HandFlipped { get { return handFlipped; } }
        public bool FacingFlipped { get { return facingFlipped; } }

        public bool flipHand() { Touch(); handFlipped = !handFlipped; return true; }
        public bool flipFacing() { Touch(); facingFlipped = !facingFlipped; return true; }

        internal override IEnumerable<Parameter> ComputedParameters()
        {
            foreach (var p in base.ComputedParameters()) yield return p;
            var s = Symbol;
            if (s != null)
            {
                yield return Parameter.Computed(this, BuiltInParameter.ELEM_FAMILY_PARAM, "Family", StorageType.ElementId, new ElementId(s.familyId));
                yield return Parameter.Computed(this, BuiltInParameter.ELEM_FAMILY_AND_TYPE_PARAM, "Family and Type", StorageType.ElementId, s.Id);
            }
        }

        public override GeometryElement get_Geometry(Options options)
        {
            var s = Symbol;
            if (s == null || s.geometry.Count == 0) return base.get_Geometry(options);
            var list = new List<GeometryObject> { new GeometryInstance(GetTransform(), new GeometryElement(s.geometry)) };
            list.AddRange(geometry);
            return new GeometryElement(list);
        }

        internal override void Save(XElement x)
        {
            base.Save(x);
            if (handFlipped) x.SetAttributeValue("handFlipped", "true");
            if (facingFlipped) x.SetAttributeValue("facingFlipped", "true");
            if (structuralType != StructuralType.NonStructural) x.SetAttributeValue("structuralType", structuralType);
            foreach (var p in connectorOrigins) x.Add(new XElement("Connector", new XAttribute("origin", ModelXml.Xyz(p))));
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            handFlipped = (bool?)x.Attribute("handFlipped") ?? false;
            facingFlipped = (bool?)x.Attribute("facingFlipped") ?? false;
            connectorOrigins.Clear();
            foreach (var c in x.Elements("Connector")) connectorOrigins.Add(ModelXml.ParseXyz((string)c.Attribute("origin")));
            structuralType = x.Attribute("structuralType") == null ? StructuralType.NonStructural : (StructuralType)System.Enum.Parse(typeof(StructuralType), (string)x.Attribute("structuralType"));
        }
    }
}
