using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using log4net;
using FamilyLoader;
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;

namespace TorraRia
{
    public static class ExtensionMethods
    {
        private static readonly Action EmptyDelegate = delegate () { };
        /// <summary>
        /// A synchronous Invoke at Render priority returns only after pending work of that or
        /// higher priority is processed. This lets changes appear during a long loop on the UI
        /// thread.
        /// </summary>
        public static void Refresh(this UIElement uiElement)
        {
            uiElement.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Render, EmptyDelegate);
        }
    }
    public partial class DialogParameterUpdate : Window
    {
        private UIApplication UiApp { get; set; }

        //
        // A public static property to access the handler.  
        // This design pattern is designed for use with a modeless dialog
        //   and Idling event handler.
        public static RequestHandler MyHandler { get; set; } = null;

        //
        // A public static property for where we create and save 
        // our external event. This is also used for bind the caller 
        // and the handler together.
        public static ExternalEvent MyExEvent { get; set; } = null;

        public ProgressBar Pbar { get; private set; }

        public Button CancelClose { get; private set; }

        /// <summary>
        /// Failure ids raised when elements or worksets cannot be edited because of worksharing
        /// ownership or out-of-date state.
        /// </summary>
        private static FailureDefinitionId[] EditingRelatedIds = new FailureDefinitionId[]
        {
          BuiltInFailures.EditingFailures.CannotBorrowBusyContention,
          BuiltInFailures.EditingFailures.CannotCheckoutWorksets,
          BuiltInFailures.EditingFailures.CannotEditDeletedElements,
          BuiltInFailures.EditingFailures.CannotEditDeletedWorkset,
          BuiltInFailures.EditingFailures.CannotEditEditingElements,
          BuiltInFailures.EditingFailures.CannotEditElements,
          BuiltInFailures.EditingFailures.CannotEditRenamedWorkset,
          BuiltInFailures.EditingFailures.HaveNoPermissionToEdit,
          BuiltInFailures.EditingFailures.OutOfDateElements,
          BuiltInFailures.EditingFailures.OwnedByOther,
          BuiltInFailures.EditingFailures.OwnElementsOutOfDate,
          BuiltInFailures.EditingFailures.ReloadBeforeMakeEditable,
          BuiltInFailures.EditingFailures.ReloadNoGood,
          BuiltInFailures.EditingFailures.TemporaryChangesOutOfDate,
          BuiltInFailures.EditingFailures.TemporaryChangesTransparentPermissions,
          BuiltInFailures.EditingFailures.UnableToMakeSourceWorksetEditable,
          BuiltInFailures.EditingFailures.WorksetHasChangedInCentralFile
        };

        public DialogParameterUpdate(UIApplication uiapp)
        {
            // Set before InitializeComponent so resource lookups use Data.Language. Data.Language
            // must already be assigned.
            Thread.CurrentThread.CurrentUICulture = Data.Language;
            this.InitializeComponent();
            TextBlock_exit.Text = TorraRia.Resources.VelvaTro.Cancel;

            this.UiApp = uiapp;
            try
            {
                MyHandler = RequestHandler.Instance;

                //
                // Always hold on to the ExternalEvent handle.  We
                // won't be able to function without it.
                //
                if (MyExEvent == null)
                {
                    MyExEvent = ExternalEvent.Create(MyHandler);
                }
                ExchangeRequest reqest = new ExchangeRequest
                {
                    ReqId = RequestId.UpdateElementParameters
                };

                // This only queues the request. The handler runs later when Revit processes the
                // external event, not inside this constructor.
                MakeRequest(reqest); //get data from Revit API
            }
            catch (Exception ex)
            {
                // Failures are written to Trace only, and the dialog still opens.
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }
        private void DialogParameterUpdate_Load(object sender, EventArgs e)
        {
            Pbar = ProgressBar;
        }

        public void MakeRequest(ExchangeRequest request)
        {
            //We only have one external event. If you use the external event to perform
            //more than one task, the user might click multiple buttons on your modeless user interface immediately, 
            //two external event requests may be placed in a queue waiting for Revit to process.
            //When the first request is being handled by the idling event, the instance variable (request) in your handler is set to the second request. 
            //When you access the request in the Execute call of the handler, its value is the second request.

            if (MyHandler != null)
            {
                // The request is stored before Raise so the handler finds it when it runs. With no
                // handler, the request is dropped silently.
                MyHandler.Request.MakeXRequest(request);
                MyExEvent.Raise();
            }
        }

        private void Button_exit_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }
}
