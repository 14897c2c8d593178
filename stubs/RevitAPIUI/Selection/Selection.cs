// Stand-in for Revit's Selection: picks come from the queue Picks that the host (or a test) fills; an empty queue cancels the pick like the user's Esc.
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI.Selection
{
    public class Selection
    {
        private readonly UIDocument uidoc;

        internal Selection(UIDocument uidoc) { this.uidoc = uidoc; }

        /// <summary>Stand-in only: the user's next picks (element id, with the picked point for a point pick).</summary>
        public Queue<Reference> Picks { get; } = new Queue<Reference>();

        private Reference Next(ObjectType type, ISelectionFilter filter, string prompt)
        {
            System.Console.WriteLine("[Pick] " + (prompt ?? type.ToString()));
            while (Picks.Count > 0)
            {
                var r = Picks.Dequeue();
                var e = uidoc.Document.GetElement(r.ElementId);
                if (e == null) { System.Console.WriteLine("[Pick] no element " + r.ElementId + ": skipped"); continue; }
                if (filter != null && (!filter.AllowElement(e) || (r.GlobalPoint != null && type != ObjectType.Element && !filter.AllowReference(r, r.GlobalPoint))))
                {
                    System.Console.WriteLine("[Pick] " + e + " refused by the selection filter");
                    continue;
                }
                if (type == ObjectType.PointOnElement && r.GlobalPoint == null) r = new Reference(r.ElementId, Centre(e));
                if (type == ObjectType.Element && r.GlobalPoint != null) r = new Reference(r.ElementId, null);
                System.Console.WriteLine("[Pick] -> " + e + (r.GlobalPoint == null ? "" : " at " + r.GlobalPoint));
                return r;
            }
            System.Console.WriteLine("[Pick] cancelled (no more picks)");
            throw new Autodesk.Revit.Exceptions.OperationCanceledException();
        }

        private static XYZ Centre(Element e)
        {
            var b = e.get_BoundingBox(null);
            return b == null ? XYZ.Zero : (b.Min + b.Max) / 2;
        }

        private List<ElementId> selected = new List<ElementId>();

        public ICollection<ElementId> GetElementIds() { return selected.Where(i => uidoc.Document.GetElement(i) != null).ToList(); }

        public void SetElementIds(ICollection<ElementId> elementIds)
        {
            selected = elementIds.ToList();
            System.Console.WriteLine("[Selection] " + string.Join(", ", selected));
        }

        public Reference PickObject(ObjectType objectType) { return Next(objectType, null, null); }
        public Reference PickObject(ObjectType objectType, string statusPrompt) { return Next(objectType, null, statusPrompt); }
        public Reference PickObject(ObjectType objectType, ISelectionFilter selectionFilter) { return Next(objectType, selectionFilter, null); }
        public Reference PickObject(ObjectType objectType, ISelectionFilter selectionFilter, string statusPrompt) { return Next(objectType, selectionFilter, statusPrompt); }

        /// <summary>Several picks: every queued pick that the filter allows, until the queue is empty (the user's Finish); none cancels.</summary>
        public IList<Reference> PickObjects(ObjectType objectType, ISelectionFilter selectionFilter, string statusPrompt)
        {
            var picked = new List<Reference> { Next(objectType, selectionFilter, statusPrompt) };
            while (Picks.Count > 0)
            {
                try { picked.Add(Next(objectType, selectionFilter, statusPrompt)); }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException) { break; }
            }
            return picked;
        }
    }
}
