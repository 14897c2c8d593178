// Stand-in for Revit's RevitLinkType: the type of a link instance, named after the linked file.
namespace Autodesk.Revit.DB
{
    public class RevitLinkType : ElementType
    {
        protected RevitLinkType() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_RvtLinks; } }
    }
}
