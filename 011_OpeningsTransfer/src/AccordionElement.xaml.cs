/*
 * Builds an expandable panel whose height animates between 26 and 379 over 150 ms when its arrow
 * button is clicked, and lets callers nest further panels and parameter rows into it. The
 * constructor builds both storyboards and the button's mirror-and-rotate transform once. The click
 * handler then picks a storyboard from isExpanded, mirrors the arrow again and toggles the flag,
 * so the flag names the state the panel is moving toward.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Controls;
using System.Windows.Threading;

namespace OpeningsTransfer
{
    /// <summary>
    /// Interaction logic for AccordionElement.xaml
    /// </summary>
    public partial class AccordionElement : UserControl
    {
        /// <summary>
        /// False until the first click, so the first click runs the expanding storyboard.
        /// </summary>
        private bool isExpanded;

        public AccordionElement()
        {
            InitializeComponent();
            DoubleAnimation expandButtonAnimation = new DoubleAnimation
            {
                From = 26,
                To = 379,
                Duration = new Duration(TimeSpan.FromMilliseconds(150))
            };
            Storyboard.SetTarget(expandButtonAnimation, AccordionElementPanel);
            Storyboard.SetTargetProperty(expandButtonAnimation, new PropertyPath("Height"));
            Storyboard myAnimatedExpandButtonStoryboard = new Storyboard();
            myAnimatedExpandButtonStoryboard.Children.Add(expandButtonAnimation);


            DoubleAnimation thinkButtonAnimation = new DoubleAnimation
            {
                From = 379,
                To = 26,
                Duration = new Duration(TimeSpan.FromMilliseconds(150))
            };
            Storyboard.SetTarget(thinkButtonAnimation, AccordionElementPanel);
            Storyboard.SetTargetProperty(thinkButtonAnimation, new PropertyPath("Height"));
            Storyboard myAnimatedThrinkButtonStoryboard = new Storyboard();
            myAnimatedThrinkButtonStoryboard.Children.Add(thinkButtonAnimation);

            myAnimatedButton.Content = "»";
            // The scale transform goes in first and the rotation second; the click handler finds
            // the scale by taking the group's first child, so this order must stay.
            TransformGroup tg = new TransformGroup();
            ScaleTransform scT = new ScaleTransform();
            // ScaleX starts at 1, so this makes it -1 and mirrors the arrow before the -90 degree
            // rotation is applied.
            scT.ScaleX *= -1;
            tg.Children.Add(scT);
            RotateTransform rt = new RotateTransform(-90);
            tg.Children.Add(rt);

            myAnimatedButton.RenderTransform = tg;

            // Animate Button
            myAnimatedButton.Click += delegate (object sender, RoutedEventArgs args)
            {
                if (isExpanded)
                    myAnimatedThrinkButtonStoryboard.Begin(myAnimatedButton);
                else
                    myAnimatedExpandButtonStoryboard.Begin(myAnimatedButton);

                // Each click multiplies ScaleX by -1 again (-1 becomes 1, 1 becomes -1), reversing
                // the arrow to match the new state.
                scT = tg.Children.First() as ScaleTransform;
                scT.ScaleX *= -1;
                myAnimatedButton.RenderTransform = tg;

                isExpanded = !isExpanded;
            };
        }

        public void AddAccordionElement()
        {
            // Creates a child accordion inside this panel and fills it with two parameter rows of
            // its own.
            var ae = new AccordionElement();
            AccordionElementPanel.Children.Add(ae);
            ae.AddParameterElement();
            ae.AddParameterElement();
        }
        public void AddParameterElement()
        {
            ParameterElement parameterElement = new ParameterElement("Title");
            AccordionElementPanel.Children.Add(parameterElement);
        }
    }
}
