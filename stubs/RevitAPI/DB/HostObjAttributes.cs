// Stand-in for Revit's HostObjAttributes: a host type with a compound structure.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class HostObjAttributes : ElementType
    {
        internal CompoundStructure structure;

        protected HostObjAttributes() { }

        public CompoundStructure GetCompoundStructure() { return structure == null ? null : structure.Copy(); }

        public void SetCompoundStructure(CompoundStructure structure)
        {
            Touch();
            this.structure = structure.Copy();
        }

        internal override void Save(XElement x)
        {
            base.Save(x);
            if (structure != null) x.Add(structure.Save());
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            var s = x.Element("CompoundStructure");
            structure = s == null ? null : CompoundStructure.Load(s);
            if (structure == null && x.Attribute("width") != null)
                structure = CompoundStructure.CreateSimpleCompoundStructure(new List<CompoundStructureLayer> { new CompoundStructureLayer(ModelXml.Num((string)x.Attribute("width")), MaterialFunctionAssignment.Structure, ElementId.InvalidElementId) });
        }
    }
}
