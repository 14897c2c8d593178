// Stand-in for Revit's SplitButtonData and SplitButton: a drop-down of push buttons; each added button is recorded in the panel after the split button.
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
            CopyTo(b);
            return b;
        }
    }

    public class SplitButton : RibbonButton
    {
        internal RibbonPanelSource source;
        internal Autodesk.Windows.RibbonItem mirror;
        private readonly List<PushButton> buttons = new List<PushButton>();

        internal SplitButton() { }

        public PushButton CurrentButton { get; set; }
        public IList<PushButton> GetItems() { return buttons.ToList(); }

        public PushButton AddPushButton(PushButtonData buttonData)
        {
            var b = (PushButton)buttonData.Make();
            buttons.Add(b);
            if (source != null) source.Items.Insert(source.Items.IndexOf(mirror) + buttons.Count, b.Mirror());
            return b;
        }
    }
}
