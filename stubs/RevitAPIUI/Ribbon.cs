// Stand-in for nothing in Revit: this stand-in's record of the ribbon calls, mirrored into AdWindows' ComponentManager.Ribbon (tab Id = tab name, panel Source.Name = panel name), which keeps the display order.
using System.Collections.Generic;
using System.Linq;
using Autodesk.Windows;

namespace Autodesk.Revit.UI
{
    internal static class Ribbon
    {
        internal const string AddInsTab = "Add-Ins";
        private static readonly Dictionary<Autodesk.Windows.RibbonPanel, RibbonPanel> panels = new Dictionary<Autodesk.Windows.RibbonPanel, RibbonPanel>();

        private static RibbonTab Tab(string name) { return ComponentManager.Ribbon.Tabs.FirstOrDefault(t => t.Id == name); }

        internal static void CreateTab(string name)
        {
            if (Tab(name) != null) throw new Autodesk.Revit.Exceptions.ArgumentException("A tab named \"" + name + "\" already exists.", "tabName");
            ComponentManager.Ribbon.Tabs.Add(new RibbonTab { Id = name, Name = name, Title = name });
        }

        internal static RibbonPanel CreatePanel(string tabName, string panelName)
        {
            var tab = Tab(tabName);
            if (tab == null && tabName == AddInsTab) { CreateTab(AddInsTab); tab = Tab(tabName); }
            if (tab == null) throw new Autodesk.Revit.Exceptions.ArgumentException("There is no tab named \"" + tabName + "\".", "tabName");
            if (tab.Panels.Any(p => p.Source != null && p.Source.Name == panelName))
                throw new Autodesk.Revit.Exceptions.ArgumentException("The tab \"" + tabName + "\" already has a panel named \"" + panelName + "\".", "panelName");
            var source = new RibbonPanelSource { Id = "CustomCtrl_%" + tabName + "%" + panelName, Name = panelName, Title = panelName };
            var ad = new Autodesk.Windows.RibbonPanel { Id = source.Id, Source = source };
            tab.Panels.Add(ad);
            var ui = new RibbonPanel(panelName, source);
            panels[ad] = ui;
            return ui;
        }

        internal static List<RibbonPanel> Panels(string tabName)
        {
            var tab = Tab(tabName);
            if (tab == null) throw new Autodesk.Revit.Exceptions.ArgumentException("There is no tab named \"" + tabName + "\".", "tabName");
            var list = new List<RibbonPanel>();
            foreach (var p in tab.Panels)
            {
                RibbonPanel ui;
                if (panels.TryGetValue(p, out ui)) list.Add(ui);
            }
            return list;
        }
    }
}
