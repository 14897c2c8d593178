/*
 * Builds the add-in's ribbon at startup: one tab, one panel and four push buttons, each bound by
 * full type name to a command class in the assembly at AddInPath. Each button's GDI bitmaps are
 * turned into WPF image sources by writing them as PNG to memory and decoding that stream. A
 * failure while setting the images is traced, and the button is still added without icons.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using Autodesk.Revit.UI;

namespace DalroMex
{
    /// <summary>
    /// The ribbon piece of the add-in: tab "MagicWall" with one panel holding the wall, door,
    /// window and configuration buttons.
    /// </summary>
    public partial class App
    {
        private void CreateRibbonPanel(UIControlledApplication application)
        {
            string tabName = Resources.VelvaTro.TabName;
            application.CreateRibbonTab(tabName);
            // The panel is created on the tab made just above, so the tab must exist first.
            RibbonPanel panel = application.CreateRibbonPanel(tabName, Resources.VelvaTro.magicWall);

            AddButton(panel, "CreateWall", Resources.VelvaTro.Wall, Resources.VelvaTro.CreateWall2Lines, typeof(CreateWall), Resources.VelvaTro.CreateWall_S, Resources.VelvaTro.CreateWall_S);
            AddButton(panel, "CreateDoor", Resources.VelvaTro.Door, Resources.VelvaTro.CreateDoor2Lines, typeof(CreateDoor), Resources.VelvaTro.CreateDoor_S, Resources.VelvaTro.CreateDoor_S);
            AddButton(panel, "CreateWindow", Resources.VelvaTro.Window, Resources.VelvaTro.CreateWindow2Lines, typeof(CreateWindow), Resources.VelvaTro.CreateWindow_S1, Resources.VelvaTro.CreateWindow_S1);
            // Only the configuration button gets a separate large image; the other three pass the
            // same bitmap for both sizes.
            AddButton(panel, "ConfigDialog", Resources.VelvaTro.RibbonConfiguration, Resources.VelvaTro.Configuration, typeof(ConfigDialog), Resources.VelvaTro.config_S, Resources.VelvaTro.config32);
        }

        private static void AddButton(RibbonPanel panel, string name, string text, string toolTip, Type command, Bitmap image, Bitmap largeImage)
        {
            // Revit loads the command from the assembly file by its full class name when the
            // button is clicked.
            PushButtonData data = new PushButtonData(name, text, AddInPath, command.FullName);
            data.ToolTip = toolTip;
            try
            {
                SetImages(data, image, largeImage);
            }
            catch (Exception ex)
            {
                // WPF images are unavailable where WPF is missing; the button stays without icon.
                Trace.WriteLine(string.Format("[{0}]:{1} {2}", DateTime.Now, name, ex.Message));
            }
            panel.AddItem(data);
        }

        private static void SetImages(PushButtonData data, Bitmap image, Bitmap largeImage)
        {
            data.Image = ToImageSource(image);
            data.LargeImage = ToImageSource(largeImage);
        }

        private static System.Windows.Media.ImageSource ToImageSource(Bitmap bitmap)
        {
            using (MemoryStream stream = new MemoryStream())
            {
                bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                // Save leaves the position at the end; without the rewind the decoder would find
                // no data.
                stream.Position = 0;
                // OnLoad decodes the whole image now, so the stream may be disposed when the using
                // block ends.
                return System.Windows.Media.Imaging.BitmapFrame.Create(stream,
                    System.Windows.Media.Imaging.BitmapCreateOptions.None,
                    System.Windows.Media.Imaging.BitmapCacheOption.OnLoad);
            }
        }
    }
}
