// Stand-in for Revit's FamilySymbol: a type of a family; new instances copy its parameters.
using System.Collections.Generic;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class FamilySymbol : ElementType
    {
        internal int familyId = -1;
        internal bool active;
        /// <summary>The family's MEP connectors (model children <Connector origin direction [xAxis] shape radius width height systemType/>, family coordinates) and its part type.</summary>
        internal readonly List<XElement> connectorDefs = new List<XElement>();
        internal string partType;

        protected internal FamilySymbol() { }

        public Family Family { get { return doc == null ? null : doc.Lookup(familyId) as Family; } }
        public override string FamilyName { get { var f = Family; return f == null ? "" : f.Name; } }
        public bool IsActive { get { return active; } }

        public void Activate()
        {
            if (active) return;
            Touch();
            active = true;
        }

        internal override bool SameFamily(Element other) { return other is FamilySymbol s && s.familyId == familyId; }

        internal override IEnumerable<Parameter> ComputedParameters()
        {
            yield return Parameter.Computed(this, BuiltInParameter.ELEM_FAMILY_PARAM, "Family", StorageType.ElementId, new ElementId(familyId));
            yield return Parameter.Computed(this, BuiltInParameter.SYMBOL_FAMILY_NAME_PARAM, "Family Name", StorageType.String, FamilyName);
            yield return Parameter.Computed(this, BuiltInParameter.ALL_MODEL_FAMILY_NAME, "Family Name", StorageType.String, FamilyName);
            yield return Parameter.Computed(this, BuiltInParameter.SYMBOL_NAME_PARAM, "Type Name", StorageType.String, name);
            yield return Parameter.Computed(this, BuiltInParameter.ALL_MODEL_TYPE_NAME, "Type Name", StorageType.String, name);
        }

        internal override void Save(XElement x)
        {
            base.Save(x);
            x.SetAttributeValue("family", familyId);
            if (active) x.SetAttributeValue("active", "true");
            if (partType != null) x.SetAttributeValue("partType", partType);
            x.Add(connectorDefs);
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            familyId = (int?)x.Attribute("family") ?? -1;
            active = (bool?)x.Attribute("active") ?? false;
            partType = (string)x.Attribute("partType");
            connectorDefs.Clear();
            foreach (var c in x.Elements("Connector")) connectorDefs.Add(new XElement(c));
            if (categoryId == -1 && doc != null && doc.Lookup(familyId) is Family f) categoryId = f.categoryId;
        }
    }
}
