// Stand-in for Revit's FamilyLoadingIntoDocumentEventArgs (the family being loaded: name and folder); this model never raises the event.
namespace Autodesk.Revit.DB.Events
{
    public class FamilyLoadingIntoDocumentEventArgs : RevitAPIPreDocEventArgs
    {
        internal FamilyLoadingIntoDocumentEventArgs(Document d, string name, string path) : base(d) { FamilyName = name; FamilyPath = path; }
        public string FamilyName { get; }
        public string FamilyPath { get; }
    }
}
