/*
 * A selection filter that accepts only mechanical equipment family instances that have an MEP
 * model with a connector manager, and it never accepts references.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;

namespace CalnoTor
{
    public class MechanicalEquipmentSelectionFilter : ISelectionFilter
    {
        Document doc = null;

        public MechanicalEquipmentSelectionFilter(Document document)
        {
            doc = document;
        }

        public bool AllowElement(Element elem)
        {
           // The null-conditional on MEPModel makes an instance without an MEP model fail the test
           // instead of throwing.
           if (elem is FamilyInstance fi && fi.MEPModel?.ConnectorManager != null && fi.Category.Id.IntegerValue == (int)BuiltInCategory.OST_MechanicalEquipment)
            {
                return true;
            }

            return false;
        }

        public bool AllowReference(Reference refer, XYZ pos)
        {
            return false;
        }
    }
}
