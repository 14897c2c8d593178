// Stand-in for Revit's UI ToggleButton.
namespace Autodesk.Revit.UI
{
    public class ToggleButton : PushButton
    {
        internal ToggleButton() { }
    }
}
