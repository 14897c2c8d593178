// Stand-in for Revit's Autodesk.Revit.Exceptions.FileNotFoundException.
namespace Autodesk.Revit.Exceptions
{
    public class FileNotFoundException : ApplicationException
    {
        public FileNotFoundException(string message) : base(message) { }
    }
}
