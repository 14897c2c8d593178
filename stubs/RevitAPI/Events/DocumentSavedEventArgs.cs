// Stand-in for Revit's document saved event arguments (Save and SaveAs).
namespace Autodesk.Revit.DB.Events
{
    public class DocumentSavedEventArgs : RevitAPIPostDocEventArgs { public DocumentSavedEventArgs(Document d) : base(d) { } }
    public class DocumentSavedAsEventArgs : RevitAPIPostDocEventArgs { public DocumentSavedAsEventArgs(Document d) : base(d) { } }
}
