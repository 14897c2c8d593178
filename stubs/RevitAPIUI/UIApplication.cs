// Stand-in for Revit's UIApplication: the session as the UI sees it (active document, ribbon, Idling and view events).
using System;
using System.Collections.Generic;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Events;

namespace Autodesk.Revit.UI
{
    public class UIApplication : IDisposable
    {
        private static readonly Dictionary<Application, UIDocument> active = new Dictionary<Application, UIDocument>();
        private UIDocument activeUIDocument;

        public UIApplication(Application application) { Application = application; }

        public Application Application { get; private set; }
        public void Dispose() { }

        /// <summary>The active document (settable here: tests and the host activate one).</summary>
        public UIDocument ActiveUIDocument
        {
            get { UIDocument d; return activeUIDocument ?? (Application != null && active.TryGetValue(Application, out d) ? d : null); }
            set { activeUIDocument = value; if (Application != null && value != null) active[Application] = value; }
        }

        public AddInId ActiveAddInId { get; set; }

        public event EventHandler<IdlingEventArgs> Idling;
        public event EventHandler<ViewActivatedEventArgs> ViewActivated;

        /// <summary>Opens a model file, makes it active and raises ViewActivated.</summary>
        public UIDocument OpenAndActivateDocument(string fileName)
        {
            var d = Application.OpenDocumentFile(fileName);
            ActiveUIDocument = new UIDocument(d) { uiapp = this };
            Application.Raise(ViewActivated, this, new ViewActivatedEventArgs(d, null, ActiveUIDocument.ActiveView));
            return ActiveUIDocument;
        }

        public void CreateRibbonTab(string tabName) { Ribbon.CreateTab(tabName); }
        public RibbonPanel CreateRibbonPanel(string panelName) { return Ribbon.CreatePanel(Ribbon.AddInsTab, panelName); }
        public RibbonPanel CreateRibbonPanel(string tabName, string panelName) { return Ribbon.CreatePanel(tabName, panelName); }
        public List<RibbonPanel> GetRibbonPanels() { return Ribbon.Panels(Ribbon.AddInsTab); }
        public List<RibbonPanel> GetRibbonPanels(string tabName) { return Ribbon.Panels(tabName); }

        private static readonly Dictionary<DockablePaneId, DockablePane> panes = new Dictionary<DockablePaneId, DockablePane>();

        /// <summary>Registers a dockable pane (startup only in Revit): the provider sets up its data at once.</summary>
        internal static void RegisterDockablePane(DockablePaneId id, string title, IDockablePaneProvider provider)
        {
            if (panes.ContainsKey(id)) throw new Autodesk.Revit.Exceptions.ArgumentException("A dockable pane with this id is already registered.");
            provider.SetupDockablePane(new DockablePaneProviderData());
            panes[id] = new DockablePane(id, title);
        }

        public DockablePane GetDockablePane(DockablePaneId id)
        {
            DockablePane pane;
            if (!panes.TryGetValue(id, out pane)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("No dockable pane is registered with this id.");
            return pane;
        }

        /// <summary>Drag and drop into the model (shared, as in Revit): the drop ends at once, in the last activated document.</summary>
        public static void DoDragDrop(object dragData, IDropHandler handler)
        {
            UIDocument d = null;
            foreach (var v in active.Values) d = v;
            handler.Execute(d, dragData);
        }

        /// <summary>Stand-in only: the host raises Idling after a command; returns the number of handlers.</summary>
        public int RaiseIdling()
        {
            var handlers = Idling;
            if (handlers == null) return 0;
            Application.Raise(handlers, this, new IdlingEventArgs());
            return handlers.GetInvocationList().Length;
        }
    }
}
