/*
 * Command that shows the WPF support dialog under the add-in's chosen UI culture and returns
 * Succeeded. It also stores the active document, which DeleteEnergyAnalysisDetailModel uses. That
 * method deletes every EnergyAnalysisDetailModel in the stored document inside one transaction and
 * reports the counts, so it must run after Execute has set ActiveDoc.
 */
using System;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.Attributes;
using System.Linq;
using VelvaTro_Utils;

namespace EvroTix
{
  [Transaction(TransactionMode.Manual)]
  [Regeneration(RegenerationOption.Manual)]
  public class SupportDialog : IExternalCommand
  {
    public Autodesk.Revit.DB.Document ActiveDoc { get; private set; }


    public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
    {
      Autodesk.Revit.UI.UIApplication uiApp = commandData.Application;
      Autodesk.Revit.UI.UIDocument ActiveUIDoc = uiApp.ActiveUIDocument;
      Autodesk.Revit.ApplicationServices.Application Application = uiApp.Application;
      Autodesk.Revit.UI.Result rc = Autodesk.Revit.UI.Result.Succeeded;

      ActiveDoc = ActiveUIDoc.Document;

      // Set before the dialog is built, so resource lookups in the dialog use Data.Language.
      System.Threading.Thread.CurrentThread.CurrentUICulture = Data.Language;

      WpfDialogSupport dlg = new WpfDialogSupport(commandData);
      // ShowDialog blocks until the dialog closes; its result does not change the returned value.
      var dlgResult = dlg.ShowDialog();
      if (dlgResult == true)
      {
        rc = Autodesk.Revit.UI.Result.Succeeded;
      }

      return rc;
    }

    public Autodesk.Revit.UI.Result DeleteEnergyAnalysisDetailModel()
    {
      //-- Delete all EnergyAnalysisDetailModel elements
      var VisibleEnergyAnalysisDetailModels = new System.Collections.Generic.List<Element>();
      using (FilteredElementCollector collector = new FilteredElementCollector(ActiveDoc))
      {
        var eaDetailModels = collector.OfClass(typeof(Autodesk.Revit.DB.Analysis.EnergyAnalysisDetailModel))
        .WhereElementIsNotElementType().ToElementIds();

        var eaDetailModelCount = eaDetailModels.Count();
        int cnt = 0;
        using (Transaction tr = new Transaction(ActiveDoc))
        {
          tr.Start("setParameterValue");

          foreach (Autodesk.Revit.DB.ElementId emel in eaDetailModels)
          {
            try
            {
              Element elem = ActiveDoc.GetElement(emel);
              // Delete returns the ids of every element removed, dependents included, so cnt can
              // exceed the model count. For example, two models that each take two dependents with
              // them give counts of 2 and 6.
              var idList = ActiveDoc.Delete(emel);
              cnt = cnt + idList.Count;
            }
            catch (Autodesk.Revit.Exceptions.ArgumentException ex)
            {
              System.Diagnostics.Trace.WriteLine(ex.Message);
              System.Diagnostics.Trace.WriteLine(ex.StackTrace);
              System.Diagnostics.Trace.Flush();
            }
          }

          tr.Commit();
        }

        // The resource format gets the model count and the deleted-id count, each followed by its
        // plural suffix.
        Util.InfoMsg(
          string.Format(Resources.VelvaTro.DeleteEnergyAnalysis,
                        eaDetailModelCount, Util.PluralSuffix(eaDetailModelCount), cnt, Util.PluralSuffix(cnt))
          );

        return Autodesk.Revit.UI.Result.Succeeded;
      }
    }
  }
}
