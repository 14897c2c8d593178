/*
 * Builds the add-in's ribbon when Revit starts. CreateRibbonPanel makes sure the tab exists, then
 * adds two panels named from the settings. Each panel gets three push buttons through AddButton.
 * Each button ties a fixed internal name, a resource label and a tooltip to a command class loaded
 * from the add-in assembly at AddInPath. The order of the AddButton calls is the order the buttons
 * take on their panel.
 */
using System;
using System.Diagnostics;
using Autodesk.Revit.UI;

namespace SOLNENIA
{
    /// <summary>
    /// The ribbon piece of the add-in: on the RALDERIO tab, panel MagicHeating (copy heating under
    /// windows, connect heating to pipe, settings) and panel MagicSidestep (bypass channel, pipe
    /// rerouting, settings).
    /// </summary>
    internal partial class App
    {
        const string TabName = "RALDERIO";

        private static void CreateRibbonPanel(UIControlledApplication application)
        {
            try
            {
                // Throws when the tab does not exist yet.
                application.GetRibbonPanels(TabName);
            }
            catch
            {
                // Reached only when the lookup failed, so an existing tab of this name is reused
                // rather than created a second time.
                application.CreateRibbonTab(TabName);
            }

            RibbonPanel heating = application.CreateRibbonPanel(TabName, Properties.Settings.Default.RibbonTabNameHZK);
            AddButton(heating, "CopyElements", Resources.VelvaTro.CopyUnderneathWindow, Resources.VelvaTro.CopyObject, typeof(CopyElements));
            AddButton(heating, "CopyHeatingWithLink2Pipe", Resources.VelvaTro.CopyHeatingWithLink2Pipe, Resources.VelvaTro.ConnectHeating, typeof(CopyHeatingWithLink2Pipe));
            AddButton(heating, "ConfigDialog", Resources.VelvaTro.RibbonOptions, Resources.VelvaTro.TooltipConfigHZK, typeof(ConfigDialog));

            RibbonPanel bypass = application.CreateRibbonPanel(TabName, Properties.Settings.Default.RibbonTabNameBypass);
            AddButton(bypass, "BypassMEPCurve", Resources.VelvaTro.BypassChannels, Resources.VelvaTro.RedirectChannel, typeof(BypassMEPCurve));
            AddButton(bypass, "PipeRerouting", nameof(PipeRerouting), Resources.VelvaTro.SelectChannel, typeof(PipeRerouting));
            AddButton(bypass, "ConfigBypassDialog", Resources.VelvaTro.RibbonOptions, Resources.VelvaTro.BypassChannelsOptions, typeof(ConfigBypassDialog));
        }

        private static void AddButton(RibbonPanel panel, string name, string text, string toolTip, Type command)
        {
            // Revit finds the command by its full type name inside the assembly at AddInPath, so
            // each command class must live in that assembly.
            PushButtonData data = new PushButtonData(name, text, AddInPath, command.FullName);
            data.ToolTip = toolTip;
            panel.AddItem(data);
        }
    }
}
