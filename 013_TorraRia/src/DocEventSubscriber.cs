using System;
using System.Linq;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.ApplicationServices;

namespace TorraRia
{
    /// <summary>
    /// Holds the application handle needed to unsubscribe document events when Revit closes.
    /// </summary>
    public class DocEventSubscriber
    {
        // We will need to hold a reference to the application 
        // for subscribing/unsubscribing from events
        private readonly UIControlledApplication m_uiCtrApp;

        // We will need to hold a reference to the application object.
        // The best way I've found so far for this is in the 
        // ViewActivated event.
        private static Application m_app;

        /// <summary>
        /// Static so that the one-time registration survives even though the subscriber instance
        /// itself is discarded.
        /// </summary>
        private static bool m_registered;

        public DocEventSubscriber(UIControlledApplication app)
        {
            m_uiCtrApp = app;
            m_registered = false;

            // We can't get the Application object till the first
            // view is activated, via ViewActivated event.
            // Subscribe to that now.

            m_uiCtrApp.ViewActivated += UIAppEvent_ViewActivated_Handler;

            // Use this event handler to unsubscribe from
            // everything - release all references to our objects.

            m_uiCtrApp.ApplicationClosing += 
                UIAppEvent_ApplicationClosing_Handler;
        }

        // Handler for the ViewActivated event. 
        // Makes a note of the Application object and shows
        // the family parameter button only in family documents.
        public static void UIAppEvent_ViewActivated_Handler(object sender,
            EventArgs args)
        {
            // Assumes the event is ViewActivated; any other args type makes evt_args null and the
            // next access throws.
            var evt_args = args as ViewActivatedEventArgs;

            // We'll pass a reference to the UIApplication
            // along through events by way of the 'sender' object
            var uIApplication = sender as UIApplication;

            // Only the first view activation captures the Application; later activations skip
            // straight to the button update.
            if (!m_registered)
            {
                m_app = evt_args.Document.Application;

                SubscribeForApplication(m_app);

                m_registered = true;
            }

            // Test aktive Schaltflächen Panel abhängig von der Dokumentenfamilie
            var testPanel = uIApplication.GetRibbonPanels("RALDERIO").FirstOrDefault(p => p.Name.Equals("MagicX"));
            if (testPanel != null)
            {
                // Assumes the first panel item is a split button; First throws on an empty panel.
                var testSplitButton = testPanel.GetItems().First() as SplitButton;
                var testPushButtons = testSplitButton.GetItems();
                var testPushButton =
                    testPushButtons.FirstOrDefault(i => i.Name.Equals("ImportFamilyParameters")) as RibbonItem;
                if (testPushButton != null)
                    if (evt_args.Document.IsFamilyDocument)
                        testPushButton.Visible = true;
                    else
                        // wenn die Datei nicht mehr dem fFamilientypen entspricht, Parameter setzen
                    {
                        testPushButton.Visible = false;

                        // When the hidden button was the current one, switching to the first item
                        // keeps a visible face on the split button.
                        testSplitButton.CurrentButton = testPushButtons.First();
                    }
            }
        }

        // Event handler for application closing event.
        // We need to unsubscribe from everything, making certain
        // to release all wrapper-object references.
        public static void UIAppEvent_ApplicationClosing_Handler(object sender, EventArgs args)
        {
            // Guard ensures unsubscription runs once and only after a view was ever activated.
            if (m_app != null && m_registered)
            {
                UnsubscribeForApplication(m_app);

                m_registered = false;
            }
        }

        // Subscribe to document events for siblings
        public static void SubscribeForApplication(Application app)
        {
        }

        // Unsubscribe from document events for siblings
        public static void UnsubscribeForApplication(Application app)
        {
            // Application.Documents holds Document objects; each one is wrapped in a UIDocument
            // for the call below.
            foreach (Document doc in app.Documents)
                UnsubscribeFromDoc(new UIDocument(doc));
        }

        public static void SubscribeToDoc(UIDocument doc)
        {
        }

        // Call from UnsubscribeForApplication
        public static void UnsubscribeFromDoc(UIDocument doc)
        {
        }


    }
}
