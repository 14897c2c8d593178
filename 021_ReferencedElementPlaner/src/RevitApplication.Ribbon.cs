/*
 * Builds the plugin's ribbon panel when the application starts. CreateRibbonPanel first makes sure
 * the tab exists, then adds four push buttons through AddButton and finally calls
 * EvroTix.App.registerPanel. AddButton binds each button to a command class by its full name in
 * this assembly. It also tries to give the button a large icon through SetImage, which turns the
 * bitmap into a WPF image by way of a PNG stream.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using Autodesk.Revit.UI;

namespace Referenced_Element_Planer
{
    public partial class RevitApplication
    {
        /// <summary>
        /// The planer's panel on the RALDERIO tab: the planer form (commandType), copy, move and the
        /// settings; then the tab's panels are put in order.
        /// </summary>
        private static void CreateRibbonPanel(UIControlledApplication application, Type commandType)
        {
            const string tabName = "RALDERIO";
            try
            {
                // Throws when the tab does not exist yet.
                application.GetRibbonPanels(tabName);
            }
            catch (Autodesk.Revit.Exceptions.ArgumentException)
            {
                // Reached only when the lookup above threw, so the tab is created only once.
                application.CreateRibbonTab(tabName);
            }
            RibbonPanel panel = application.CreateRibbonPanel(tabName, VelvaTro.RibbonTabName);
            // The first button runs whatever command type the caller passes; the other three are
            // fixed.
            AddButton(panel, commandType, VelvaTro.PlaceCopies, VelvaTro.ReferencesOfCopies, Properties.Resources.Element_Planer_Logo_32x32);
            AddButton(panel, typeof(CopyElements), VelvaTro.CopyObject, VelvaTro.CreateAlignedCopy, Properties.Resources.CopyElement);
            AddButton(panel, typeof(MoveElements), VelvaTro.MoveObject, VelvaTro.MoveAndAlignElement, Properties.Resources.MoveElement);
            AddButton(panel, typeof(ConfigDialog), VelvaTro.PushButtonText, VelvaTro.PushButtonToolTip, Properties.Resources.Settings32);
            EvroTix.App.registerPanel();
        }

        private static void AddButton(RibbonPanel panel, Type command, string text, string toolTip, Bitmap image)
        {
            // The button's internal name is the command's class name, so the four types need
            // distinct names. Revit finds the command by its full type name in this assembly's
            // file.
            var data = new PushButtonData(command.Name, text, typeof(RevitApplication).Assembly.Location, command.FullName) { ToolTip = toolTip };
            try
            {
                SetImage(data, image);
            }
            catch (Exception ex)
            {
                // WPF images are unavailable where WPF is missing; the button stays without icon.
                Trace.WriteLine(string.Format("[{0}]:{1} {2}", DateTime.Now, command.Name, ex.Message));
            }
            // Added whether or not its icon could be set.
            panel.AddItem(data);
        }

        private static void SetImage(PushButtonData data, Bitmap image)
        {
            using (var stream = new MemoryStream())
            {
                image.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                // Rewound so that BitmapFrame reads the PNG from the start.
                stream.Position = 0;
                // OnLoad reads the whole stream now, so disposing the MemoryStream afterwards
                // leaves the image intact.
                data.LargeImage = System.Windows.Media.Imaging.BitmapFrame.Create(stream,
                    System.Windows.Media.Imaging.BitmapCreateOptions.None, System.Windows.Media.Imaging.BitmapCacheOption.OnLoad);
            }
        }
    }
}
