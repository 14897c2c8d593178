// Stand-in for Revit's macro AddInIdAttribute (namespace Autodesk.Revit.DB.Macros).
using System;

namespace Autodesk.Revit.DB.Macros
{
    [AttributeUsage(AttributeTargets.Class, Inherited = false)]
    public class AddInIdAttribute : Attribute
    {
        public AddInIdAttribute(string id) { Id = id; }
        public string Id { get; private set; }
    }
}
