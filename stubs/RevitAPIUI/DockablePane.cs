// Stand-in for Revit's dockable panes: the provider interface, its registration data, the pane id and the pane
// that UIApplication.GetDockablePane hands out (shown or hidden; the host shows no window).
using System;
using System.Windows;

namespace Autodesk.Revit.UI
{
    public interface IDockablePaneProvider
    {
        void SetupDockablePane(DockablePaneProviderData data);
    }

    public enum DockPosition { Top, Left, Right, Bottom, Floating, Tabbed }

    public class DockablePaneState
    {
        public DockPosition DockPosition { get; set; }
        public DockablePaneId TabBehind { get; set; }
    }

    public class DockablePaneProviderData
    {
        private object element; // no WPF type in a field (Mono)
        public FrameworkElement FrameworkElement { get { return (FrameworkElement)element; } set { element = value; } }
        public DockablePaneState InitialState { get; set; }
    }

    public class DockablePaneId
    {
        public DockablePaneId(Guid guid) { Guid = guid; }
        public Guid Guid { get; private set; }
        public override bool Equals(object obj) { var o = obj as DockablePaneId; return o != null && o.Guid == Guid; }
        public override int GetHashCode() { return Guid.GetHashCode(); }
    }

    public class DockablePane
    {
        internal DockablePane(DockablePaneId id, string title) { Id = id; Title = title; }
        public DockablePaneId Id { get; private set; }
        public string Title { get; private set; }
        public bool IsShown() { return shown; }
        public void Show() { shown = true; }
        public void Hide() { shown = false; }
        private bool shown;
    }

    public static class DockablePanes
    {
        public static class BuiltInDockablePanes
        {
            public static readonly DockablePaneId ProjectBrowser = new DockablePaneId(new Guid("B9B5E3C5-8D1F-4B4E-9D54-0A0C5F0E0001"));
            public static readonly DockablePaneId PropertiesPalette = new DockablePaneId(new Guid("B9B5E3C5-8D1F-4B4E-9D54-0A0C5F0E0002"));
        }
    }
}
