// Stand-in for Revit's SplitButtonData: a split button that holds push buttons.
namespace Autodesk.Revit.UI
{
    public class SplitButtonData : ButtonData
    {
        public SplitButtonData(string name, string text) : base(name, text) { }

        internal override RibbonItem Make()
        {
            var b = new SplitButton();
            CopyTo(b); CopyImages(b);
            return b;
        }
    }
}
