using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using Autodesk.Revit.UI;

namespace Type_Parameter_Overrider
{
    /// <summary>
    /// Puts panel "MagicX" on tab RALDERIO: a split button with the type/parameter overrider and
    /// the family parameter import, which 013's DocEventSubscriber shows in family documents only.
    /// </summary>
    public class App : IExternalApplication
    {
        internal const string TabName = "RALDERIO";
        internal const string PanelName = "MagicX";
        private static readonly string AddInPath = typeof(App).Assembly.Location;

        public Result OnStartup(UIControlledApplication application)
        {
            try
            {
                CreateRibbonPanel(application);
                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("{0} - {1}", DateTime.Now, ex));
                return Result.Failed;
            }
        }

        public Result OnShutdown(UIControlledApplication application)
        {
            return Result.Succeeded;
        }

        private static void CreateRibbonPanel(UIControlledApplication application)
        {
            try
            {
                // Throws when the tab does not exist yet.
                application.GetRibbonPanels(TabName);
            }
            catch
            {
                application.CreateRibbonTab(TabName);
            }

            RibbonPanel panel = application.CreateRibbonPanel(TabName, PanelName);
            SplitButton splitButton = panel.AddItem(new SplitButtonData("TypeParameterOverrider", Resources.VelvaTro.RibbonTabName)) as SplitButton;

            PushButtonData overriderData = new PushButtonData("TypeAndParametersOverrider", Resources.VelvaTro.PushButtonText, AddInPath, typeof(CmdTypeAndParametersOverrider).FullName);
            overriderData.ToolTip = Resources.VelvaTro.PushButtonToolTip;
            PushButtonData importData = new PushButtonData("ImportFamilyParameters", Resources.VelvaTro.ImportFamilyParameters, AddInPath, typeof(CmdImportFamilyParameters).FullName);
            importData.ToolTip = Resources.VelvaTro.ImportFamilyParameters;

            PushButton overriderButton = splitButton.AddPushButton(overriderData);
            PushButton importButton = splitButton.AddPushButton(importData);
            try
            {
                SetImages(Properties.Resources.ralderio_32x32, overriderButton, importButton);
            }
            catch (Exception ex)
            {
                // WPF images are unavailable where WPF is missing; the buttons stay without icon.
                Trace.WriteLine(string.Format("{0} - {1}", DateTime.Now, ex.Message));
            }
            splitButton.CurrentButton = overriderButton;

            EvroTix.App.registerPanel();
        }

        private static void SetImages(Bitmap bitmap, params PushButton[] buttons)
        {
            using (MemoryStream stream = new MemoryStream())
            {
                bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                stream.Position = 0;
                var image = System.Windows.Media.Imaging.BitmapFrame.Create(stream,
                    System.Windows.Media.Imaging.BitmapCreateOptions.None,
                    System.Windows.Media.Imaging.BitmapCacheOption.OnLoad);
                foreach (PushButton button in buttons)
                    button.LargeImage = image;
            }
        }
    }
}
