using System.Linq;
using System.Windows.Forms;

using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;

namespace SplitMEPElements
{
    /// <summary>
    /// Checks made before splitting: the running Revit product models MEP, and the document holds
    /// curve types (duct, pipe, cable tray, conduit), so that pieces and fittings can be placed.
    /// </summary>
    static class Validation
    {
        public static bool ValidateMep(Autodesk.Revit.ApplicationServices.Application app)
        {
            return app.Product == ProductType.MEP || app.Product == ProductType.Revit;
        }

        public static void MepWarning()
        {
            MessageBox.Show("MEP-Funktionen sind in diesem Revit-Produkt nicht verfügbar", "Warnung", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
        }

        public static bool ValidatePipesDefined(Document doc)
        {
            return new FilteredElementCollector(doc).OfClass(typeof(MEPCurveType)).Any();
        }

        public static void PipesDefinedWarning()
        {
            MessageBox.Show("Im Dokument sind keine Kanal-, Rohr- oder Kabeltrassentypen definiert", "Warnung", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
        }
    }
}
