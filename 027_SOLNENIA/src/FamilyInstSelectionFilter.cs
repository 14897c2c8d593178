/*
 * Selection filters passed to Revit's picking calls limit what the user can pick. AllowElement
 * decides which elements qualify. AllowReference returns false in the filters for whole-element
 * picks and true in the wall, MEP curve and pipe filters. WindowInLinkSelectionFilter is the only
 * one with state: AllowElement remembers the link instance under the cursor, and AllowReference
 * then looks up the linked element through that instance's document.
 */
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;

namespace SOLNENIA
{
    public class FamilyInstSelectionFilter : ISelectionFilter
    {
        Document doc;
        public FamilyInstSelectionFilter(Document document)
        {
            this.doc=document;
        }
        public bool AllowElement(Element elem)
        {
            if(elem is FamilyInstance)
            {
                return true;
            }
            return false;
        }

        public bool AllowReference(Reference refer, XYZ pos)
        {
            // Because every reference is rejected, whole-element picking is the only way this
            // filter lets anything through.
            return false;
        }
    }

    class WallSelectionFilter : ISelectionFilter
    {
        public bool AllowElement(Element e)
        {
            return e is Wall;
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            // Accepting every reference lets face, edge or point picks through without further
            // checks.
            return true;
        }
    }
    class MEPCurveSelectionFilter : ISelectionFilter
    {
        public bool AllowElement(Element e)
        {
            // MEPCurve is the common base of pipes, ducts, cable trays and conduits, so any of
            // them passes.
            return e is MEPCurve;
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            return true;
        }
    }

    class PipeSelectionFilter : ISelectionFilter
    {
        public bool AllowElement(Element e)
        {
            return e is Autodesk.Revit.DB.Plumbing.Pipe;
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            return true;
        }
    }
    public class MechanicalEquipmentSelectionFilter: ISelectionFilter
    {
        Document doc;
        public MechanicalEquipmentSelectionFilter(Document document)
        {
            this.doc = document;
        }
        public bool AllowElement(Element elem)
        {
             FamilyInstance familyInst=elem as FamilyInstance;
             // Short-circuit evaluation checks MEPModel and ConnectorManager for null before the
             // category comparison. Instances without connectors are refused even in the
             // mechanical equipment category.
             if (familyInst != null && familyInst.MEPModel != null && familyInst.MEPModel.ConnectorManager != null && familyInst.Category.Id.IntegerValue== (int)BuiltInCategory.OST_MechanicalEquipment)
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
    public class WindowSelectionFilter : ISelectionFilter
    {
        public bool AllowElement(Element elem)
        {
            // Only window instances in the host model pass; an element inside a link arrives as a
            // RevitLinkInstance, not a FamilyInstance.
            if (elem is FamilyInstance && elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Windows)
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
    class WindowInLinkSelectionFilter:ISelectionFilter
    {
        /// <summary>
        /// The field carries state from AllowElement to the following AllowReference call.
        /// </summary>
        RevitLinkInstance m_currentInstance;

        public bool AllowElement(Element e)
        {
            // Every element check overwrites the field, so a non-link element resets it to null
            // and AllowReference then rejects.
            m_currentInstance = e as RevitLinkInstance;
            return m_currentInstance != null;
        }
        public bool AllowReference(Reference refer, XYZ point)
        {
            if (null == m_currentInstance)
                return false;
            // LinkedElementId is only meaningful in the link's own document, which is why the
            // lookup goes through GetLinkDocument.
            Element elem = m_currentInstance.GetLinkDocument().GetElement(refer.LinkedElementId);
            // Both family instances and DirectShapes count, provided their category is Windows.
            return elem!=null&&(elem is FamilyInstance||elem is DirectShape) && elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Windows;
        }

    }
}
