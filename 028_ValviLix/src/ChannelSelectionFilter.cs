/*
 * Restricts an interactive Revit pick to duct, pipe and cable tray runs and to elements in a fixed
 * set of fitting, accessory and equipment categories. AllowElement decides for whole elements,
 * while AllowReference turns down every reference-level pick such as a face or an edge.
 */
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Electrical;

namespace ValviLix
{
    public class ChannelSelectionFilter : ISelectionFilter
    {
        private Document Doc { get; }

        public ChannelSelectionFilter( Document document )
        {
            Doc = document;
        }

        public bool AllowElement( Element elem )
        {
            
            if( elem is Duct )
            {
                return true;
            }
            if( elem is Pipe )
            {
                return true;
            }
            if( elem is CableTray )
            {
                return true;
            }

            // Elements without a category are rejected; the class checks above return before
            // reaching this for curves.
            if( elem.Category == null )
            {
                return false;
            }
            // Categories are matched by integer id against BuiltInCategory values, plus one
            // category matched by its name text. For example, a pipe fitting's category id equals
            // (int)OST_PipeFitting and passes, while a wall matches nothing and falls through to
            // false.
            int categoryId = elem.Category.Id.IntegerValue;
            if( elem.Category.Name.ToString() == "Luftkanalformteile"
                || categoryId == (int)BuiltInCategory.OST_DuctAccessory
                || categoryId == (int)BuiltInCategory.OST_DuctFitting
                || categoryId == (int)BuiltInCategory.OST_MechanicalEquipment
                || categoryId == (int)BuiltInCategory.OST_PipeAccessory
                || categoryId == (int)BuiltInCategory.OST_PipeFitting
                || categoryId == (int)BuiltInCategory.OST_ElectricalEquipment
                || categoryId == (int)BuiltInCategory.OST_CableTrayFitting )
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
