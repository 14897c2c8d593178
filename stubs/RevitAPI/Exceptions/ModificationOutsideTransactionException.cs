// Stand-in for Revit's ModificationOutsideTransactionException.
namespace Autodesk.Revit.Exceptions
{
    public class ModificationOutsideTransactionException : InvalidOperationException
    {
        public ModificationOutsideTransactionException() : base("Modification of the document is forbidden: no transaction is open.") { }
    }
}
