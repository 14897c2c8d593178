// Stand-in for Revit's UIControlledApplication: what an add-in's OnStartup gets.
using System;
using System.Collections.Generic;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Events;

namespace Autodesk.Revit.UI
{
    /// <summary>
    /// Ribbon, pane, add-in id, Idling and ViewActivated members forward to the UIApplication
    /// passed in; unlike Revit, registering a dockable pane here is not limited to startup.
    /// </summary>
    public class UIControlledApplication
    {
        private readonly UIApplication uiapp;

        /// <summary>Stand-in only: the host makes one per add-in from the session.</summary>
        public UIControlledApplication(UIApplication application)
        {
            uiapp = application;
            ControlledApplication = new ControlledApplication(application.Application);
        }

        public ControlledApplication ControlledApplication { get; private set; }
        public AddInId ActiveAddInId { get { return uiapp.ActiveAddInId; } }

        public event EventHandler<IdlingEventArgs> Idling { add { uiapp.Idling += value; } remove { uiapp.Idling -= value; } }
        public event EventHandler<ViewActivatedEventArgs> ViewActivated { add { uiapp.ViewActivated += value; } remove { uiapp.ViewActivated -= value; } }
        /// <summary>Revit closing: the host example raises no such event.</summary>
        public event EventHandler<ApplicationClosingEventArgs> ApplicationClosing;

        public void CreateRibbonTab(string tabName) { uiapp.CreateRibbonTab(tabName); }
        public RibbonPanel CreateRibbonPanel(string panelName) { return uiapp.CreateRibbonPanel(panelName); }
        public RibbonPanel CreateRibbonPanel(string tabName, string panelName) { return uiapp.CreateRibbonPanel(tabName, panelName); }
        public List<RibbonPanel> GetRibbonPanels() { return uiapp.GetRibbonPanels(); }
        public List<RibbonPanel> GetRibbonPanels(string tabName) { return uiapp.GetRibbonPanels(tabName); }
        public void RegisterDockablePane(DockablePaneId id, string title, IDockablePaneProvider provider) { UIApplication.RegisterDockablePane(id, title, provider); }
        public DockablePane GetDockablePane(DockablePaneId id) { return uiapp.GetDockablePane(id); }
    }
}
