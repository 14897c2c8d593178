// Stand-in for Revit's IDropHandler: what UIApplication.DoDragDrop runs when the drag ends in the model.
namespace Autodesk.Revit.UI
{
    public interface IDropHandler
    {
        void Execute(UIDocument document, object data);
    }
}
