// Stand-in for Revit's RegenerationAttribute and RegenerationOption.
using System;

namespace Autodesk.Revit.Attributes
{
    public enum RegenerationOption { Automatic, Manual }

    [AttributeUsage(AttributeTargets.Class, Inherited = false)]
    public class RegenerationAttribute : Attribute
    {
        public RegenerationAttribute(RegenerationOption option) { Option = option; }
        public RegenerationOption Option { get; private set; }
    }
}
