using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using Autodesk.Revit.UI;
using ViewTemplate_Add_In.Resources;

namespace ViewTemplate_Add_In
{
    /// <summary> The add-in: one button on the RALDERIO tab that starts the view template tool </summary>
    public class App : IExternalApplication
    {
        /// <summary> The panel's name, as 024's ApplicationList names it </summary>
        internal const string PanelName = "ViewTemplates";

        public Result OnStartup(UIControlledApplication application)
        {
            try
            {
                // Throws when the tab does not exist yet.
                application.GetRibbonPanels(VelvaTro.RibbonTabName);
            }
            catch (Autodesk.Revit.Exceptions.ArgumentException)
            {
                application.CreateRibbonTab(VelvaTro.RibbonTabName);
            }
            RibbonPanel panel = application.CreateRibbonPanel(VelvaTro.RibbonTabName, PanelName);
            var data = new PushButtonData(typeof(Command).Name, VelvaTro.PushButtonText, typeof(App).Assembly.Location, typeof(Command).FullName) { ToolTip = VelvaTro.PushButtonToolTip };
            try
            {
                SetImage(data, Properties.Resources.AVF_Icon_32x32.ToBitmap());
            }
            catch (Exception ex)
            {
                // WPF images are unavailable where WPF is missing; the button stays without icon.
                Trace.WriteLine(ex.Message);
            }
            panel.AddItem(data);
            return Result.Succeeded;
        }

        public Result OnShutdown(UIControlledApplication application)
        {
            return Result.Succeeded;
        }

        private static void SetImage(PushButtonData data, Bitmap image)
        {
            using (var stream = new MemoryStream())
            {
                image.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                stream.Position = 0;
                data.LargeImage = System.Windows.Media.Imaging.BitmapFrame.Create(stream,
                    System.Windows.Media.Imaging.BitmapCreateOptions.None, System.Windows.Media.Imaging.BitmapCacheOption.OnLoad);
            }
        }
    }
}
