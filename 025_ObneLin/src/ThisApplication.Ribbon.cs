using Autodesk.Revit.UI;

namespace ObneLin {
    partial class App {
        /// <summary>
        /// Creates the RALDERIO tab unless another add-in already did, and the panel with the
        /// button that starts CmdResizeChannels.
        /// </summary>
        private static void CreateRibbonPanel(UIControlledApplication application) {
            string tabName = Resources.VelvaTro.TabName;
            try {
                // Throws when the tab does not exist yet.
                application.GetRibbonPanels(tabName);
            }
            catch (Autodesk.Revit.Exceptions.ArgumentException) {
                application.CreateRibbonTab(tabName);
            }
            RibbonPanel panel = application.CreateRibbonPanel(tabName, Resources.VelvaTro.RibbonPanelName);
            PushButtonData data = new PushButtonData("ResizeChannels", Resources.VelvaTro.ResizeChannels, AddInPath, typeof(CmdResizeChannels).FullName);
            data.ToolTip = "RALDERIO MELROZO " + Resources.VelvaTro.ResizeChannels;
            panel.AddItem(data);
        }
    }
}
