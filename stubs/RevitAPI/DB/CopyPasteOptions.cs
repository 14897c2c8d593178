// Stand-in for Revit's CopyPasteOptions: the handler CopyElements asks when a copied type's name is already in the target document.
namespace Autodesk.Revit.DB
{
    public class CopyPasteOptions
    {
        internal IDuplicateTypeNamesHandler handler;
        public void SetDuplicateTypeNamesHandler(IDuplicateTypeNamesHandler handler) { this.handler = handler; }
    }
}
