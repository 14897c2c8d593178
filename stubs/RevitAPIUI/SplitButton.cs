// Stand-in for Revit's SplitButton: its push buttons are recorded and listed in the panel after it.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.UI
{
    public class SplitButton : RibbonButton
    {
        private readonly List<PushButton> buttons = new List<PushButton>();

        internal SplitButton() { }

        public PushButton CurrentButton { get; set; }

        public PushButton AddPushButton(PushButtonData buttonData)
        {
            if (buttons.Any(b => b.Name == buttonData.Name)) throw new Autodesk.Revit.Exceptions.ArgumentException("The split button already has an item named \"" + buttonData.Name + "\".", "buttonData");
            var button = (PushButton)buttonData.Make();
            buttons.Add(button);
            if (CurrentButton == null) CurrentButton = button;
            if (source != null) source.Items.Add(button.Mirror());
            return button;
        }

        public IList<PushButton> GetItems() { return buttons.ToList(); }
    }
}
