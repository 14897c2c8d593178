// Stand-in for Revit's Application (ApplicationServices): the session's documents, language, version, shared parameter file and document events.
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("RevitAPIUI")] // UIApplication raises its events with Raise

namespace Autodesk.Revit.ApplicationServices
{
    public class Application
    {
        internal readonly List<Document> documents = new List<Document>();

        /// <summary>Stand-in only: a session (the host and tests make one).</summary>
        public Application() { Create = new Autodesk.Revit.Creation.Application(); }

        /// <summary>The session language (settable here: the host takes it from its command line).</summary>
        public LanguageType Language { get; set; } = LanguageType.English_USA;
        public ProductType Product { get; set; } = ProductType.Revit;
        public string VersionNumber { get; set; } = "2020";
        public string VersionName { get { return "Autodesk Revit " + VersionNumber; } }
        public string VersionBuild { get { return VersionNumber + "0000_0000(x64)"; } }
        public string Username { get; set; } = Environment.UserName;
        public string SharedParametersFilename { get; set; } = "";
        public Autodesk.Revit.Creation.Application Create { get; private set; }
        public double AngleTolerance { get { return System.Math.PI / 1800; } }
        public double VertexTolerance { get { return 0.0005233832795; } }

        /// <summary>The open documents, linked models included.</summary>
        public DocumentSet Documents
        {
            get { var set = new DocumentSet(); foreach (var d in documents) set.Insert(d); return set; }
        }

        public event EventHandler<DocumentOpenedEventArgs> DocumentOpened;
        public event EventHandler<DocumentCreatedEventArgs> DocumentCreated;
        public event EventHandler<DocumentClosingEventArgs> DocumentClosing;
        public event EventHandler<DocumentSavedEventArgs> DocumentSaved;
        public event EventHandler<DocumentSavedAsEventArgs> DocumentSavedAs;
        public event EventHandler<FailuresProcessingEventArgs> FailuresProcessing;
        public event EventHandler<DocumentChangedEventArgs> DocumentChanged;

        /// <summary>Opens a model file; raises DocumentOpened.</summary>
        public Document OpenDocumentFile(string fileName)
        {
            var d = Document.Open(fileName, this);
            documents.Add(d);
            // its linked models open with it
            foreach (var link in new FilteredElementCollector(d).OfClass(typeof(RevitLinkInstance))) ((RevitLinkInstance)link).GetLinkDocument();
            Raise(DocumentOpened, this, new DocumentOpenedEventArgs(d));
            return d;
        }

        /// <summary>A new project from a template model file (an empty one when there is none); raises DocumentCreated.</summary>
        public Document NewProjectDocument(string templateFileName)
        {
            var d = System.IO.File.Exists(templateFileName ?? "") ? Document.Open(templateFileName, this) : Document.FromXml("<RevitModel/>", this);
            documents.Add(d);
            Raise(DocumentCreated, this, new DocumentCreatedEventArgs(d));
            return d;
        }

        public DefinitionFile OpenSharedParameterFile()
        {
            if (string.IsNullOrEmpty(SharedParametersFilename) || !System.IO.File.Exists(SharedParametersFilename)) return null;
            return new DefinitionFile(SharedParametersFilename);
        }

        internal void Saved(Document d, bool savedAs)
        {
            if (savedAs) Raise(DocumentSavedAs, this, new DocumentSavedAsEventArgs(d));
            else Raise(DocumentSaved, this, new DocumentSavedEventArgs(d));
        }

        /// <summary>Hands the commit's warnings to the FailuresProcessing handlers; what they leave undeleted is printed.</summary>
        internal void ProcessFailures(List<FailureMessageAccessor> failures)
        {
            if (failures.Count == 0) return;
            Raise(FailuresProcessing, this, new FailuresProcessingEventArgs(new FailuresAccessor(failures)));
            foreach (var f in failures) Console.WriteLine("[Warning] duplicate instances: " + string.Join(", ", f.GetFailingElementIds()));
        }

        internal void Changed(DocumentChangedEventArgs args)
        {
            Raise(DocumentChanged, this, args);
        }

        internal void Closing(Document d)
        {
            Raise(DocumentClosing, this, new DocumentClosingEventArgs(d));
            documents.Remove(d);
        }

        /// <summary>Raises an event as Revit does: a handler's exception stays with its add-in (printed) and the other handlers and the caller go on.</summary>
        internal static void Raise<T>(EventHandler<T> handlers, object sender, T args)
        {
            if (handlers == null) return;
            foreach (EventHandler<T> h in handlers.GetInvocationList())
                try { h(sender, args); }
                catch (Exception ex) { Console.WriteLine("[Event] " + h.Method.DeclaringType + "." + h.Method.Name + " failed: " + ex.GetType().Name + ": " + ex.Message); }
        }
    }
}
