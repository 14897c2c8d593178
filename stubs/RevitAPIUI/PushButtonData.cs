// Stand-in for Revit's PushButtonData: a button that runs an external command class.
namespace Autodesk.Revit.UI
{
    public class PushButtonData : ButtonData
    {
        public PushButtonData(string name, string text, string assemblyName, string className) : base(name, text)
        {
            AssemblyName = assemblyName; ClassName = className;
        }

        public string AssemblyName { get; set; }
        public string ClassName { get; set; }

        internal override RibbonItem Make()
        {
            var b = new PushButton { AssemblyName = AssemblyName, ClassName = ClassName };
            CopyTo(b); CopyImages(b);
            return b;
        }
    }
}
