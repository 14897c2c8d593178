// Stand-in for Revit's ProjectInfo: the project information element (one per project).
namespace Autodesk.Revit.DB
{
    public class ProjectInfo : Element
    {
        protected internal ProjectInfo() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_ProjectInformation; } }
    }
}
