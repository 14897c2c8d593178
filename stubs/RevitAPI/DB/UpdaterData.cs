// Stand-in for Revit's UpdaterData: what changed in the transaction that triggered an updater.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class UpdaterData
    {
        private readonly Document doc;
        private readonly UpdaterId id;
        private readonly List<ElementId> added, modified, deleted;

        internal UpdaterData(Document doc, UpdaterId id, IEnumerable<int> added, IEnumerable<int> modified, IEnumerable<int> deleted)
        {
            this.doc = doc; this.id = id;
            this.added = added.Select(i => new ElementId(i)).ToList();
            this.modified = modified.Select(i => new ElementId(i)).ToList();
            this.deleted = deleted.Select(i => new ElementId(i)).ToList();
        }

        public Document GetDocument() { return doc; }
        public UpdaterId GetUpdaterId() { return id; }
        public ICollection<ElementId> GetAddedElementIds() { return added; }
        public ICollection<ElementId> GetModifiedElementIds() { return modified; }
        public ICollection<ElementId> GetDeletedElementIds() { return deleted; }

        public bool IsChangeTriggered(ElementId elementId, ChangeType changeType)
        {
            switch (changeType.kind)
            {
                case ChangeType.Kind.Addition: return added.Contains(elementId);
                case ChangeType.Kind.Deletion: return deleted.Contains(elementId);
                default: return modified.Contains(elementId) || added.Contains(elementId);
            }
        }
    }
}
