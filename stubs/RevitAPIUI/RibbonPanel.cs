// Stand-in for Revit's UI RibbonPanel: items added to it are recorded (and shown in ComponentManager's panel source).
using System.Collections.Generic;
using System.Linq;
using Autodesk.Windows;

namespace Autodesk.Revit.UI
{
    public class RibbonPanel
    {
        private readonly RibbonPanelSource source;
        private readonly List<RibbonItem> items = new List<RibbonItem>();

        internal RibbonPanel(string name, RibbonPanelSource source) { Name = name; this.source = source; Title = name; }

        public string Name { get; set; }
        public string Title { get; set; }
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;

        public RibbonItem AddItem(RibbonItemData itemData)
        {
            if (items.Any(i => i.Name == itemData.Name)) throw new Autodesk.Revit.Exceptions.ArgumentException("The panel already has an item named \"" + itemData.Name + "\".", "itemData");
            var item = itemData.Make();
            if (item is SplitButton split) split.source = source;
            items.Add(item);
            source.Items.Add(item.Mirror());
            return item;
        }

        /// <summary>Two or three items stacked in one column; here added one after the other.</summary>
        public IList<RibbonItem> AddStackedItems(RibbonItemData item1, RibbonItemData item2) { return new List<RibbonItem> { AddItem(item1), AddItem(item2) }; }
        public IList<RibbonItem> AddStackedItems(RibbonItemData item1, RibbonItemData item2, RibbonItemData item3) { return new List<RibbonItem> { AddItem(item1), AddItem(item2), AddItem(item3) }; }

        public IList<RibbonItem> GetItems() { return items.ToList(); }
    }
}
