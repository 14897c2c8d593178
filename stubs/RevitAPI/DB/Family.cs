// Stand-in for Revit's Family: its category and its symbols (types).
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class Family : Element
    {
        protected internal Family() { }

        internal FamilyPlacementType placement = FamilyPlacementType.OneLevelBased;

        public Category FamilyCategory { get { return Category; } }
        public FamilyPlacementType FamilyPlacementType { get { return placement; } }

        public ISet<ElementId> GetFamilySymbolIds()
        {
            return new HashSet<ElementId>(doc.elements.Values.OfType<FamilySymbol>().Where(s => s.familyId == id).Select(s => s.Id));
        }

        internal override void Save(XElement x)
        {
            base.Save(x);
            if (placement != FamilyPlacementType.OneLevelBased) x.SetAttributeValue("placement", placement);
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            placement = x.Attribute("placement") == null ? FamilyPlacementType.OneLevelBased : (FamilyPlacementType)System.Enum.Parse(typeof(FamilyPlacementType), (string)x.Attribute("placement"));
        }
    }
}
