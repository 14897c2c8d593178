using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.UI;

namespace EvroTix
{
  public partial class App
  {
    /// <summary>
    /// Creates the shared tab and its Support panel unless another add-in already did, then
    /// orders the panels of the tab.
    /// </summary>
    private static void CreateRibbonPanel(UIControlledApplication application)
    {
      string tabName = Resources.VelvaTro.TabName;
      List<RibbonPanel> panels;
      try
      {
        // Throws when the tab does not exist yet.
        panels = application.GetRibbonPanels(tabName);
      }
      catch (Autodesk.Revit.Exceptions.ArgumentException)
      {
        application.CreateRibbonTab(tabName);
        panels = new List<RibbonPanel>();
      }

      if (!panels.Any(p => p.Name == tabName))
      {
        RibbonPanel panel = application.CreateRibbonPanel(tabName, tabName);
        PushButton button = panel.AddItem(new PushButtonData("ServicePush", Resources.VelvaTro.support, AddInPath, "EvroTix.SupportDialog")) as PushButton;
        button.ToolTip = "RALDERIO " + Resources.VelvaTro.support;
      }

      registerPanel();
    }
  }
}
