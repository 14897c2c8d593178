// Stand-in for Revit's failure handling (FailuresAccessor, FailureMessageAccessor, FailureDefinitionId, BuiltInFailures): the warnings a commit raises.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum FailureProcessingResult { Continue, ProceedWithRollBack, ProceedWithCommit, WaitForUserInput }

    public class FailureDefinitionId
    {
        public FailureDefinitionId(Guid guid) { Guid = guid; }
        public Guid Guid { get; private set; }
        public override bool Equals(object obj) { return obj is FailureDefinitionId f && f.Guid == Guid; }
        public override int GetHashCode() { return Guid.GetHashCode(); }
        public static bool operator ==(FailureDefinitionId a, FailureDefinitionId b) { return ReferenceEquals(a, null) ? ReferenceEquals(b, null) : a.Equals(b); }
        public static bool operator !=(FailureDefinitionId a, FailureDefinitionId b) { return !(a == b); }
    }

    public static class BuiltInFailures
    {
        public static class InaccurateFailures
        {
            public static FailureDefinitionId InaccurateSketchLine { get; } = new FailureDefinitionId(new Guid("2b8d0dc5-0000-4000-8000-000000000001"));
            public static FailureDefinitionId InaccurateLine { get; } = new FailureDefinitionId(new Guid("2b8d0dc5-0000-4000-8000-000000000002"));
        }

        public static class ConnectorFailures
        {
            public static FailureDefinitionId ElementsNeedToBeDisconnected { get; } = new FailureDefinitionId(new Guid("2b8d0dc5-0000-4000-8000-000000000004"));
        }

        public static class OverlapFailures
        {
            /// <summary>Identical instances in the same place.</summary>
            public static FailureDefinitionId DuplicateInstances { get; } = new FailureDefinitionId(new Guid("6c3a7a4e-8b1f-4d55-9b8e-0d1c2f3a4b5c"));
        }
    }

    public class FailureMessageAccessor
    {
        private readonly FailureDefinitionId id;
        private readonly ICollection<ElementId> failing;

        internal FailureMessageAccessor(FailureDefinitionId id, ICollection<ElementId> failing) { this.id = id; this.failing = failing; }

        public FailureDefinitionId GetFailureDefinitionId() { return id; }
        public ICollection<ElementId> GetFailingElementIds() { return failing; }
    }

    public class FailuresAccessor
    {
        private readonly List<FailureMessageAccessor> messages;

        internal FailuresAccessor(List<FailureMessageAccessor> messages) { this.messages = messages; }

        public IList<FailureMessageAccessor> GetFailureMessages() { return messages.ToList(); }
        public void DeleteWarning(FailureMessageAccessor failure) { messages.Remove(failure); }

        /// <summary>Stand-in only: the duplicate-instance warnings of a commit: each added family instance of the same type at
        /// the same point and rotation as an older one gives (older, added).</summary>
        internal static List<FailureMessageAccessor> Duplicates(Document doc, IEnumerable<int> added)
        {
            var list = new List<FailureMessageAccessor>();
            var all = doc.elements.Values.OfType<FamilyInstance>().ToList();
            foreach (int i in added)
            {
                var fi = doc.Lookup(i) as FamilyInstance;
                var lp = fi == null ? null : fi.Location as LocationPoint;
                if (lp == null) continue;
                var twin = all.FirstOrDefault(o => o.id < i && o.typeId == fi.typeId && o.Location is LocationPoint q
                    && q.Point.IsAlmostEqualTo(lp.Point) && Math.Abs(q.Rotation - lp.Rotation) < 1e-9);
                if (twin != null)
                    list.Add(new FailureMessageAccessor(BuiltInFailures.OverlapFailures.DuplicateInstances, new List<ElementId> { twin.Id, fi.Id }));
            }
            return list;
        }
    }
}
