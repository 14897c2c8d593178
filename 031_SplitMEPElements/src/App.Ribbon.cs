using Autodesk.Revit.UI;

namespace SplitMEPElements
{
    partial class App
    {
        /// <summary>
        /// The add-in's panel on the shared "RALDERIO" tab (created when no other add-in made it),
        /// with the button of the split command; then the tab's panels are ordered.
        /// </summary>
        private static void CreateRibbonPanel(UIControlledApplication application)
        {
            try
            {
                // Throws when the tab does not exist yet.
                application.GetRibbonPanels("RALDERIO");
            }
            catch (Autodesk.Revit.Exceptions.ArgumentException)
            {
                application.CreateRibbonTab("RALDERIO");
            }
            RibbonPanel panel = application.CreateRibbonPanel("RALDERIO", Properties.Settings.Default.RibbonTabName);
            PushButton button = panel.AddItem(new PushButtonData("SplitElements", Resources.VelvaTro.SplitChannels, AddInPath, typeof(Command).FullName)) as PushButton;
            button.ToolTip = Resources.VelvaTro.WindowTitle;

            EvroTix.App.registerPanel();
        }
    }
}
