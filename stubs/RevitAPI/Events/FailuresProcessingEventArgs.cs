// Stand-in for Revit's FailuresProcessing event arguments: the failures of the transaction being committed.
namespace Autodesk.Revit.DB.Events
{
    public class FailuresProcessingEventArgs : RevitAPIEventArgs
    {
        private readonly FailuresAccessor accessor;
        private FailureProcessingResult result = FailureProcessingResult.Continue;

        internal FailuresProcessingEventArgs(FailuresAccessor accessor) { this.accessor = accessor; }

        public FailuresAccessor GetFailuresAccessor() { return accessor; }
        public FailureProcessingResult GetProcessingResult() { return result; }
        public void SetProcessingResult(FailureProcessingResult result) { this.result = result; }
    }
}
