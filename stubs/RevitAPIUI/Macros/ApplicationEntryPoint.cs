// Stand-in for Revit's macro base Autodesk.Revit.UI.Macros.ApplicationEntryPoint: the host attaches it to the session (Initialize calls FinishInitialization, Close calls OnShutdown).
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI.Macros
{
    public abstract class ApplicationEntryPoint
    {
        private UIApplication uiapp;

        protected ApplicationEntryPoint() { }

        public UIApplication Application { get { return uiapp; } }
        public UIDocument ActiveUIDocument { get { return uiapp == null ? null : uiapp.ActiveUIDocument; } }
        public Document ActiveDocument { get { var d = ActiveUIDocument; return d == null ? null : d.Document; } }

        protected virtual string PrimaryCookie { get { return GetType().Name; } }
        protected virtual void FinishInitialization() { }
        protected virtual void OnShutdown() { }

        /// <summary>Stand-in only: attaches the macro module to the session, then FinishInitialization (as Revit does on load).</summary>
        public void Initialize(UIApplication application)
        {
            uiapp = application;
            FinishInitialization();
        }

        /// <summary>Stand-in only: unloads the module (OnShutdown).</summary>
        public void Close() { OnShutdown(); }
    }
}
