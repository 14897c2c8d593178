// Stand-in for Revit's UI PushButton.
namespace Autodesk.Revit.UI
{
    public class PushButton : RibbonButton
    {
        internal PushButton() { }

        public string AssemblyName { get; internal set; }
        public string ClassName { get; internal set; }

        internal override Autodesk.Windows.RibbonItem Mirror()
        {
            var m = base.Mirror();
            m.CommandParameter = ClassName;
            return m;
        }
    }
}
