// Stand-in for Revit's failure processing (FailuresProcessingEventArgs, FailuresAccessor, FailureMessageAccessor, FailureDefinitionId, BuiltInFailures) and FamilyLoadingIntoDocumentEventArgs.
using System;
using System.Collections.Generic;

namespace Autodesk.Revit.DB.Events
{
    public class FailuresProcessingEventArgs : RevitAPIEventArgs
    {
        private readonly FailuresAccessor accessor;
        internal FailureProcessingResult result = FailureProcessingResult.Continue;
        internal FailuresProcessingEventArgs(FailuresAccessor a) { accessor = a; }
        public FailuresAccessor GetFailuresAccessor() { return accessor; }
        public void SetProcessingResult(FailureProcessingResult result) { this.result = result; }
    }

    public class FamilyLoadingIntoDocumentEventArgs : RevitAPIPreDocEventArgs
    {
        internal FamilyLoadingIntoDocumentEventArgs(Document d, string name, string path) : base(d) { FamilyName = name; FamilyPath = path; }
        public string FamilyName { get; }
        public string FamilyPath { get; }
    }
}

namespace Autodesk.Revit.DB
{
    public enum FailureProcessingResult { Continue, ProceedWithRollBack, ProceedWithCommit, WaitForUserInput }

    public class FailureDefinitionId
    {
        private readonly Guid guid;
        public FailureDefinitionId(Guid guid) { this.guid = guid; }
        public Guid Guid { get { return guid; } }
        public override bool Equals(object obj) { return obj is FailureDefinitionId f && f.guid == guid; }
        public override int GetHashCode() { return guid.GetHashCode(); }
        public static bool operator ==(FailureDefinitionId a, FailureDefinitionId b) { return ReferenceEquals(a, null) ? ReferenceEquals(b, null) : a.Equals(b); }
        public static bool operator !=(FailureDefinitionId a, FailureDefinitionId b) { return !(a == b); }
    }

    public static class BuiltInFailures
    {
        public static class InaccurateFailures
        {
            public static FailureDefinitionId InaccurateSketchLine { get; } = new FailureDefinitionId(new Guid("11111111-0000-0000-0000-000000000001"));
            public static FailureDefinitionId InaccurateLine { get; } = new FailureDefinitionId(new Guid("11111111-0000-0000-0000-000000000002"));
        }
        public static class OverlapFailures
        {
            public static FailureDefinitionId DuplicateInstances { get; } = new FailureDefinitionId(new Guid("11111111-0000-0000-0000-000000000003"));
        }
    }

    public class FailureMessageAccessor
    {
        internal readonly List<ElementId> failing = new List<ElementId>();
        internal FailureDefinitionId id;
        public ICollection<ElementId> GetFailingElementIds() { return failing; }
        public FailureDefinitionId GetFailureDefinitionId() { return id; }
    }

    public class FailuresAccessor
    {
        internal readonly List<FailureMessageAccessor> messages = new List<FailureMessageAccessor>();
        public IList<FailureMessageAccessor> GetFailureMessages() { return messages; }
        public void DeleteWarning(FailureMessageAccessor message) { messages.Remove(message); }
    }
}
