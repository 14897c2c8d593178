/*
 * Builds the menu at construction. After giving itself its own name scope, it adds five accordion
 * elements to MainPanel, each holding one nested accordion with two parameter rows.
 */
#region Namespaces
using System.Windows.Controls;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.Attributes;
#endregion

namespace LanvaRen
{
    /// <summary>
    /// Interaktionslogik für MenuControl.xaml
    /// </summary>
    public partial class MenuControl : UserControl
    {
        public MenuControl()
        {
            InitializeComponent();

            System.Windows.NameScope.SetNameScope(this, new System.Windows.NameScope());

            for (int i = 0; i < 5; i++)
            {
                AccordionElement accordionElement = new AccordionElement();
                MainPanel.Children.Add(accordionElement);
                accordionElement.AddAccordionElement();
            }
        }
    }
}
