// Stand-in for AdWindows' RibbonButton.
namespace Autodesk.Windows
{
    public class RibbonButton : RibbonItem
    {
        public bool ShowText { get; set; } = true;
        public bool ShowImage { get; set; } = true;
    }
}
