// Stand-in for Revit's UI RadioButtonGroup (the suite only reads its current button).
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.UI
{
    public class RadioButtonGroup : RibbonItem
    {
        private readonly List<ToggleButton> buttons = new List<ToggleButton>();
        private ToggleButton current;

        internal RadioButtonGroup() { }

        public ToggleButton Current { get { return current ?? buttons.FirstOrDefault(); } set { current = value; } }
        public IList<ToggleButton> GetItems() { return buttons.ToList(); }
    }
}
