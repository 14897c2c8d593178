// Stand-in for Revit's DocumentChangedEventArgs: raised after a transaction committed changes.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB.Events
{
    public class DocumentChangedEventArgs : RevitAPIEventArgs
    {
        private readonly Document doc;
        private readonly List<ElementId> added, modified, deleted;

        public DocumentChangedEventArgs(Document doc, IEnumerable<ElementId> added, IEnumerable<ElementId> modified, IEnumerable<ElementId> deleted)
        {
            this.doc = doc;
            this.added = added.ToList();
            this.modified = modified.ToList();
            this.deleted = deleted.ToList();
        }

        public Document GetDocument() { return doc; }
        public ICollection<ElementId> GetAddedElementIds() { return added; }
        public ICollection<ElementId> GetModifiedElementIds() { return modified; }
        public ICollection<ElementId> GetDeletedElementIds() { return deleted; }
    }
}
