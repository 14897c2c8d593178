/*
 * Command that returns Succeeded at once without reading or changing the document, so running it
 * leaves the model untouched.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using log4net;

namespace ValviLix
{
    [TransactionAttribute(TransactionMode.Manual),
    RegenerationAttribute(RegenerationOption.Manual)]
    public class CreateDummy : IExternalCommand
    {
        public Result Execute(ExternalCommandData revit,
          ref string message, ElementSet elements)
        {            
            return Result.Succeeded;
        }
    }
}
