/*
 * Starts the view template tool. It builds the form over this document's operations, gives it one
 * external event per Revit action, and shows it modeless so Revit stays usable. All four events
 * are set before Show, because the form's buttons and its closing raise them.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using ViewTemplate_Add_In.ExternalEventHandlers;
using ViewTemplate_Add_In.Forms;

namespace ViewTemplate_Add_In
{
    /// <summary> Shows the view template tool (modeless) with the four external events that do its work in Revit </summary>
    [Transaction(TransactionMode.Manual)]
    public class Command : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            var form = new TemplatesForm(new RevitOperations(commandData));
            form.SelectExternalFileEvent = ExternalEvent.Create(new SelectExternalFileHandler(form));
            form.DeselectExternalFileEvent = ExternalEvent.Create(new DeselectExternalFileHandler(form));
            form.ImportViewTemplateEvent = ExternalEvent.Create(new ImportViewTemplateHandler(form));
            form.ApplyFiltersEvent = ExternalEvent.Create(new ApplyFiltersHandler(form));
            // Show returns at once, so the form outlives Execute. Each handler holds the form to
            // read the user's choices and to report back.
            form.Show();
            return Result.Succeeded;
        }
    }
}
