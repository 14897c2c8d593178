// Stand-in for Revit's UIDocument: a document with its selection and active view.
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
    public class UIDocument
    {
        internal UIApplication uiapp;

        public UIDocument(Document document)
        {
            Document = document;
            Selection = new Autodesk.Revit.UI.Selection.Selection(this);
        }

        public Document Document { get; private set; }
        public Autodesk.Revit.UI.Selection.Selection Selection { get; private set; }

        /// <summary>The UI application (made on demand for a UIDocument made in code).</summary>
        public UIApplication Application
        {
            get { return uiapp ?? (uiapp = new UIApplication(Document.Application) { ActiveUIDocument = this }); }
        }

        public View ActiveView { get { return Document.ActiveView; } }

        /// <summary>The open view windows: the active view's.</summary>
        public System.Collections.Generic.IList<UIView> GetOpenUIViews()
        {
            var list = new System.Collections.Generic.List<UIView>();
            if (ActiveView != null) list.Add(new UIView(ActiveView));
            return list;
        }

        /// <summary>Zooms to the elements: printed here.</summary>
        public void ShowElements(System.Collections.Generic.ICollection<ElementId> elementIds)
        {
            System.Console.WriteLine("[ShowElements] " + string.Join(", ", elementIds));
        }

        public void RefreshActiveView() { }
        public void ShowElements(Element element) { System.Console.WriteLine("[View] shows " + element); }
    }
}
