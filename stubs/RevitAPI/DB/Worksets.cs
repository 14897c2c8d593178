// Stand-in for Revit's worksharing (WorksetKind, WorksetId, FilteredWorksetCollector, WorksharingUtils): models here
// are not workshared, so there are no user worksets and checking out hands the elements back as they are.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum WorksetKind { UserWorkset, FamilyWorkset, StandardWorkset, ViewWorkset, OtherWorkset }

    public class WorksetId
    {
        public WorksetId(int id) { IntegerValue = id; }
        public int IntegerValue { get; private set; }
    }

    public class FilteredWorksetCollector
    {
        public FilteredWorksetCollector(Document document) { }
        public FilteredWorksetCollector OfKind(WorksetKind worksetKind) { return this; }
        public ICollection<WorksetId> ToWorksetIds() { return new List<WorksetId>(); }
    }

    public static class WorksharingUtils
    {
        public static ICollection<WorksetId> CheckoutWorksets(Document document, ICollection<WorksetId> worksetsToCheckout) { return worksetsToCheckout.ToList(); }
        public static ICollection<ElementId> CheckoutElements(Document document, ICollection<ElementId> elementsToCheckout) { return elementsToCheckout.ToList(); }
    }
}
