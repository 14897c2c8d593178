/*
 * A collapsible WPF panel. The constructor builds two 150 ms storyboards that animate
 * AccordionElementPanel's Height between 26 and 379, and wires the arrow button to them. Each
 * click plays one storyboard, mirrors the arrow and flips isExpanded. The add methods fill the
 * same panel, so nested accordions and parameter rows appear inside the animated area.
 */
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows;
using System;
using System.Linq;

namespace LanvaRen
{
    /// <summary>
    /// Interaktionslogik für AccordionElement.xaml
    /// </summary>
    public partial class AccordionElement : UserControl
    {
        /// <summary>
        /// Chooses which storyboard the next click plays; it starts false, so the first click plays
        /// the expand storyboard.
        /// </summary>
        bool isExpanded = false;

        public AccordionElement()
        {
            this.InitializeComponent();

            // Both storyboards are locals captured by the click handler below, so they stay alive
            // for as long as the button's subscription does.
            var myDoubleAnimationExpand = new DoubleAnimation();
            myDoubleAnimationExpand.From = 26;
            myDoubleAnimationExpand.To = 379;
            myDoubleAnimationExpand.Duration = new Duration(TimeSpan.FromMilliseconds(150));
            Storyboard.SetTarget(myDoubleAnimationExpand, AccordionElementPanel);
            Storyboard.SetTargetProperty(myDoubleAnimationExpand, new PropertyPath(StackPanel.HeightProperty));
            var myAnimatedExpandButtonStoryboard = new Storyboard();
            myAnimatedExpandButtonStoryboard.Children.Add(myDoubleAnimationExpand);
            var myDoubleAnimationThrink = new DoubleAnimation();
            myDoubleAnimationThrink.From = 379;
            myDoubleAnimationThrink.To = 26;
            myDoubleAnimationThrink.Duration = new Duration(TimeSpan.FromMilliseconds(150));
            Storyboard.SetTarget(myDoubleAnimationThrink, AccordionElementPanel);
            Storyboard.SetTargetProperty(myDoubleAnimationThrink, new PropertyPath(StackPanel.HeightProperty));
            var myAnimatedThrinkButtonStoryboard = new Storyboard();
            myAnimatedThrinkButtonStoryboard.Children.Add(myDoubleAnimationThrink);
            myAnimatedButton.Content = "»";

            // The scale flip starts the button mirrored (ScaleX 1 becomes -1) before the -90
            // degree turn. Every click negates ScaleX again, so the arrow alternates between
            // mirrored and plain with each expand or collapse.
            TransformGroup tg = new TransformGroup();
            ScaleTransform scT = new ScaleTransform();
            scT.ScaleX = -scT.ScaleX;
            tg.Children.Add(scT);
            RotateTransform rt = new RotateTransform(-90);
            tg.Children.Add(rt);
            myAnimatedButton.RenderTransform = tg;

            myAnimatedButton.Click += new System.Windows.RoutedEventHandler((sender, args) =>
            {
                if (isExpanded)
                {
                    // SetTarget already points the animation at the panel, so the button passed
                    // here only serves as the containing object.
                    myAnimatedThrinkButtonStoryboard.Begin((FrameworkElement)myAnimatedButton);
                }
                else
                {
                    myAnimatedExpandButtonStoryboard.Begin((FrameworkElement)myAnimatedButton);
                }
                // The first child of tg is the same ScaleTransform created in the constructor, so
                // this fetch and negation undo or redo the previous flip.
                scT = tg.Children.First() as ScaleTransform;
                scT.ScaleX = -scT.ScaleX;
                myAnimatedButton.RenderTransform = tg;
                isExpanded = !isExpanded;
            });
        }
        /// <summary>
        /// The nested element runs its own constructor, so it gets its own storyboards and button,
        /// then two parameter rows titled "Title".
        /// </summary>
        public void AddAccordionElement()
        {
            AccordionElement accordionElement = new AccordionElement();
            AccordionElementPanel.Children.Add(accordionElement);
            accordionElement.AddParameterElement();
            accordionElement.AddParameterElement();
        }
        public void AddParameterElement()
        {
            ParameterElement parameterElement = new ParameterElement("Title");
            AccordionElementPanel.Children.Add(parameterElement);
        }
    }
}
