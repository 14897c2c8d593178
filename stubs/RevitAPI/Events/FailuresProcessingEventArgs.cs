// Stand-in for Revit's failure processing (FailuresProcessingEventArgs, FailuresAccessor, FailureMessageAccessor, FailureDefinitionId, BuiltInFailures): this model raises no failures, so the handlers see none.
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.DB.Events
{
    public class FailuresProcessingEventArgs : RevitAPIEventArgs
    {
        private readonly FailuresAccessor accessor;
        internal FailuresProcessingEventArgs(FailuresAccessor accessor) { this.accessor = accessor; }
        internal FailureProcessingResult Result { get; private set; } = FailureProcessingResult.Continue;
        public FailuresAccessor GetFailuresAccessor() { return accessor; }
        public void SetProcessingResult(FailureProcessingResult result) { Result = result; }
    }
}

namespace Autodesk.Revit.DB
{
    public enum FailureProcessingResult { Continue, ProceedWithRollBack, ProceedWithCommit, WaitForUserInput }

    public class FailuresAccessor
    {
        internal readonly List<FailureMessageAccessor> messages = new List<FailureMessageAccessor>();
        public IList<FailureMessageAccessor> GetFailureMessages() { return messages; }
        public void DeleteWarning(FailureMessageAccessor failure) { messages.Remove(failure); }
    }

    public class FailureMessageAccessor
    {
        internal FailureDefinitionId id;
        internal List<ElementId> failing = new List<ElementId>();
        public FailureDefinitionId GetFailureDefinitionId() { return id; }
        public ICollection<ElementId> GetFailingElementIds() { return failing; }
    }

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

        public static class OverlapFailures
        {
            public static FailureDefinitionId DuplicateInstances { get; } = new FailureDefinitionId(new Guid("2b8d0dc5-0000-4000-8000-000000000003"));
        }

        public static class ConnectorFailures
        {
            public static FailureDefinitionId ElementsNeedToBeDisconnected { get; } = new FailureDefinitionId(new Guid("2b8d0dc5-0000-4000-8000-000000000004"));
        }
    }
}
