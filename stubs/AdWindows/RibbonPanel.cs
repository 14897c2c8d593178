// Stand-in for AdWindows' RibbonPanel.
namespace Autodesk.Windows
{
    public class RibbonPanel
    {
        public string Id { get; set; }
        public bool IsVisible { get; set; } = true;
        public bool IsEnabled { get; set; } = true;
        public RibbonPanelSource Source { get; set; }
    }
}
