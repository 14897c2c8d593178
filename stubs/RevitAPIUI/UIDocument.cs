// Stand-in for Revit's UIDocument: a document with its selection and active view.
using System.Collections.Generic;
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
        public void RefreshActiveView() { }
        public IList<UIView> GetOpenUIViews() { return new List<UIView> { new UIView(ActiveView) }; }
    }
}
