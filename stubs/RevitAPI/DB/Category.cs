// Stand-in for Revit's Category: a built-in (or model-file) category of the document.
namespace Autodesk.Revit.DB
{
    public class Category
    {
        internal Category(int id, string name) { Id = new ElementId(id); Name = name; }

        public ElementId Id { get; private set; }
        public string Name { get; private set; }

        public static Category GetCategory(Document document, BuiltInCategory categoryId) { return document.Settings.Categories.get_Item(categoryId); }
    }
}
