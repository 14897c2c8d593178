/*
 * Starts a DrawRubberLine request in the active view: the user picks a first point, and a request
 * holding that point, a zero second point and the view's plane is handed to a RequestHandler
 * through a Revit ExternalEvent. The handler works later, when Revit raises the event, so Execute
 * returns before the request is carried out. The selection watcher, the handler and the external
 * event live in static members of App, and each run replaces them.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI.Selection;
using System;
using System.Diagnostics;
using OpeningsTransfer;


// usings for gui




namespace MivaRia
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)]
    public class DrawRubberBand : Autodesk.Revit.UI.IExternalCommand
    {
        static readonly log4net.ILog logger = log4net.LogManager.GetLogger(typeof(DrawRubberBand));
        public static ViewPlan FloorPlan { get; set; }

        public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            Autodesk.Revit.UI.UIApplication uiapp = commandData.Application;
            Autodesk.Revit.UI.UIDocument uidoc = uiapp.ActiveUIDocument;
            Application app = uiapp.Application;
            Autodesk.Revit.DB.Document doc = uidoc.Document;
            Autodesk.Revit.UI.Selection.Selection sel = uidoc.Selection;

            ExchangeRequest myXRequest = new ExchangeRequest
            {
                PointValue_1 = sel.PickPoint(),
                PointValue_2 = XYZ.Zero,
                GeomPlane = Plane.CreateByNormalAndOrigin(doc.ActiveView.ViewDirection, doc.ActiveView.Origin),
                ReqId = RequestId.DrawRubberLine
            };


            try
            {
                // Any handler left from an earlier run is removed before it is added again.
                app.FailuresProcessing -=
                  new EventHandler<FailuresProcessingEventArgs>(
                    RequestHandler.FailuresProcessor);
                // Delegates built from the same static method compare equal, so the removal
                // matches an earlier subscription and at most one stays registered.
                app.FailuresProcessing +=
                  new EventHandler<FailuresProcessingEventArgs>(
                    RequestHandler.FailuresProcessor);


                App.MySelectionChangedWatcher = new SelectionChangedWatcher(App.UiControlledApplication);
                App.AddSelectionChangedEvent();

                
                App.MyHandler = new RequestHandler();
                // The previous external event is disposed before a new one is bound to the fresh
                // handler.
                if (App.MyExEvent != null)
                    App.MyExEvent.Dispose();
                App.MyExEvent = Autodesk.Revit.UI.ExternalEvent.Create(App.MyHandler);

                App.MyHandler.Request.MakeXRequest(myXRequest);
                // Raise only queues the event; Revit calls the handler later, so errors it hits
                // are not caught here.
                App.MyExEvent.Raise();
            }
            catch (Exception ex)
            {

                // Errors are traced, and the command reports failure.
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();

                message = ex.Message;
                // The exception text goes to message, which Revit shows along with the Failed
                // result.
                return Autodesk.Revit.UI.Result.Failed;
            }


            return Autodesk.Revit.UI.Result.Succeeded;
        }
    }
}
