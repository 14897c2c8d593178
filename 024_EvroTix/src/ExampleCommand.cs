/*
 * Does no work on the model: it gathers the Revit application and document handles, loops over
 * wall instances without acting on them, then opens and commits an empty transaction and reports
 * success.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;

namespace EvroTix
{
  /// <summary>
  /// Manual mode means the command must start its own transactions before changing the model.
  /// </summary>
  [Transaction(TransactionMode.Manual)]
  [Regeneration(RegenerationOption.Manual)]
  public class ExampleCommand : IExternalCommand
  {
    public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
    {
      Autodesk.Revit.UI.UIApplication uiApp = commandData.Application;
      Autodesk.Revit.UI.UIDocument uiDoc = uiApp.ActiveUIDocument;
      Autodesk.Revit.ApplicationServices.Application app = uiApp.Application;
      Autodesk.Revit.DB.Document doc = uiDoc.Document;
      Autodesk.Revit.UI.Selection.Selection sel = uiDoc.Selection;

      using (FilteredElementCollector collector =
          new FilteredElementCollector(doc))
      {
        foreach (Element e in
          collector
            .WhereElementIsNotElementType()
            .OfCategory(BuiltInCategory.INVALID)
            .OfClass(typeof(Wall)))
        {
        }

        using (Transaction tr = new Transaction(doc))
        {
          tr.Start("Transaction Name");
          // Commit right after Start records no model change.
          tr.Commit();
        }

        return Autodesk.Revit.UI.Result.Succeeded;
      }
    }
  }
}
