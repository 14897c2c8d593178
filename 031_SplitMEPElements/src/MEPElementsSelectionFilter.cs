/*
 * Limits interactive picking to MEP elements: ducts, pipes and cable trays are matched by type,
 * and a few accessory and fitting categories by their category name. Only whole elements are
 * accepted; picking by reference is always refused.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI.Selection;

namespace SplitMEPElements
{

    ///<summary>
    /// Use a ISelectionFilter interface to distinguish selection of the all mep elements 
    ///</summary> 
    public class MEPElementsSelectionFilter : ISelectionFilter
    {
        private Document doc;

        public MEPElementsSelectionFilter(Document document)
        {
            doc = document;
        }

        public bool AllowElement(Element elem)
        {
            if (elem is Duct)                                                 //Luftkanal
            {
                return true;
            }
            else if (elem is Pipe)                                            //Wasserrohr
            {
                return true;
            }
            else if (elem is CableTray)                                       //Kabelpritsche
            {
                return true;
            }
            else if (elem.Category.Name.ToString() == "Luftkanalzubehör" ||  //Zubehörteil Luftkanal
                     elem.Category.Name.ToString() == "Duct Accessories" ||
                     elem.Category.Name.ToString() == "Luftkanalformteile" ||//Luftkanal Formstück
                     elem.Category.Name.ToString() == "Pipe Fittings")       //Wasserrohr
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
