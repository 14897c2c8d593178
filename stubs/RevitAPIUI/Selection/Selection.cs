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

        /// <summary>The next pick that the filter takes; toMark: within a multiple pick, which ends at its finish mark.</summary>
        private Reference Next(ObjectType type, ISelectionFilter filter, string prompt, bool toMark = false)
        {
            System.Console.WriteLine("[Pick] " + (prompt ?? type.ToString()));
            while (Picks.Count > 0 && !(toMark && Picks.Peek().ElementId.IntegerValue == -1))
            {
                var r = Picks.Dequeue();
                var e = uidoc.Document.GetElement(r.ElementId);
                if (e == null) { System.Console.WriteLine("[Pick] no element " + r.ElementId + ": skipped"); continue; }
                if (filter != null && (!filter.AllowElement(e) || ((r.GlobalPoint != null || type == ObjectType.LinkedElement || r.LinkedElementId.IntegerValue != -1) && type != ObjectType.Element && !filter.AllowReference(r, r.GlobalPoint))))
                {
                    System.Console.WriteLine("[Pick] " + e + " refused by the selection filter");
                    continue;
                }
                if (type == ObjectType.PointOnElement && r.GlobalPoint == null) r = new Reference(r.ElementId, Centre(e));
                if (type == ObjectType.Element && r.GlobalPoint != null) r = new Reference(r.ElementId, null);
                System.Console.WriteLine("[Pick] -> " + e + (r.GlobalPoint == null ? "" : " at " + r.GlobalPoint));
                return r;
            }
            if (Picks.Count == 0) System.Console.WriteLine("[Pick] cancelled (no more picks)");
            throw new Autodesk.Revit.Exceptions.OperationCanceledException();
        }

        private static XYZ Centre(Element e)
        {
            var b = e.get_BoundingBox(null);
            return b == null ? XYZ.Zero : (b.Min + b.Max) / 2;
        }

        /// <summary>Several picks: the queued picks up to a finish mark (a pick of no element: the host's --pick finish or a free point) or the queue's end; picks the filter refuses are skipped; none queued cancels.</summary>
        public IList<Reference> PickObjects(ObjectType objectType, ISelectionFilter selectionFilter, string statusPrompt)
        {
            if (Picks.Count == 0) { System.Console.WriteLine("[Pick] cancelled (no more picks)"); throw new Autodesk.Revit.Exceptions.OperationCanceledException(); }
            var list = new List<Reference>();
            while (Picks.Count > 0 && Picks.Peek().ElementId.IntegerValue != -1)
            {
                try { list.Add(Next(objectType, selectionFilter, statusPrompt, true)); }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException) { break; }
            }
            if (Picks.Count > 0) { Picks.Dequeue(); System.Console.WriteLine("[Pick] finish"); }
            return list;
        }

        public IList<Reference> PickObjects(ObjectType objectType) { return PickObjects(objectType, null, null); }
        public IList<Reference> PickObjects(ObjectType objectType, string statusPrompt) { return PickObjects(objectType, null, statusPrompt); }
        public IList<Reference> PickObjects(ObjectType objectType, ISelectionFilter selectionFilter) { return PickObjects(objectType, selectionFilter, null); }

        /// <summary>The point of the next pick (a free point or a point on an element); none left cancels.</summary>
        public XYZ PickPoint(ObjectSnapTypes snapSettings, string statusPrompt)
        {
            System.Console.WriteLine("[Pick] " + statusPrompt);
            if (Picks.Count == 0 || Picks.Peek().GlobalPoint == null)
            {
                System.Console.WriteLine("[Pick] cancelled (no point)");
                throw new Autodesk.Revit.Exceptions.OperationCanceledException();
            }
            var p = Picks.Dequeue().GlobalPoint;
            System.Console.WriteLine("[Pick] -> " + p);
            return p;
        }

        private List<ElementId> selected = new List<ElementId>();

        /// <summary>The ids of the selected elements (set by SetElementIds or, in the host, by --select).</summary>
        public ICollection<ElementId> GetElementIds() { return selected.Where(i => uidoc.Document.GetElement(i) != null).ToList(); }
        public void SetElementIds(ICollection<ElementId> elementIds) { selected = new List<ElementId>(elementIds); }

        public XYZ PickPoint() { return PickPoint(null); }
        public XYZ PickPoint(string statusPrompt) { return PickPoint(ObjectSnapTypes.None, statusPrompt ?? "point"); }

        public Reference PickObject(ObjectType objectType) { return Next(objectType, null, null); }
        public Reference PickObject(ObjectType objectType, string statusPrompt) { return Next(objectType, null, statusPrompt); }
        public Reference PickObject(ObjectType objectType, ISelectionFilter selectionFilter) { return Next(objectType, selectionFilter, null); }
        public Reference PickObject(ObjectType objectType, ISelectionFilter selectionFilter, string statusPrompt) { return Next(objectType, selectionFilter, statusPrompt); }
    }
}
