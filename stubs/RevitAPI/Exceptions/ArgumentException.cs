// Stand-in for Revit's Autodesk.Revit.Exceptions.ArgumentException.
namespace Autodesk.Revit.Exceptions
{
    public class ArgumentException : ApplicationException
    {
        public ArgumentException() { }
        public ArgumentException(string message) : base(message) { }
        public ArgumentException(string message, string paramName) : base(message + " Parameter name: " + paramName) { ParamName = paramName; }
        public string ParamName { get; private set; }
    }
}
