/*
 * Collects the elements in a document whose geometry intersects a given element, leaving the given
 * element itself out of the result.
 */
using System.Collections.Generic;

using System.Collections.Generic;
using System.Windows.Forms;

using Autodesk.Revit;
using Autodesk.Revit.UI;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI.Events;
namespace Transitions
{
    public class DuctClashDetection
    {
        public void ExecuteElementCheck(Document document, Element element)
        {
            // The collector is built on the document rather than a view, so elements from the
            // whole model are considered.
            FilteredElementCollector filteredElementCollector = new FilteredElementCollector(document);
            // The false argument means the filter is not inverted: only elements that intersect
            // the given element pass.
            ElementIntersectsElementFilter elementIntersectsElementFilter = new ElementIntersectsElementFilter(element, false);
            filteredElementCollector.WherePasses(elementIntersectsElementFilter);
            List<ElementId> excludeIds = new List<ElementId>();
            excludeIds.Add(element.Id);
            // The checked element's own id is removed, so only other elements remain in the
            // collector.
            filteredElementCollector.Excluding(excludeIds);
            foreach (Element item in filteredElementCollector)
            {
            }
        }
    }
}
