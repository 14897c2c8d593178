// Stand-in for Revit's UI RibbonItem.
namespace Autodesk.Revit.UI
{
    public abstract class RibbonItem
    {
        public string Name { get; internal set; }
        public string ItemText { get; set; }
        public string ToolTip { get; set; }
        public string LongDescription { get; set; }
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
        internal ContextualHelp help;

        public void SetContextualHelp(ContextualHelp contextualHelp) { help = contextualHelp; }

        internal virtual Autodesk.Windows.RibbonItem Mirror()
        {
            return new Autodesk.Windows.RibbonButton { Id = Name, Name = Name, Text = ItemText, ToolTip = ToolTip };
        }
    }
}
