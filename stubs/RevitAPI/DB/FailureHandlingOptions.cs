// Stand-in for Revit's FailureHandlingOptions of a transaction (kept, not acted on).
namespace Autodesk.Revit.DB
{
    public class FailureHandlingOptions
    {
        internal bool clearAfterRollback;
        public FailureHandlingOptions SetClearAfterRollback(bool clearAfterRollback) { this.clearAfterRollback = clearAfterRollback; return this; }
    }
}
