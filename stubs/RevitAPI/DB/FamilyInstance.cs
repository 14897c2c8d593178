// Stand-in for Revit's FamilyInstance: a placed family symbol, optionally hosted, with hand/facing flips.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB.Structure;

namespace Autodesk.Revit.DB
{
    public class FamilyInstance : Instance
    {
        internal bool handFlipped, facingFlipped;
        internal StructuralType structuralType;

        protected internal FamilyInstance() { }

        public FamilySymbol Symbol
        {
            get { return doc == null ? null : doc.Lookup(typeId) as FamilySymbol; }
            set { ChangeTypeId(value.Id); }
        }

        public Element Host { get { return doc == null ? null : doc.Lookup(hostId); } }
        public bool HandFlipped { get { return handFlipped; } }
        public bool FacingFlipped { get { return facingFlipped; } }

        public StructuralType StructuralType { get { return structuralType; } }

        /// <summary>The instance's X axis (turned by its rotation), reversed when hand-flipped.</summary>
        public XYZ HandOrientation { get { var v = GetTransform().BasisX; return handFlipped ? v.Negate() : v; } }
        /// <summary>The instance's Y axis (turned by its rotation), reversed when facing-flipped.</summary>
        public XYZ FacingOrientation { get { var v = GetTransform().BasisY; return facingFlipped ? v.Negate() : v; } }

        /// <summary>Where the instance lies along its host's location curve (raw curve parameter).</summary>
        public double HostParameter
        {
            get
            {
                var lc = Host == null ? null : Host.Location as LocationCurve;
                var lp = location as LocationPoint;
                return lc == null || lp == null ? 0 : lc.Curve.Project(lp.Point).Parameter;
            }
        }

        /// <summary>The MEP side of the instance when its symbol defines connectors (a fitting when it is of a fitting category).</summary>
        public MEPModel MEPModel
        {
            get
            {
                var s = Symbol;
                if (s == null || s.connectorDefs.Count == 0) return null;
                bool fitting = categoryId == (int)BuiltInCategory.OST_PipeFitting || categoryId == (int)BuiltInCategory.OST_DuctFitting || categoryId == (int)BuiltInCategory.OST_CableTrayFitting;
                return fitting ? new MechanicalFitting(this) : new MEPModel(this);
            }
        }

        /// <summary>A type of another family brings that family's instance parameters (those its other instances carry; unset here) in place of the old family's; built-in and project parameters stay.</summary>
        internal override void TypeChanged(int oldTypeId)
        {
            var s = Symbol;
            if (s == null || !(doc.Lookup(oldTypeId) is FamilySymbol old) || old.familyId == s.familyId) return;
            var own = doc.elements.Values.OfType<FamilyInstance>().Where(i => i != this && i.Symbol != null && i.Symbol.familyId == s.familyId)
                .SelectMany(i => i.parameters).Where(p => p.BuiltIn == BuiltInParameter.INVALID).ToList();
            parameters.RemoveAll(p => p.BuiltIn == BuiltInParameter.INVALID && !doc.ParameterBindings.Contains(p.Definition) && own.All(o => o.Definition.Name != p.Definition.Name));
            foreach (var o in own.Where(o => parameters.All(p => p.Definition.Name != o.Definition.Name)))
                parameters.Add(new Parameter(this, o.definition, o.storage, null) { guid = o.guid });
        }

        /// <summary>
        /// This stub flips any instance and always returns true; in Revit, a flip is only allowed
        /// where the instance's CanFlipHand (or CanFlipFacing, for flipFacing) is true, since it
        /// depends on the family.
        /// </summary>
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
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            handFlipped = (bool?)x.Attribute("handFlipped") ?? false;
            facingFlipped = (bool?)x.Attribute("facingFlipped") ?? false;
            structuralType = x.Attribute("structuralType") == null ? StructuralType.NonStructural : (StructuralType)System.Enum.Parse(typeof(StructuralType), (string)x.Attribute("structuralType"));
        }
    }
}
