// Stand-in for Revit's UIDocument: a document with its selection and active view.
using System.Collections.Generic;
using System.Linq;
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

        /// <summary>The elements the last ShowElements zoomed to (null: the whole model).</summary>
        internal ICollection<ElementId> shownIds;

        public void ShowElements(ICollection<ElementId> elementIds)
        {
            shownIds = elementIds.ToList();
            System.Console.WriteLine("[ShowElements] " + string.Join(", ", shownIds));
        }

        public void RefreshActiveView() { }
        public void ShowElements(Element element) { System.Console.WriteLine("[View] shows " + element); }

        /// <summary>One open window: the active view's.</summary>
        public IList<UIView> GetOpenUIViews()
        {
            return ActiveView == null ? new List<UIView>() : new List<UIView> { new UIView(this, ActiveView.Id) };
        }
    }
}
