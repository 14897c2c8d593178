// Stand-in for Revit's TransactionGroup: groups transactions; RollBack restores the model as it was at Start, Commit/Assimilate keep it.
using System;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class TransactionGroup : IDisposable
    {
        private readonly Document doc;
        private string name;
        private TransactionStatus status = TransactionStatus.Uninitialized;
        private XElement snapshot;

        public TransactionGroup(Document document) : this(document, null) { }
        public TransactionGroup(Document document, string name) { doc = document; this.name = name; }

        public bool HasStarted() { return status == TransactionStatus.Started; }
        public TransactionStatus GetStatus() { return status; }
        public TransactionStatus Start(string name) { this.name = name; return Start(); }
        public TransactionStatus Start() { snapshot = doc.ToXElement(); return status = TransactionStatus.Started; }
        public TransactionStatus Commit() { return status = TransactionStatus.Committed; }
        public TransactionStatus Assimilate() { return status = TransactionStatus.Committed; }
        public TransactionStatus RollBack() { doc.Read(snapshot); return status = TransactionStatus.RolledBack; }
        public void Dispose() { if (status == TransactionStatus.Started) RollBack(); }
    }
}
