// Stand-in for Revit's TransactionGroup: groups transactions into one undo step (Assimilate keeps them, RollBack undoes them).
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

        public TransactionStatus GetStatus() { return status; }
        public bool HasStarted() { return status == TransactionStatus.Started; }

        public TransactionStatus Start(string name) { this.name = name; return Start(); }

        public TransactionStatus Start()
        {
            if (doc.IsModifiable) throw new Autodesk.Revit.Exceptions.InvalidOperationException("A transaction group cannot start while a transaction is open.");
            snapshot = doc.ToXElement();
            return status = TransactionStatus.Started;
        }

        public TransactionStatus Assimilate() { return End(TransactionStatus.Committed); }
        public TransactionStatus Commit() { return End(TransactionStatus.Committed); }

        public TransactionStatus RollBack()
        {
            End(TransactionStatus.RolledBack);
            doc.Read(snapshot);
            return status;
        }

        private TransactionStatus End(TransactionStatus s)
        {
            if (status != TransactionStatus.Started) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction group has not been started.");
            return status = s;
        }

        public void Dispose() { if (status == TransactionStatus.Started) RollBack(); }
    }
}
