// Stand-in for Revit's ButtonData (WPF images kept out of fields).
using System.Windows.Media;

namespace Autodesk.Revit.UI
{
    public abstract class ButtonData : RibbonItemData
    {
        private object image, largeImage;

        protected ButtonData(string name, string text) : base(name) { Text = text; }

        public ImageSource Image { get { return (ImageSource)image; } set { image = value; } }
        public ImageSource LargeImage { get { return (ImageSource)largeImage; } set { largeImage = value; } }

        internal void CopyImages(RibbonButton b) { b.image = image; b.largeImage = largeImage; }
    }
}
