// Stand-in for Revit's Autodesk.Revit.Exceptions.OperationCanceledException (thrown when the user cancels a pick).
namespace Autodesk.Revit.Exceptions
{
    public class OperationCanceledException : ApplicationException
    {
        public OperationCanceledException() : base("The user aborted the pick operation.") { }
        public OperationCanceledException(string message) : base(message) { }
    }
}
