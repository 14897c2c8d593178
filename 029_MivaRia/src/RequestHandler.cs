/*
 * Keeps a rubber-band line following the cursor: Execute takes the pending ExchangeRequest, maps
 * the cursor to a point in the active view, and redraws a model line from PointValue_1 to that
 * point. Each pass puts the same request back and raises the external event again, so the
 * request's Lines and PointValue_2 carry state between passes. FailuresProcessor separately
 * deletes the failure messages it is given.
 */
using System;
using System.Collections.Generic;
using System.Linq; // Required for Any<>() and ToList<>() linq filtering
using System.Windows.Input;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using log4net;
using mww = DalroMex;

using static System.Windows.Forms.Cursor;

namespace MivaRia
{
  public class RequestHandler : IExternalEventHandler
  {
    #region Getters and Setters
    public Request Request { get; } = new Request();
    #endregion
    readonly static ILog log = LogManager.GetLogger(typeof(RequestHandler));
    /// <summary>
    /// Returns the name of this IExternalEventHandler.
    /// </summary>
    /// <returns></returns>
    public string GetName()
    {
      return "Openings_RequestHandler";
    }
    /// <summary>
    /// Handles the external event. 
    /// </summary>
    /// <param name="uiapp"></param>
    /// <remarks>
    /// Each time the external event occurs, this function is executed to perform the relevant task. 
    /// The caller must set the request field in the handler before use the external event.
    /// </remarks>
    public void Execute(UIApplication uiapp)
    {
      try
      {
        UIDocument uiDoc = uiapp.ActiveUIDocument;
        Document doc = uiDoc.Document;
        // Take swaps in a fresh None request, so this pass owns eRequest and a later pass sees
        // None unless the request is put back below.
        ExchangeRequest eRequest = Request.Take();
        if (eRequest.ReqId == RequestId.DrawRubberLine)
        {
          using (Transaction transaction = new Transaction(doc))
          {
            transaction.Start("Step 1");
            // Commit happens only in the branches below; otherwise disposing the transaction rolls
            // it back, which discards the sketch plane made in this pass.
            XYZ end = getP3(uiDoc);
            Line newCurve = Line.CreateBound(eRequest.PointValue_1, end);
            SketchPlane sPlane = SketchPlane.Create(doc, eRequest.GeomPlane);
            // If the cursor has moved more than 0.00001 since the last pass, the new end is stored
            // and the drawn line deleted. A pass that finds the cursor unmoved with no line draws
            // one, so moving and then pausing gives a delete pass, then a draw pass.
            if (!end.IsAlmostEqualTo(eRequest.PointValue_2, 0.00001))
            {
              eRequest.PointValue_2 = end;
              if (eRequest.Lines.Any())
              {
                doc.Delete(eRequest.Lines);
                eRequest.Lines.Clear();
                transaction.Commit();
              }
            }
            else if (!eRequest.Lines.Any())
            {
              ModelCurve mc = doc.Create.NewModelCurve(newCurve, sPlane);
              eRequest.Lines.Add(mc.Id);
              transaction.Commit();
            }
            uiDoc.RefreshActiveView();
            // Putting the request back and raising the event makes Revit call Execute again, so
            // the line keeps following the cursor until the request is replaced.
            App.MyHandler.Request.MakeXRequest(eRequest);
            App.MyExEvent.Raise();
          }
        }
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }
    private XYZ getP3(UIDocument uidoc)
    {
      UIView activeUIView = GetActiveUiView(uidoc);
      Rectangle ScreenRectangle = activeUIView.GetWindowRectangle();
      System.Drawing.Point position = Position;
      Position = new System.Drawing.Point(position.X, position.Y);
      // Fractions across the window, X from the left edge and Y from the bottom: Left 100, Right
      // 500, X 300 give wRel 0.5; Top 50, Bottom 450, Y 350 give hRel -100/-400 = 0.25.
      double wRel = (double)(position.X - ScreenRectangle.Left) / (double)(ScreenRectangle.Right - ScreenRectangle.Left);
      double hRel = (double)(position.Y - ScreenRectangle.Bottom) / (double)(ScreenRectangle.Top - ScreenRectangle.Bottom);
      IList<XYZ> zoomCorners = activeUIView.GetZoomCorners();
      XYZ viewVector = zoomCorners[0];
      XYZ span = zoomCorners[1] - viewVector;
      // Only the X and Y of the zoom span are used, so the point keeps the first zoom corner's Z
      // and moves along the model X and Y axes.
      viewVector += wRel * span.X * XYZ.BasisX + hRel * span.Y * XYZ.BasisY;
      return viewVector;
    }
    private UIView GetActiveUiView(UIDocument uidoc)
    {
      View activeView = uidoc.Document.ActiveView;
      IList<UIView> uiViews = uidoc.GetOpenUIViews();
      UIView uiActiveView = null;
      foreach (UIView uiview in uiViews)
      {
        if (uiview.ViewId.Equals(activeView.Id))
        {
          uiActiveView = uiview;
          break;
        }
      }
      // Null when no open UI view shows the active view; getP3 then throws on GetWindowRectangle,
      // and Execute logs the exception.
      return uiActiveView;
    }
    public static void FailuresProcessor(Object sender, FailuresProcessingEventArgs e)
    {
      bool warning = false;
      using (UIApplication uiApp = new UIApplication(sender as Autodesk.Revit.ApplicationServices.Application))
      {
        Document doc = uiApp.ActiveUIDocument.Document;
        FailuresAccessor fa = e.GetFailuresAccessor();

        // ToList copies the messages first because the loop deletes them as it goes, and each one
        // is deleted whichever failure definition it has.
        foreach (FailureMessageAccessor msg in fa.GetFailureMessages().ToList())
        {
          try
          {
            List<ElementId> failingIds = msg.GetFailingElementIds().ToList();
            FailureDefinitionId fid = msg.GetFailureDefinitionId();

            if (fid == BuiltInFailures.InaccurateFailures.InaccurateSketchLine ||
                fid == BuiltInFailures.InaccurateFailures.InaccurateLine)
            {
            }
            else if (fid == BuiltInFailures.OverlapFailures.DuplicateInstances)
            { }
            fa.DeleteWarning(msg);
            warning = true;
          }
          catch (Exception ex)
          {
            log.Error("Error: ", ex);
            continue;
          }
        }
        if (warning) { e.SetProcessingResult(FailureProcessingResult.ProceedWithCommit); }
        e.SetProcessingResult(FailureProcessingResult.Continue);
      }
    }
  }
}
