// Stand-in for Revit's TransactionGroup: groups transactions; RollBack (or Dispose while started) restores the model as it was at Start.
using System;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class TransactionGroup : IDisposable
    {
        private readonly Document doc;
        private XElement snapshot;
        private int logCount;
        private TransactionStatus status = TransactionStatus.Uninitialized;

        public TransactionGroup(Document document) { doc = document; }
        public TransactionGroup(Document document, string name) { doc = document; }

        public TransactionStatus Start(string name) { return Start(); }

        public TransactionStatus Start()
        {
            snapshot = doc.ToXElement();
            logCount = doc.ChangeLog.Count;
            return status = TransactionStatus.Started;
        }

        /// <summary>
        /// Both only set the status here. In Revit, Assimilate merges the group's transactions into
        /// one undo step, and Commit keeps them separate.
        /// </summary>
        public TransactionStatus Assimilate() { return status = TransactionStatus.Committed; }
        public TransactionStatus Commit() { return status = TransactionStatus.Committed; }

        public TransactionStatus RollBack()
        {
            doc.Read(snapshot);
            doc.ChangeLog.RemoveRange(logCount, doc.ChangeLog.Count - logCount);
            return status = TransactionStatus.RolledBack;
        }

        public bool HasStarted() { return status == TransactionStatus.Started; }
        public void Dispose() { if (status == TransactionStatus.Started) RollBack(); }
    }
}
