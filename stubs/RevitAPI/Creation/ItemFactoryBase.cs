// Stand-in for Revit's Autodesk.Revit.Creation.ItemFactoryBase.
namespace Autodesk.Revit.Creation
{
    public abstract class ItemFactoryBase { }
}
