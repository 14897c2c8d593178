// Stand-in for Revit's ViewFamilyType (a view type of a view family) and ViewPlan (a plan view of a level).
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public enum ViewFamily { Invalid, ThreeDimensional, FloorPlan, CeilingPlan, Elevation, Section, Drafting, Legend, Schedule, StructuralPlan, AreaPlan }

    public class ViewFamilyType : ElementType
    {
        internal ViewFamily viewFamily;

        protected ViewFamilyType() { }

        public ViewFamily ViewFamily { get { return viewFamily; } }

        internal override void Save(XElement x)
        {
            base.Save(x);
            x.SetAttributeValue("viewFamily", viewFamily);
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            viewFamily = x.Attribute("viewFamily") == null ? ViewFamily.Invalid : (ViewFamily)System.Enum.Parse(typeof(ViewFamily), (string)x.Attribute("viewFamily"));
        }
    }

    public class ViewPlan : View
    {
        protected ViewPlan() { }

        /// <summary>Towards the viewer, as Revit gives it for plans: up.</summary>
        public override XYZ ViewDirection { get { return XYZ.BasisZ; } }

        /// <summary>A plan view of the level, of the given view type.</summary>
        public static ViewPlan Create(Document document, ElementId viewFamilyTypeId, ElementId levelId)
        {
            if (!(document.GetElement(viewFamilyTypeId) is ViewFamilyType)) throw new Autodesk.Revit.Exceptions.ArgumentException("The view family type does not exist.", "viewFamilyTypeId");
            var level = document.GetElement(levelId) as Level;
            if (level == null) throw new Autodesk.Revit.Exceptions.ArgumentException("The level does not exist.", "levelId");
            return document.Add(new ViewPlan { typeId = viewFamilyTypeId.IntegerValue, levelId = levelId.IntegerValue, name = level.Name });
        }
    }
}
