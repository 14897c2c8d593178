// Stand-in for Revit's UpdaterRegistry: registered updaters and their triggers; a committing transaction runs those whose triggers match its changes.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class UpdaterRegistry
    {
        private class Entry
        {
            public IUpdater Updater;
            public Document Document;
            public readonly List<KeyValuePair<ElementFilter, ChangeType>> Triggers = new List<KeyValuePair<ElementFilter, ChangeType>>();
        }

        private static readonly List<Entry> entries = new List<Entry>();

        private static Entry Find(UpdaterId id) { return entries.FirstOrDefault(e => e.Updater.GetUpdaterId().UpdaterGuid == id.UpdaterGuid); }

        public static void RegisterUpdater(IUpdater updater) { RegisterUpdater(updater, null); }
        /// <summary>
        /// isOptional is ignored here. In Revit it decides whether a document holding this
        /// updater's changes opens without a warning when the updater is missing.
        /// </summary>
        public static void RegisterUpdater(IUpdater updater, bool isOptional) { RegisterUpdater(updater, null); }

        public static void RegisterUpdater(IUpdater updater, Document document)
        {
            if (Find(updater.GetUpdaterId()) != null) throw new Autodesk.Revit.Exceptions.ArgumentException("The updater is already registered.");
            entries.Add(new Entry { Updater = updater, Document = document });
        }

        /// <summary>Whether documents saved with the updater's changes open without it silently: nothing to keep here.</summary>
        public static void SetIsUpdaterOptional(UpdaterId id, bool isOptional) { Must(id); }

        public static bool IsUpdaterRegistered(UpdaterId id) { return Find(id) != null; }
        public static void UnregisterUpdater(UpdaterId id) { entries.RemoveAll(e => e.Updater.GetUpdaterId().UpdaterGuid == id.UpdaterGuid); }

        private static Entry Must(UpdaterId id)
        {
            var e = Find(id);
            if (e == null) throw new Autodesk.Revit.Exceptions.ArgumentException("The updater is not registered.");
            return e;
        }

        public static void AddTrigger(UpdaterId id, ElementFilter filter, ChangeType change) { Must(id).Triggers.Add(new KeyValuePair<ElementFilter, ChangeType>(filter, change)); }
        public static void RemoveAllTriggers(UpdaterId id) { var e = Find(id); if (e != null) e.Triggers.Clear(); }

        /// <summary>Runs, inside the committing transaction, each updater whose triggers match its changes (once each, in registration order).</summary>
        internal static void Run(Document doc)
        {
            foreach (var entry in entries.ToList())
            {
                if (entry.Document != null && entry.Document != doc) continue;
                var a = new HashSet<int>(); var m = new HashSet<int>(); var d = new HashSet<int>();
                Func<int, ElementFilter, bool> pass = (i, f) => { var e = doc.Lookup(i); return e != null && f.Passes(e); };
                foreach (var t in entry.Triggers)
                {
                    var k = t.Value.kind;
                    if (k == ChangeType.Kind.Addition || k == ChangeType.Kind.Any) foreach (int i in doc.added) if (pass(i, t.Key)) a.Add(i);
                    if (k == ChangeType.Kind.Deletion || k == ChangeType.Kind.Any) foreach (int i in doc.deleted) d.Add(i);
                    // Any kind other than addition or deletion counts every modification of a
                    // passing element. Revit fires a geometry or parameter trigger only on that
                    // kind of change.
                    if (k != ChangeType.Kind.Addition && k != ChangeType.Kind.Deletion) foreach (int i in doc.modified) if (pass(i, t.Key)) m.Add(i);
                }
                if (a.Count + m.Count + d.Count == 0) continue;
                entry.Updater.Execute(new UpdaterData(doc, entry.Updater.GetUpdaterId(), a, m, d));
            }
        }
    }
}
