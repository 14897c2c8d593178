// Stand-in for Revit's UI SplitButton and SplitButtonData: a drop-down of push buttons; each added button is also
// shown in the panel's source (after the split button) so that the ribbon lists it.
using System.Collections.Generic;
using System.Linq;
using Autodesk.Windows;

namespace Autodesk.Revit.UI
{
    public class SplitButtonData : ButtonData
    {
        public SplitButtonData(string name, string text) : base(name, text) { }

        internal override RibbonItem Make()
        {
            var b = new SplitButton();
            CopyTo(b); CopyImages(b);
            return b;
        }
    }

    public class SplitButton : RibbonButton
    {
        private readonly List<PushButton> buttons = new List<PushButton>();
        private PushButton current;
        internal RibbonPanelSource source;

        internal SplitButton() { }

        public bool IsSynchronizedWithCurrentItem { get; set; } = true;
        public PushButton CurrentButton { get { return current ?? buttons.FirstOrDefault(); } set { current = value; } }

        public PushButton AddPushButton(PushButtonData buttonData)
        {
            var b = (PushButton)buttonData.Make();
            buttons.Add(b);
            if (source != null) source.Items.Add(b.Mirror());
            return b;
        }

        public IList<PushButton> GetItems() { return buttons.ToList(); }
    }
}
