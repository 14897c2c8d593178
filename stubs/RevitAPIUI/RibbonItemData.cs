// Stand-in for Revit's RibbonItemData: the description of a ribbon item to add.
namespace Autodesk.Revit.UI
{
    public abstract class RibbonItemData
    {
        protected RibbonItemData(string name) { Name = name; Text = name; }

        public string Name { get; set; }
        public string Text { get; set; }
        public string ToolTip { get; set; }
        public string LongDescription { get; set; }
        public ContextualHelp ContextualHelp { get; private set; }
        public void SetContextualHelp(ContextualHelp contextualHelp) { ContextualHelp = contextualHelp; }

        internal abstract RibbonItem Make();

        /// <summary>
        /// Contextual help stays behind here; in Revit the created item keeps it.
        /// </summary>
        internal void CopyTo(RibbonItem item)
        {
            item.Name = Name; item.ItemText = Text; item.ToolTip = ToolTip; item.LongDescription = LongDescription;
        }
    }
}
