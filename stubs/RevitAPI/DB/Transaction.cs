// Stand-in for Revit's Transaction: Commit keeps the changes (updaters run first), RollBack restores the model as it was at Start.
using System;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public enum TransactionStatus { Uninitialized, Started, RolledBack, Committed, Pending, Error, Proceed }

    public class Transaction : IDisposable
    {
        private readonly Document doc;
        private string name;
        private TransactionStatus status = TransactionStatus.Uninitialized;
        internal XElement snapshot;

        public Transaction(Document document) : this(document, null) { }
        public Transaction(Document document, string name) { doc = document; this.name = name; }

        private FailureHandlingOptions failureHandlingOptions = new FailureHandlingOptions();
        public FailureHandlingOptions GetFailureHandlingOptions() { return failureHandlingOptions; }
        public void SetFailureHandlingOptions(FailureHandlingOptions options) { failureHandlingOptions = options; }

        public string GetName() { return name ?? "Transaction"; }
        public void SetName(string name) { this.name = name; }
        public TransactionStatus GetStatus() { return status; }
        public bool HasStarted() { return status == TransactionStatus.Started; }
        public bool HasEnded() { return status == TransactionStatus.Committed || status == TransactionStatus.RolledBack; }

        public TransactionStatus Start(string name) { this.name = name; return Start(); }

        public TransactionStatus Start()
        {
            if (name == null) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has no name.");
            if (status == TransactionStatus.Started) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has already been started.");
            doc.Begin(this);
            return status = TransactionStatus.Started;
        }

        public TransactionStatus Commit()
        {
            if (status != TransactionStatus.Started) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has not been started.");
            doc.End(this, true);
            // Committed is returned whenever End returns. In Revit, Commit can instead report
            // RolledBack or Pending when failure handling rolls back or defers the commit.
            return status = TransactionStatus.Committed;
        }

        public TransactionStatus RollBack()
        {
            if (status != TransactionStatus.Started) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transaction has not been started.");
            doc.End(this, false);
            return status = TransactionStatus.RolledBack;
        }

        /// <summary>A transaction still open when disposed is rolled back.</summary>
        public void Dispose()
        {
            if (status == TransactionStatus.Started) RollBack();
        }
    }
}
