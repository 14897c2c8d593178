// Stand-in for Revit's ControlledApplication: the Application as an add-in sees it at startup.
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace Autodesk.Revit.ApplicationServices
{
    public class ControlledApplication
    {
        private readonly Application app;

        /// <summary>Stand-in only: wraps the session's Application.</summary>
        public ControlledApplication(Application application) { app = application; }

        public LanguageType Language { get { return app.Language; } }
        public string VersionNumber { get { return app.VersionNumber; } }
        public string VersionName { get { return app.VersionName; } }
        public string SharedParametersFilename { get { return app.SharedParametersFilename; } set { app.SharedParametersFilename = value; } }
        public Autodesk.Revit.Creation.Application Create { get { return app.Create; } }
        public DefinitionFile OpenSharedParameterFile() { return app.OpenSharedParameterFile(); }

        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened { add { app.DocumentOpened += value; } remove { app.DocumentOpened -= value; } }
        public event EventHandler<DocumentCreatedEventArgs> DocumentCreated { add { app.DocumentCreated += value; } remove { app.DocumentCreated -= value; } }
        public event EventHandler<DocumentChangedEventArgs> DocumentChanged { add { app.DocumentChanged += value; } remove { app.DocumentChanged -= value; } }
        public event EventHandler<DocumentClosingEventArgs> DocumentClosing { add { app.DocumentClosing += value; } remove { app.DocumentClosing -= value; } }
        public event EventHandler<DocumentSavedEventArgs> DocumentSaved { add { app.DocumentSaved += value; } remove { app.DocumentSaved -= value; } }
        public event EventHandler<DocumentSavedAsEventArgs> DocumentSavedAs { add { app.DocumentSavedAs += value; } remove { app.DocumentSavedAs -= value; } }
        public event EventHandler<FailuresProcessingEventArgs> FailuresProcessing { add { app.FailuresProcessing += value; } remove { app.FailuresProcessing -= value; } }
    }
}
