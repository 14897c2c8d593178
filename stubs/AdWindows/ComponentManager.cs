// Stand-in for AdWindows' ComponentManager: the one ribbon of the session (Revit's UI ribbon calls are mirrored into it).
namespace Autodesk.Windows
{
    public static class ComponentManager
    {
        public static RibbonControl Ribbon { get; } = new RibbonControl();
    }
}
