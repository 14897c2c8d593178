// Stand-in for Revit's TransactionGroup: groups transactions; RollBack restores the model as it was at Start.
using System;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class TransactionGroup : IDisposable
    {
        private readonly Document doc;
        private string name;
        private XElement snapshot;
        private TransactionStatus status = TransactionStatus.Uninitialized;

        public TransactionGroup(Document document) : this(document, null) { }
        public TransactionGroup(Document document, string name) { doc = document; this.name = name; }

        public TransactionStatus Start(string name) { this.name = name; return Start(); }

        public TransactionStatus Start()
        {
            if (status == TransactionStatus.Started) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction group has already been started.");
            snapshot = doc.ToXElement();
            return status = TransactionStatus.Started;
        }

        public TransactionStatus Commit() { return End(TransactionStatus.Committed); }
        public TransactionStatus Assimilate() { return End(TransactionStatus.Committed); }

        public TransactionStatus RollBack()
        {
            End(TransactionStatus.RolledBack);
            doc.Read(snapshot);
            doc.ChangeLog.Add("Transaction group \"" + name + "\" rolled back");
            return status;
        }

        private TransactionStatus End(TransactionStatus to)
        {
            if (status != TransactionStatus.Started) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction group has not been started.");
            return status = to;
        }

        public void Dispose() { if (status == TransactionStatus.Started) RollBack(); }
    }
}
