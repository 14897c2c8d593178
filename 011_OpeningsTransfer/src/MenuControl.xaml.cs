/*
 * Builds a control whose MainPanel gets five AccordionElement children, each added to the panel
 * before AddAccordionElement is called on it.
 */
using System.Windows.Controls;

namespace OpeningsTransfer
{
    /// <summary>
    /// Interaction logic for MenuControl.xaml
    /// </summary>
    public partial class MenuControl : UserControl
    {
        public MenuControl()
        {
            this.InitializeComponent();
            // Gives this control its own WPF name scope.
            System.Windows.NameScope.SetNameScope(this, new System.Windows.NameScope());
            for (int i = 0; i < 5; i++)
            {
                AccordionElement WPFElement = new AccordionElement();
                this.MainPanel.Children.Add(WPFElement);
                WPFElement.AddAccordionElement();
            }
        }
    }
}
