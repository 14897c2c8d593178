// Stand-in for Revit's DocumentChangedEventArgs: raised after a transaction committed changes.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB.Events
{
    public class DocumentChangedEventArgs : RevitAPIEventArgs
    {
        private readonly Document doc;
        private readonly List<ElementId> added, modified, deleted;

        internal DocumentChangedEventArgs(Document doc, IEnumerable<int> added, IEnumerable<int> modified, IEnumerable<int> deleted)
        {
            this.doc = doc;
            this.added = added.Select(i => new ElementId(i)).ToList();
            this.modified = modified.Select(i => new ElementId(i)).ToList();
            this.deleted = deleted.Select(i => new ElementId(i)).ToList();
        }

        public Document GetDocument() { return doc; }
        public ICollection<ElementId> GetAddedElementIds() { return added; }
        public ICollection<ElementId> GetModifiedElementIds() { return modified; }
        public ICollection<ElementId> GetDeletedElementIds() { return deleted; }
    }
}
