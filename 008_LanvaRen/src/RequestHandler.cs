/*
 * Carries out the add-in's Revit work each time its external event is raised. Execute takes the
 * pending ExchangeRequest and dispatches on its id, moving data between generic-model family
 * instances and the CAx_Openings and CAx_Families tables of the SQLite file at
 * App.ThisApp.FileName. Export, import and comment jobs run as chains: a setup step re-queues the
 * request under a per-item id. Each later call handles the first list entry, removes it and raises
 * the event again until the list is empty, then closes the job. Static import counters and a
 * duplicate-instance map, filled by FailuresProcessor, carry state between these calls.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;

using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.DB.Visual;
using Autodesk.Revit.ApplicationServices;

using log4net;

using LanvaRen.Resources;
using VelvaTro_Utils;

namespace LanvaRen
{
    /// <summary>
    /// Most helpers here are static and share the static counters and duplicate map below. The
    /// instance itself holds only the Request that Execute reads. Revit API calls are made only
    /// from Execute or from helpers it calls.
    /// </summary>
    public class RequestHandler : IExternalEventHandler
    {
        // the request object
        public Request Request { get; } = new Request();

        private const double FT2MM = 304.8;
        private const double EPS = 1.0e-7;

        private Data m_data = new Data();

        private static readonly ILog log =
          LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Import tallies for deleted, created and modified elements. They are reset at import
        /// setup. CreateElement adds to them on each chained ImportElement call, directly or by
        /// passing them by ref into InsertDatabaseRow and UpdateDatabaseRow. The summary message
        /// shows them once the list is empty. They are static because setup, items and the closing
        /// step each run in a separate Execute call.
        /// </summary>
        private static int I_del;
        private static int I_new;
        private static int I_mod;

        /// <summary>
        /// Filled by FailuresProcessor from duplicate-instance failures during an import, mapping
        /// the first failing element id to the second. The closing ImportElement step treats each
        /// key as the element already in the model and each value as the element the import
        /// created. It is cleared at import setup, so entries from every item step accumulate until
        /// the end.
        /// </summary>
        private static Dictionary<ElementId, ElementId> overlappingElements = new Dictionary<ElementId, ElementId>();

        /// <summary>
        /// Pops one entry from Item1 of the tuple on top of SelStack and reports whether entries
        /// remain. With two entries, the first call leaves one and returns true; the second leaves
        /// none and returns false. The Document argument is not read.
        /// </summary>
        public static RequestHandlerFunction WriteFamilyToDb = new RequestHandlerFunction(
                    delegate (Document doc, ExchangeRequest xrequest)
                    {
                        xrequest.SelStack.Peek().Item1.Pop();
                        if (!xrequest.SelStack.Peek().Item1.Any<object>()) return false;
                        else return true;
                    });

        /// <summary>
        /// Same pop-and-test as WriteFamilyToDb: one entry is removed from Item1 of the top
        /// SelStack tuple, and the result is true while entries remain.
        /// </summary>
        public static RequestHandlerFunction WriteElementToDb = new RequestHandlerFunction(
                    delegate (Document doc, ExchangeRequest xrequest)
                    {
                        xrequest.SelStack.Peek().Item1.Pop();
                        if (!xrequest.SelStack.Peek().Item1.Any<object>()) return false;
                        else return true;
                    });

        /// <summary>
        /// Revit asks the handler for this name; the text comes from the VelvaTro resource class.
        /// </summary>
        public string GetName()
        {
            return VelvaTro.RequestHandlerName;
        }
        /// <summary>
        /// Execute method invoked by Revit when an ExternalEvent instance
        /// based on this class is raised.
        /// </summary>
        /// <param name="uiapp">Access to the Revit application object.</param>
        public void Execute(UIApplication uiapp)
        {
            try
            {
                // The document is read from ActiveUIDocument on every call, so each step of a
                // chain works on whatever document is active when Revit runs the event.
                UIDocument uidoc = uiapp.ActiveUIDocument;
                Autodesk.Revit.ApplicationServices.Application app = uiapp.Application;
                Document doc = uidoc.Document;

                // Take hands over the request queued by the last MakeXRequest. In a chain this is
                // the same ExchangeRequest object each time, with its list one entry shorter per
                // step and ReqId switched by the setup step.
                ExchangeRequest xrequest = Request.Take();

                // Only the import setup uses this local copy of the path, for the missing-element
                // reset and the backup copy; other steps read App.ThisApp.FileName again.
                String FileName = App.ThisApp.FileName;
                RequestId request = xrequest.ReqId;

                switch (request)
                {
                    case RequestId.None:
                        {
                            // no request at this time -> we can delay
                            return;
                        }
                    case RequestId.ExportElementsToDatabase:
                        {
                            // Each database step opens its own connection to the SQLite file. The
                            // using blocks dispose the command and connection when the step ends,
                            // including when break leaves the case early.
                            using (SQLiteConnection cn = new SQLiteConnection(
                            String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                            App.ThisApp.FileName)))
                            {
                                using (SQLiteCommand cmd = new SQLiteCommand(cn))
                                {

                                    cn.Open();

                                    // A cancel that is pending before setup ends the export here.
                                    // The flag is reset so the next export starts clean, no family
                                    // is written and no ExportElement step is queued.
                                    if (App.CancelExport)
                                    {
                                        App.CancelExport = false;
                                        break;
                                    }

                                    // get table columns CAx_Openings
                                    DataTable table = new DataTable();
                                    try
                                    {
                                        cmd.CommandText = "PRAGMA table_info(CAx_Openings);";
                                        SQLiteDataAdapter sda = new SQLiteDataAdapter(cmd);
                                        sda.Fill(table);
                                    }
                                    catch (Exception exc)
                                    {
                                        Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                        Trace.Indent();
                                        Trace.WriteLine(exc.StackTrace);
                                        Trace.Unindent();
                                        Trace.Flush();
                                    }
                                    List<String> columnNames = table.AsEnumerable()
                                                            .Select(r => r["name"].ToString()).ToList();

                                    // Family files for the selected instances are stored in
                                    // CAx_Families inside this same Execute call, before any
                                    // element row is written; this call also drives the write
                                    // progress bar.
                                    WriteFamiliesToDatabase(doc, cmd, xrequest.SelListe);

                                    // The bar is switched from the family phase, where it showed a
                                    // percentage, to a count of elements with the list length as
                                    // its maximum.
                                    App.ThisApp.MyOTWriteForm.WriteProgressBar.Value = 0;
                                    App.ThisApp.MyOTWriteForm.WriteProgressBar.Maximum = xrequest.SelListe.Count;

                                    // TimeStamp is taken once here. Every ExportElement step
                                    // writes it as LastWrite and the closing step writes it as
                                    // UserTime, so all rows of one export share the same time.
                                    App.TimeStamp = DateTime.Now;
                                    // The same request object is switched to the per-element step.
                                    // IntValue keeps the starting count so each step can compute
                                    // its progress as IntValue minus the remaining count.
                                    xrequest.ReqId = RequestId.ExportElement;
                                    xrequest.IntValue = xrequest.SelListe.Count;
                                    // Queue the request and raise the event. Revit runs Execute
                                    // again only after this call has returned, which starts the
                                    // ExportElement chain.
                                    App.ThisApp.MyHandler.Request.MakeXRequest(xrequest);
                                    App.ThisApp.MyExEvent.Raise();
                                }
                            }
                            break;
                        }

                    case RequestId.ExportElement:
                        {
                            // A cancel is checked at the start of each step. The flag is reset and
                            // no further event is raised, so the remaining items stay unexported
                            // and no UserLog row is written.
                            if (App.CancelExport)
                            {
                                App.CancelExport = false;
                                break;
                            }

                            try
                            {
                                // One item per Execute call: the first entry is exported, removed
                                // and the request re-queued before progress is updated. Example:
                                // with IntValue 10, after the first step 9 entries remain, so i is
                                // 1 and the bar and text show 1 of 10.
                                if (xrequest.SelListe.Any<DataItem>())
                                {
                                    // ExportElement opens and commits its own connection per item,
                                    // so an item written in an earlier step stays written if a
                                    // later step fails.
                                    ExportElement(doc, xrequest.SelListe.ElementAt(0));
                                    xrequest.SelListe.RemoveAt(0);
                                    // The raised event runs only after this Execute returns, so
                                    // reading xrequest for progress after Raise still sees this
                                    // step's values.
                                    App.ThisApp.MyHandler.Request.MakeXRequest(xrequest);
                                    App.ThisApp.MyExEvent.Raise();
                                    int i = xrequest.IntValue - xrequest.SelListe.Count;
                                    App.ThisApp.MyOTWriteForm.WriteProgressBar.Value = i;
                                    App.ThisApp.MyOTWriteForm.SetInfoText(String.Format(VelvaTro.ElementsCreated, i, xrequest.IntValue));

                                }
                                else
                                {
                                    // save user info
                                    using (SQLiteConnection cn = new SQLiteConnection(
                                     String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                     App.ThisApp.FileName)))
                                    {
                                        using (SQLiteCommand cmd = new SQLiteCommand(cn))
                                        {
                                            cn.Open();

                                            // With the list empty the export is complete, and a
                                            // UserLog row is inserted inside its own transaction.
                                            SQLiteTransaction transaction = cn.BeginTransaction();

                                            // The write form reloads its database view here, after
                                            // BeginTransaction and before the UserLog insert.
                                            App.ThisApp.MyOTWriteForm.RefreshDb_Click(null, null);

                                            // Export rows carry Is_TgaUser true and import rows
                                            // false. UserTime is the timestamp taken at export
                                            // setup.
                                            Dictionary<string, object> userInfos = new Dictionary<string, object>()
                                            {
                                                { "Is_TgaUser", true },
                                                {"UserTime", App.TimeStamp}
                                            };

                                            cmd.Transaction = transaction;
                                            SQLiteHelper sqlitehelper = new SQLiteHelper(cmd);
                                            // The command carries the transaction set above, so
                                            // the inserted row is written to the file only on
                                            // Commit.
                                            sqlitehelper.Insert("UserLog", userInfos, prefetch: false);

                                            transaction.Commit();

                                            // An owner form with TopMost set keeps the message box
                                            // in front of Revit's window; the form itself is never
                                            // shown.
                                            using (var msgbx = new Form() { TopMost = true })
                                            {
                                                MessageBox.Show(msgbx, VelvaTro.AllExported, VelvaTro.ExportElements);
                                            }
                                        }
                                    }
                                }
                            }
                            catch (SQLiteException exc)
                            {
                                // Only SQLite errors are handled here. Any other exception leaves
                                // this case after the finally block below has run and is traced by
                                // the outer catch.
                                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                Trace.Indent();
                                Trace.WriteLine(exc.StackTrace);
                                Trace.Unindent();
                                Trace.Flush();
                            }
                            finally
                            {
                                // This runs after every ExportElement step, not only the last:
                                // each time it detaches FailuresProcessor and re-adds the
                                // selection-changed handler.
                                app.FailuresProcessing -= FailuresProcessor;
                                App.ThisApp.addSelectionChangedEvent();
                            }

                            break;

                        }
                    case RequestId.ImportElementsFromDatabase:
                        {

                            // read from database the imported family instances
                            // search project for family type
                            // load family from data base if not in project
                            // create the family instance
                            try
                            {
                                using (SQLiteConnection cn = new SQLiteConnection(
                                       String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                       App.ThisApp.FileName)))
                                {
                                    using (SQLiteCommand cmd = new SQLiteCommand(cn))
                                    {

                                        cn.Open();

                                        // get table columns CAx_Openings
                                        DataTable table = new DataTable();
                                        try
                                        {
                                            cmd.CommandText = "PRAGMA table_info(CAx_Openings);";
                                            SQLiteDataAdapter sda = new SQLiteDataAdapter(cmd);
                                            sda.Fill(table);

                                        }
                                        catch (Exception exc)
                                        {
                                            Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                            Trace.Indent();
                                            Trace.WriteLine(exc.StackTrace);
                                            Trace.Unindent();
                                            Trace.Flush();
                                        }

                                        App.TimeStamp = DateTime.Now;

                                        List<String> columnNames = table.AsEnumerable()
                                                                .Select(r => r["name"].ToString()).ToList();

                                        HashSet<String> createdElements = new HashSet<string>();

                                        var deletedItems = new List<DataItem>();

                                        // The counters restart for each import. The chained
                                        // ImportElement steps add to them, and the closing step
                                        // reports them.
                                        I_del = 0;
                                        I_new = 0;
                                        I_mod = 0;

                                        // An item counts as deleted in the model when it records
                                        // an imported element but no element with that unique id
                                        // exists any more. Recording an imported element means
                                        // ImportedUniqueId differs from the Guid.Empty string;
                                        // items never imported keep that string and are skipped.
                                        foreach (DataItem dataItem in xrequest.SelListe)
                                        {
                                            Element famInst = doc.GetElement(dataItem.ImportedUniqueId as string);
                                            if (dataItem.ImportedUniqueId != Guid.Empty.ToString() && famInst == null)
                                            {
                                                deletedItems.Add(dataItem);
                                            }
                                        }

                                        // If any items are missing, the user is asked whether to
                                        // reset them. Yes clears their links in the database and
                                        // ends this request without importing anything. No
                                        // continues with the import and the list unchanged.
                                        if (deletedItems.Count > 0)
                                        {
                                            var msg1 = String.Format(VelvaTro.ElementsNotFoundMsg, deletedItems.Count);
                                            var result1 = MessageBox.Show(msg1, VelvaTro.ElementsNotFoundMsg,
                                                                           MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk);

                                            if (result1 == DialogResult.Yes)
                                            {
                                                // The reset runs only while the database file
                                                // exists; the read form is refreshed either way.
                                                if (File.Exists(FileName))
                                                {
                                                    // change database
                                                    SQLiteHelper sqlitehelper = new SQLiteHelper(cmd);

                                                    // Each reset sets ImportedUniqueId back to the
                                                    // Guid.Empty string and LastRead to
                                                    // DateTime.MinValue, keyed by ExportedUniqueId. The
                                                    // row then carries the same markers that
                                                    // GetElementParameterValues gives an item that was
                                                    // never imported.
                                                    foreach (var dataItem in deletedItems)
                                                    {
                                                        Dictionary<string, object> dataDbx = new Dictionary<string, object>()
                                                        {
                                                         {"ImportedUniqueId", Guid.Empty.ToString()},
                                                         {"LastRead", DateTime.MinValue }
                                                        };

                                                        sqlitehelper.Update("CAx_Openings", dataDbx, whereExpression: "ExportedUniqueId",
                                                                             dataItem.DataDict["ExportedUniqueId"]);
                                                    }
                                                }

                                                // break ends the request before the selection
                                                // handler is removed or FailuresProcessor is
                                                // attached, so nothing has to be restored on this
                                                // path.
                                                App.ThisApp.MyOTReadForm.SyncWithDB();
                                                break;
                                            }


                                        }
                                        // Selection handling is suspended for the whole import
                                        // chain and resumed when the list is finished or a step fails.
                                        App.ThisApp.removeSelectionChangedEvent();

                                        // FailuresProcessor stays attached across all chained
                                        // ImportElement steps, so duplicate-instance warnings
                                        // raised by each created element are recorded. The chain's
                                        // cancel, end and error paths detach it again.
                                        app.FailuresProcessing += FailuresProcessor;

                                        HashSet<String> fileNames = new HashSet<String>();

                                        // The read bar counts items. Its Maximum is the starting
                                        // list length, which the ImportElement progress formula
                                        // uses.
                                        App.ThisApp.MyOTReadForm.ReadProgressBar.Value = 0;
                                        App.ThisApp.MyOTReadForm.ReadProgressBar.Maximum = xrequest.SelListe.Count;

                                        // Families missing from the project are loaded from
                                        // CAx_Families before any element is created, so that
                                        // CreateElement can find their symbols. After the call,
                                        // fileNames still holds the names that could not be
                                        // loaded.
                                        LoadCAxFamilies(doc, cmd, fileNames, xrequest.SelListe);

                                        // The map is cleared only here, at setup, so duplicates
                                        // recorded in every item step stay until the closing
                                        // ImportElement step reads them.
                                        overlappingElements.Clear();

                                        // Before the import changes the database, a copy with an
                                        // _org suffix is made next to it. For example, a file
                                        // data.db is copied to data_org.db.
                                        if (File.Exists(FileName))
                                        {
                                            String dirName = Path.GetDirectoryName(FileName);
                                            String fileName = Path.GetFileNameWithoutExtension(FileName);
                                            String ext = Path.GetExtension(FileName);
                                            String copyFileName = Path.Combine(dirName, fileName) + "_org" + ext;

                                            // A read-only flag left on the previous copy would
                                            // make the overwriting File.Copy throw, so the flag is
                                            // cleared first. The fresh copy is marked read-only
                                            // again below.
                                            if (File.Exists(copyFileName))
                                            {
                                                FileInfo fileInfo = new FileInfo(copyFileName);
                                                // remove readOnly Flag, if set
                                                File.SetAttributes(copyFileName, fileInfo.Attributes & ~FileAttributes.ReadOnly);
                                            }

                                            File.Copy(FileName, copyFileName, true);

                                            // set File to ReadOnly
                                            FileInfo finfo = new FileInfo(copyFileName);
                                            File.SetAttributes(copyFileName, finfo.Attributes | FileAttributes.ReadOnly);
                                        }

                                        // With items left the chain starts. With an empty list
                                        // nothing is imported, and the two handlers changed above
                                        // are restored at once.
                                        if (xrequest.SelListe.Any<DataItem>())
                                        {
                                            // TimeStamp is taken again here, so the rows written
                                            // by the item steps (LastRead) and the closing UserLog
                                            // row use the time the chain started.
                                            App.TimeStamp = DateTime.Now;
                                            xrequest.ReqId = RequestId.ImportElement;
                                            xrequest.IntValue = xrequest.SelListe.Count;
                                            App.ThisApp.MyHandler.Request.MakeXRequest(xrequest);
                                            App.ThisApp.MyExEvent.Raise();
                                        }
                                        else
                                        {
                                            app.FailuresProcessing -= FailuresProcessor;
                                            App.ThisApp.addSelectionChangedEvent();
                                        }

                                    }
                                }
                            }
                            catch (Exception exc)
                            {
                                // A setup failure restores the failure handler and the selection
                                // handler before the error is traced, so the chain does not leave
                                // them changed.
                                app.FailuresProcessing -= FailuresProcessor;
                                App.ThisApp.addSelectionChangedEvent();
                                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                Trace.Indent();
                                Trace.WriteLine(exc.StackTrace);
                                Trace.Unindent();
                                Trace.Flush();


                            }
                            break;
                        }

                    case RequestId.ImportElement:
                        {

                            // Cancel is checked once per step. The flag is reset and both handlers
                            // restored. Elements already created and their database links stay in
                            // place, and no summary or UserLog row is produced.
                            if (App.CancelImport)
                            {
                                App.CancelImport = false;
                                app.FailuresProcessing -= FailuresProcessor;
                                App.ThisApp.addSelectionChangedEvent();
                                break;
                            }

                            try
                            {
                                if (xrequest.SelListe.Any<DataItem>())
                                {
                                    // CreateElement deletes, creates or updates one element
                                    // according to the item's RowType. Its Revit transactions
                                    // commit inside the call, and that is when FailuresProcessor
                                    // may record a duplicate.
                                    CreateElement(uidoc, xrequest.SelListe.ElementAt(0));
                                    xrequest.SelListe.RemoveAt(0);
                                    App.ThisApp.MyHandler.Request.MakeXRequest(xrequest);
                                    App.ThisApp.MyExEvent.Raise();
                                    // Progress for step i of IntValue: while i is below IntValue
                                    // the bar shows i modulo Maximum minus 0.5, otherwise
                                    // IntValue. Example: with IntValue and Maximum both 10, after
                                    // the third step i is 3 and the bar shows 2.5; after the tenth
                                    // step i equals IntValue and the bar shows 10.
                                    int i = xrequest.IntValue - xrequest.SelListe.Count;
                                    App.ThisApp.MyOTReadForm.ReadProgressBar.Value =
                                        i < xrequest.IntValue ? i % App.ThisApp.MyOTReadForm.ReadProgressBar.Maximum - 0.5 : xrequest.IntValue;
                                    App.ThisApp.MyOTReadForm.SetInfoText(String.Format(VelvaTro.ElementsCreated, i, xrequest.IntValue));
                                }
                                else
                                {

                                    // save user info
                                    using (SQLiteConnection cn = new SQLiteConnection(
                                    String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                    App.ThisApp.FileName)))
                                    {
                                        using (SQLiteCommand cmd = new SQLiteCommand(cn))
                                        {

                                            cn.Open();

                                            // Once every item is processed, a UserLog row with
                                            // Is_TgaUser false records the import at the timestamp
                                            // taken when the chain started.
                                            SQLiteTransaction transaction = cn.BeginTransaction();

                                            Dictionary<string, object> userInfos = new Dictionary<string, object>()
                                            {
                                                { "Is_TgaUser", false },
                                                {"UserTime", App.TimeStamp}
                                            };

                                            cmd.Transaction = transaction;
                                            SQLiteHelper sqlitehelper = new SQLiteHelper(cmd);
                                            sqlitehelper.Insert("UserLog", userInfos, prefetch: false);

                                            transaction.Commit();
                                        }
                                    }

                                    // adjust overlapping elements
                                    if (overlappingElements.Any())
                                    {
                                        // Duplicates found during the import are offered for
                                        // cleanup. Yes deletes the created element of every pair.
                                        // No first points the database rows at the elements
                                        // already in the model and then deletes the created ones.
                                        // After Yes, the rows still name the deleted elements, so
                                        // the next import's missing-element check reports them.
                                        using (var msgbx1 = new Form() { TopMost = true })
                                        {
                                            DialogResult result = MessageBox.Show(msgbx1,
                                               String.Format(VelvaTro.ResultMsg,
                                                             overlappingElements.Count), VelvaTro.OverlappingElements,
                                               MessageBoxButtons.YesNo, MessageBoxIcon.Warning);

                                            // One Revit transaction wraps either deletion. It is
                                            // committed even when the database update fails and
                                            // nothing is deleted.
                                            using (Autodesk.Revit.DB.Transaction t = new Transaction(doc))
                                            {
                                                t.Start("overlapping elements");
                                                if (result == DialogResult.Yes)
                                                {
                                                    // delete family instances 
                                                    doc.Delete(overlappingElements.Values);
                                                }
                                                else
                                                {
                                                    // set importedElem = exportedElem
                                                    bool dbUpdated = false;
                                                    using (SQLiteConnection cn = new SQLiteConnection(
                                                    String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                                    App.ThisApp.FileName)))
                                                    {
                                                        using (SQLiteCommand cmd = new SQLiteCommand(cn))
                                                        {
                                                            cn.Open();
                                                            SQLiteTransaction transaction = cn.BeginTransaction();
                                                            try
                                                            {
                                                                cmd.Transaction = transaction;
                                                                // Each pair rewrites rows that point at the created
                                                                // element so that they point at the element already
                                                                // there. The statement is prepared once and executed
                                                                // per pair inside one SQLite transaction, which is
                                                                // rolled back as a whole on error.
                                                                cmd.CommandText = "UPDATE [CAx_Openings] SET ImportedUniqueId=@impUid WHERE ImportedUniqueId=@newUid";
                                                                cmd.Prepare();

                                                                foreach (KeyValuePair<ElementId, ElementId> pair in overlappingElements)
                                                                {
                                                                    // The key is treated as the existing element and the
                                                                    // value as the created one, in the order
                                                                    // FailuresProcessor stored them.
                                                                    Element expElement = doc.GetElement(pair.Key);
                                                                    Element impElement = doc.GetElement(pair.Value);
                                                                    cmd.Parameters.AddWithValue("@newUid", impElement.UniqueId.ToString());
                                                                    cmd.Parameters.AddWithValue("@impUid", expElement.UniqueId.ToString());
                                                                    cmd.ExecuteNonQuery();
                                                                }
                                                                transaction.Commit();
                                                                dbUpdated = true;
                                                            }
                                                            catch (Exception exc)
                                                            {
                                                                transaction.Rollback();
                                                                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                                                Trace.Indent();
                                                                Trace.WriteLine(exc.StackTrace);
                                                                Trace.Unindent();
                                                                Trace.Flush();
                                                            }
                                                            finally
                                                            {
                                                                cn.Close();
                                                            }
                                                        }
                                                    }
                                                    // delete imported FamilyInstances once the database points at the existing ones
                                                    if (dbUpdated)
                                                    {
                                                        doc.Delete(overlappingElements.Values);
                                                    }
                                                }
                                                t.Commit();
                                                // At this point the import is complete, so
                                                // CancelImport is reset and the read form's cancel
                                                // button disabled; this happens only on the
                                                // duplicate path.
                                                App.CancelImport = false;
                                                App.ThisApp.MyOTReadForm.Button_cancelImport.IsEnabled = false;
                                            }
                                        }
                                    }

                                    // SyncWithDB reloads the read form so that it shows the links
                                    // written during the import.
                                    App.ThisApp.MyOTReadForm.SyncWithDB();

                                    using (var msgbx = new Form() { TopMost = true })
                                    {
                                        // The summary shows deleted, created, modified and
                                        // duplicate counts. The duplicate count is read after any
                                        // deletion above, because the map itself is not cleared
                                        // here.
                                        MessageBox.Show(msgbx, String.Format(VelvaTro.ResultMsg2,
                            I_del, I_new, I_mod, overlappingElements.Count), "Elemente importiert");
                                    }

                                    // A text file OT_Message.txt in the add-in directory is shown
                                    // verbatim after every completed import whenever it exists.
                                    var uniqueFilePath = Path.Combine(App.AddinDirectory, "OT_Message.txt");

                                    if (File.Exists(uniqueFilePath))
                                    {
                                        var data = File.ReadAllText(uniqueFilePath);
                                        Util.InfoMsg("Geänderte Elemente Prüfen", data, MessageBoxButtons.OK);
                                    }

                                    // The chain is finished, so the failure handler is detached,
                                    // the bar returns to zero and selection handling resumes.
                                    app.FailuresProcessing -= FailuresProcessor;

                                    App.ThisApp.MyOTReadForm.ReadProgressBar.Value = 0;
                                    App.ThisApp.addSelectionChangedEvent();

                                }
                            }
                            catch (Exception exc)
                            {
                                // An error in this step restores both handlers and is traced. If
                                // the error happens after Raise, the next step has already been
                                // queued.
                                app.FailuresProcessing -= FailuresProcessor;
                                App.ThisApp.addSelectionChangedEvent();
                                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                Trace.Indent();
                                Trace.WriteLine(exc.StackTrace);
                                Trace.Unindent();
                                Trace.Flush();
                            }
                            break;
                        }

                    case RequestId.AdjustComments:
                        // The AdjustComment chain starts only when the list has items, with
                        // IntValue holding the count for progress.
                        if (xrequest.SelListe.Any<DataItem>())
                        {
                            App.TimeStamp = DateTime.Now;
                            xrequest.ReqId = RequestId.AdjustComment;
                            xrequest.IntValue = xrequest.SelListe.Count;
                            App.ThisApp.MyHandler.Request.MakeXRequest(xrequest);
                            App.ThisApp.MyExEvent.Raise();
                        }

                        foreach (DataItem dataItem in xrequest.SelListe)
                        {
                            Element famInst = doc.GetElement(dataItem.ImportedUniqueId as string);
                            if (dataItem.ImportedUniqueId != Guid.Empty.ToString())
                            {
                            }
                        }

                        break;


                    case RequestId.AdjustComment:
                        {
                            // A pending import cancel ends this chain. No handler needs restoring,
                            // because the comment chain never changes any.
                            if (App.CancelImport) break;

                            try
                            {
                                if (xrequest.SelListe.Any<DataItem>())
                                {
                                    // One item per step, as in the other chains. Progress uses the
                                    // import formula on the exchange form's bar; for example, step
                                    // 4 of 8 shows 3.5 when that bar's Maximum is 8.
                                    AdjustCommentParameter(uidoc, xrequest.SelListe.ElementAt(0));
                                    xrequest.SelListe.RemoveAt(0);
                                    App.ThisApp.MyHandler.Request.MakeXRequest(xrequest);
                                    App.ThisApp.MyExEvent.Raise();
                                    int i = xrequest.IntValue - xrequest.SelListe.Count;
                                    App.ThisApp.MyOTXchangeForm.ReadProgressBar.Value =
                                        i < xrequest.IntValue ? i % App.ThisApp.MyOTXchangeForm.ReadProgressBar.Maximum - 0.5 : xrequest.IntValue;
                                    App.ThisApp.MyOTXchangeForm.SetInfoText(String.Format(VelvaTro.ElementsCreated, i, xrequest.IntValue));
                                }
                            }
                            catch (Exception exc)
                            {
                                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                Trace.Indent();
                                Trace.WriteLine(exc.StackTrace);
                                Trace.Unindent();
                                Trace.Flush();
                            }
                            break;
                        }
                    case RequestId.GetDataValues:
                        {
                            // Collects every generic-model family instance in the document,
                            // skipping element types, and turns those whose type is marked CAx_KZ
                            // AUSSP into DataItems. A visible write form takes precedence over the
                            // read form, and the same choice decides which form is synchronized
                            // afterwards.
                            using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                            {
                                ICollection<ElementId> collection = collector
                                .WhereElementIsNotElementType()
                                .OfCategory((BuiltInCategory)Category.GetCategory(doc, BuiltInCategory.OST_GenericModel).Id.IntegerValue)
                                .OfClass(typeof(FamilyInstance))
                                .ToElementIds();

                                // TimeStamp is set just before reading, and
                                // GetElementParameterValues stores it as every item's LastWrite.
                                App.TimeStamp = DateTime.Now;

                                List<DataItem> lDataItems = GetElementParameterValues(doc, collection);

                                if (App.ThisApp.MyOTWriteForm != null &&
                                    App.ThisApp.MyOTWriteForm.IsVisible)
                                {
                                    App.ThisApp.MyOTWriteForm.ReadParameterData(lDataItems);
                                }
                                else
                                {
                                    if (App.ThisApp.MyOTReadForm != null &&
                                        App.ThisApp.MyOTReadForm.IsVisible)
                                        App.ThisApp.MyOTReadForm.ReadParameterData(lDataItems);
                                }
                            }
                            if (App.ThisApp.MyOTWriteForm != null &&
                               App.ThisApp.MyOTWriteForm.IsVisible)
                            {
                                App.ThisApp.MyOTWriteForm.SyncWithDB();
                            }
                            else
                            {
                                if (App.ThisApp.MyOTReadForm != null &&
                                    App.ThisApp.MyOTReadForm.IsVisible)
                                    App.ThisApp.MyOTReadForm.SyncWithDB();
                            }
                            break;
                        }

                    // Same steps as GetDataValues: the model values are read again, passed to the
                    // visible form, and that form's SyncWithDB is called.
                    case RequestId.SyncWithDB:
                        {
                            using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                            {
                                ICollection<ElementId> collection = collector
                                .WhereElementIsNotElementType()
                                .OfCategory((BuiltInCategory)Category.GetCategory(doc, BuiltInCategory.OST_GenericModel).Id.IntegerValue)
                                .OfClass(typeof(FamilyInstance))
                                .ToElementIds();

                                App.TimeStamp = DateTime.Now;

                                List<DataItem> lDataItems = GetElementParameterValues(doc, collection);

                                if (App.ThisApp.MyOTWriteForm != null &&
                                    App.ThisApp.MyOTWriteForm.IsVisible)
                                {
                                    App.ThisApp.MyOTWriteForm.ReadParameterData(lDataItems);
                                }
                                else
                                {
                                    if (App.ThisApp.MyOTReadForm != null &&
                                        App.ThisApp.MyOTReadForm.IsVisible)
                                        App.ThisApp.MyOTReadForm.ReadParameterData(lDataItems);
                                }
                            }
                            if (App.ThisApp.MyOTWriteForm != null &&
                               App.ThisApp.MyOTWriteForm.IsVisible)
                            {
                                App.ThisApp.MyOTWriteForm.SyncWithDB();
                            }
                            else
                            {
                                if (App.ThisApp.MyOTReadForm != null &&
                                    App.ThisApp.MyOTReadForm.IsVisible)
                                    App.ThisApp.MyOTReadForm.SyncWithDB();
                            }
                            break;
                        }

                    case RequestId.AddSelectionChangedEvent:
                        {


                            // resume handling of the SelectionChanged event
                            App.ThisApp.addSelectionChangedEvent();

                            break;
                        }
                    case RequestId.RemoveSelectionChangedEvent:
                        {

                            // suspend handling of the SelectionChanged event
                            App.ThisApp.removeSelectionChangedEvent();

                            break;
                        }

                    case RequestId.FormClosedEvent:
                        {
                            // Closing the form detaches the selection watcher from the idle
                            // handler and clears its delegate. The external event is then
                            // disposed, and App.ThisApp.MyExEvent is left null.
                            if (App.ThisApp.MySelectionChangedWatcher != null)
                            {
                                App.ThisApp.MySelectionChangedWatcher.removeHandlerFromIdleTask(App.UiControlledApplication);

                                if (App.ThisApp.MySelectionChangedWatcher.OnSelectionChangedDelegate != null)
                                {
                                    App.ThisApp.MySelectionChangedWatcher.OnSelectionChangedDelegate = null;
                                }
                            }
                            App.ThisApp.MyExEvent.Dispose();
                            App.ThisApp.MyExEvent = null;
                            break;
                        }
                    case RequestId.HighlightExportedElements:
                        {
                            // Highlights database items by their exported element. Items whose
                            // element no longer exists are skipped, and an empty result replaces
                            // the selection with nothing.
                            ICollection<ElementId> ids = new List<ElementId>();
                            foreach (DataItem dataItem in xrequest.SelListe)
                            {
                                Element expElement = doc.GetElement(dataItem.ExportedUniqueId);
                                if (expElement != null)
                                {
                                    ids.Add(expElement.Id);
                                }
                            }
                            uidoc.Selection.SetElementIds(ids);
                            uidoc.ShowElements(ids);
                            uidoc.RefreshActiveView();
                            break;
                        }

                    case RequestId.HighlightImportedElements:
                        {
                            // Same as the exported case, but looks up the element created by the
                            // import through ImportedUniqueId.
                            ICollection<ElementId> ids = new List<ElementId>();
                            foreach (DataItem dataItem in xrequest.SelListe)
                            {
                                Element impElement = doc.GetElement(dataItem.ImportedUniqueId);
                                if (impElement != null)
                                {
                                    ids.Add(impElement.Id);
                                }
                            }
                            uidoc.Selection.SetElementIds(ids);
                            uidoc.ShowElements(ids);
                            uidoc.RefreshActiveView();
                            break;
                        }

                    case RequestId.ModifyReadElements:
                        {
                            // Writes the six comment and link parameters from each database item
                            // into its imported element, and records LastRead plus the written
                            // columns in its CAx_Openings row. One Revit transaction spans all
                            // items, while each row has its own SQLite transaction. Rows committed
                            // before an error therefore stay written, while the model changes roll
                            // back when the uncommitted Revit transaction is disposed.
                            using (Transaction t = new Transaction(doc))
                            {
                                t.Start("Create Elements");
                                using (SQLiteConnection cn = new SQLiteConnection(
                                String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                App.ThisApp.FileName)))
                                {
                                    using (SQLiteCommand cmd = new SQLiteCommand(cn))
                                    {
                                        // TimeStamp is taken once for all items of this request.
                                        cn.Open();
                                        App.TimeStamp = DateTime.Now;
                                        foreach (DataItem dataItem in xrequest.SelListe)
                                        {
                                            String uniqueId = dataItem.ImportedUniqueId as String;
                                            Element element = doc.GetElement(uniqueId);
                                            if (element != null)
                                            {
                                                SQLiteTransaction transaction = cn.BeginTransaction();
                                                cmd.Transaction = transaction;
                                                var modDict = new Dictionary<string, object> { { "LastRead", App.TimeStamp } };

                                                // The parameter names to copy. Each is mapped to its
                                                // database column through App.DbParamNamesDict, and
                                                // the indexer throws for a name that dictionary
                                                // lacks.
                                                String[] names = new String[]
                                                {
                                                "CAx_Architekt_WWW_Verweis",
                                                "CAx_Architekt_Kommentar",
                                                "CAx_Tragwerk_WWW_Verweis",
                                                "CAx_Tragwerk_Kommentar",
                                                "CAx_Gebäudetechnik_WWW_Verweis",
                                                "CAx_Gebäudetechnik_Kommentar",
                                                };

                                                foreach (String name in names)
                                                {
                                                    Parameter param = element.LookupParameter(name);
                                                    if (param == null) continue;
                                                    // Only text parameters are copied; other storage
                                                    // types are left as they are. A value is written
                                                    // only when the item's DataDict holds the mapped
                                                    // column, and it goes to both the element and
                                                    // modDict.
                                                    switch (param.StorageType)
                                                    {
                                                        case StorageType.Integer:
                                                            break;
                                                        case StorageType.Double:
                                                            break;
                                                        case StorageType.ElementId:
                                                            break;
                                                        case StorageType.String:
                                                            if (dataItem.DataDict.ContainsKey(App.DbParamNamesDict[name]))
                                                            {
                                                                String value = dataItem.DataDict[App.DbParamNamesDict[name]].ToString();
                                                                param.Set(value);
                                                                modDict.Add(App.DbParamNamesDict[name], value);
                                                            }
                                                            break;
                                                        default:
                                                            break;
                                                    }
                                                }


                                                SQLiteHelper sqlitehelper = new SQLiteHelper(cmd);
                                                // The row is keyed by ExportedUniqueId even though
                                                // the element was found through ImportedUniqueId.
                                                // modDict always holds at least LastRead.
                                                sqlitehelper.Update("CAx_Openings", modDict, "ExportedUniqueId", dataItem.ExportedUniqueId);

                                                transaction.Commit();
                                            }
                                        }
                                    }
                                }
                                t.Commit();
                            }
                            break;
                        }
                    case RequestId.ModifyWriteElements:
                        {
                            // Mirror of ModifyReadElements for the exported element: the element
                            // is found through ExportedUniqueId, and the row gets LastWrite
                            // instead of LastRead.
                            using (Transaction t = new Transaction(doc))
                            {
                                t.Start("Create Elements");

                                using (SQLiteConnection cn = new SQLiteConnection(
                                String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                App.ThisApp.FileName)))
                                {
                                    using (SQLiteCommand cmd = new SQLiteCommand(cn))
                                    {
                                        cn.Open();
                                        App.TimeStamp = DateTime.Now;

                                        foreach (DataItem dataItem in xrequest.SelListe)
                                        {
                                            String uniqueId = dataItem.ExportedUniqueId as String;
                                            Element element = doc.GetElement(uniqueId);
                                            if (element != null)
                                            {
                                                SQLiteTransaction transaction = cn.BeginTransaction();
                                                cmd.Transaction = transaction;


                                                var modDict = new Dictionary<string, object> { { "LastWrite", App.TimeStamp } };

                                                String[] names = new String[]
                                                {
                                        "CAx_Architekt_WWW_Verweis",
                                        "CAx_Architekt_Kommentar",
                                        "CAx_Tragwerk_WWW_Verweis",
                                        "CAx_Tragwerk_Kommentar",
                                        "CAx_Gebäudetechnik_WWW_Verweis",
                                        "CAx_Gebäudetechnik_Kommentar",
                                                };

                                                foreach (String name in names)
                                                {
                                                    Parameter param = element.LookupParameter(name);
                                                    if (param == null) continue;
                                                    switch (param.StorageType)
                                                    {
                                                        case StorageType.Integer:
                                                            break;
                                                        case StorageType.Double:
                                                            break;
                                                        case StorageType.ElementId:
                                                            break;
                                                        case StorageType.String:
                                                            if (dataItem.DataDict.ContainsKey(App.DbParamNamesDict[name]))
                                                            {
                                                                String value = dataItem.DataDict[App.DbParamNamesDict[name]].ToString();
                                                                param.Set(value);
                                                                modDict.Add(App.DbParamNamesDict[name], value);
                                                            }
                                                            break;
                                                        default:
                                                            break;
                                                    }
                                                }

                                                SQLiteHelper sqlitehelper = new SQLiteHelper(cmd);
                                                sqlitehelper.Update("CAx_Openings", modDict, "ExportedUniqueId", dataItem.ExportedUniqueId);

                                                transaction.Commit();
                                            }
                                        }
                                    }
                                }
                                t.Commit();
                            }
                            break;
                        }
                }
            }
            catch (Exception exc)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                Trace.Indent();
                Trace.WriteLine(exc.StackTrace);
                Trace.Unindent();
                Trace.Flush();

            }
            finally
            {
                // Whatever the request, both forms are woken afterwards, including after an error
                // or a request that had no work.
                App.ThisApp.WakeOTReadFormUp();
                App.ThisApp.WakeOTWriteFormUp();
            }
        }


        /// <summary>
        /// Copies every parameter listed in App.DbParamNamesDict from the instance into ParaDict,
        /// keyed by the dictionary value as the column name; parameters the instance lacks are
        /// skipped. A few parameter names also fill typed DataItem properties.
        /// </summary>
        public static void InsertParamsInList(FamilyInstance familyInst, DataItem dataItem)
        {
            // A fixed '.' separator and three decimals make the size strings independent of
            // culture. With "F" and NumberDecimalDigits 3, a value of 0.3048 becomes "0.305".
            NumberFormatInfo numberFormat = new NumberFormatInfo() { NumberDecimalSeparator = ".", NumberDecimalDigits = 3 };
            foreach (KeyValuePair<String, String> pair in App.DbParamNamesDict)
            {
                Parameter param = familyInst.LookupParameter(pair.Key);

                if (param != null)
                {
                    switch (param.StorageType)
                    {

                        case StorageType.Integer:

                            // Integers are stored raw. CAx_Basis_Bauteil_Tragend also sets the
                            // bool flag, which is true only for exactly 1.
                            dataItem.ParaDict[pair.Value] = param.AsInteger();
                            switch (pair.Key)
                            {
                                case "CAx_Basis_Bauteil_Tragend":
                                    dataItem.Basis_Bauteil_Tragend = param.AsInteger() == 1 ? true : false;
                                    break;
                                default:
                                    break;
                            }
                            continue;

                        // ParaDict receives the raw double in Revit's internal units, before
                        // conversion. Only the Depth, Width and Height strings use the converted
                        // value.
                        case StorageType.Double:
                            Double d = param.AsDouble();
                            dataItem.ParaDict[pair.Value] = d;
                            // convert parameter to meter
                            d = Util.FootToMeter(d);
                            // sorted by priorities
                            switch (pair.Key)
                            {
                                // Several parameter names feed the same property. When an instance
                                // has more than one of them, the one enumerated last from
                                // App.DbParamNamesDict decides the value.
                                case "Tiefe":
                                case "Deckenhöhe":
                                case "WS Tiefe":
                                    dataItem.Depth = d.ToString("F", numberFormat);
                                    continue;
                                case "Trassenbreite":
                                case "Breite_Obj":
                                case "WS Breite":
                                    dataItem.Width = d.ToString("F", numberFormat);
                                    continue;
                                case "Trassenhöhe":
                                case "Tiefe_Obj":
                                case "WS Höhewert":
                                    dataItem.Height = d.ToString("F", numberFormat);
                                    continue;
                                default:
                                    break;
                            }
                            continue;

                        // Element ids are stored as ElementId objects, and strings as AsString
                        // returns them.
                        case StorageType.ElementId:
                            dataItem.ParaDict[pair.Value] = param.AsElementId();
                            break;

                        case StorageType.String:
                            dataItem.ParaDict[pair.Value] = param.AsString();
                            switch (pair.Key)
                            {
                                case "CAx_Gewerk":
                                    dataItem.Gewerk = param.AsString();
                                    break;
                                default:
                                    break;
                            }
                            break;

                        default:
                            continue;
                    }
                }
            }

        }

        /// <summary>
        /// Makes sure every family used by selListe exists in the project, loading missing ones
        /// from the blobs in CAx_Families. familyNames serves both as output and as work list:
        /// missing names are added with an .rfa suffix, removed once loaded, and any names left
        /// trigger a message. cmd must have an open connection; its text and parameters are
        /// replaced.
        /// </summary>
        public static void LoadCAxFamilies(Document doc, SQLiteCommand cmd,
             HashSet<String> familyNames, IList<DataItem> selListe)
        {
            Boolean elements = false;

            // One item per family name decides which symbol name is checked, and the first item of
            // each family wins. A family that is present but lacks a later item's symbol is
            // therefore not reloaded.
            Dictionary<String, DataItem> famDict = new Dictionary<string, DataItem>();
            foreach (DataItem dataItem in selListe)
            {
                String famName = dataItem.DataDict["FamilyName"] as String;
                if (!famDict.ContainsKey(famName))
                    famDict.Add(famName, dataItem);
            }

            foreach (KeyValuePair<String, DataItem> item in famDict)
            {
                using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                {

                    String famName = item.Key;
                    // A family counts as present only if a generic-model symbol with both the
                    // item's symbol name and its family name exists.
                    List<Element> list = new List<Element>(collector
                    .OfCategory((BuiltInCategory)Category.GetCategory(doc, BuiltInCategory.OST_GenericModel).Id.IntegerValue)
                    .OfClass(typeof(FamilySymbol))
                    .Where(e => e.Name.Equals(item.Value.DataDict["FamilySymbolName"]) &&
                            (e as FamilySymbol).FamilyName.Equals(famName)));

                    if (!list.Any())
                    {
                        familyNames.Add(famName + ".rfa");
                        elements = true;
                    }
                }
            }

            // Nothing is missing, so no query runs and no message is shown.
            if (!elements) return;

            List<String> paramNames = new List<String>();
            int paramIndex = 0;
            // Parameters left on cmd from earlier use are cleared before the numbered ones are
            // added.
            cmd.Parameters.Clear();
            // The IN list uses one numbered parameter per name. Example: names a.rfa and b.rfa
            // give "IN (@fam0,@fam1)" with @fam0 bound to a.rfa and @fam1 to b.rfa, so no name
            // becomes part of the SQL text.
            foreach (String name in familyNames)
            {
                String paramName = "@fam" + paramIndex++;
                paramNames.Add(paramName);
                cmd.Parameters.AddWithValue(paramName, name);
            }
            cmd.CommandText = "SELECT * FROM CAx_Families WHERE FamilyName IN ("
                                       + String.Join(",", paramNames) + ")";
            // The adapter runs the SELECT and fills dt with every matching row.
            using (SQLiteDataAdapter sda = new SQLiteDataAdapter(cmd))
            {
                using (DataTable dt = new DataTable())
                {
                    sda.Fill(dt);

                    if (dt.Rows.Count != 0)
                    {

                        // Families are written under a folder beside the database that is named
                        // after it. For example, data.db gives a folder data, with one subfolder
                        // per stored Category.
                        string FileNameWoExt = Path.GetFileNameWithoutExtension(App.ThisApp.FileName);
                        string dirName = Path.GetDirectoryName(App.ThisApp.FileName);

                        foreach (DataRow dr in dt.Rows)
                        {
                            byte[] data = dr["RevitFamily"] as byte[];
                            // Rows without blob data are skipped, and their names stay in the
                            // missing set.
                            if (data != null)
                            {
                                String category = dr["Category"].ToString();
                                String famName = dr["FamilyName"].ToString();
                                String familyFolder = Path.Combine(dirName, FileNameWoExt);

                                try
                                {
                                    // Category and FamilyName come from the database row, so the
                                    // combined path must resolve inside the family folder. A row
                                    // whose path points outside it, for example through ".."
                                    // segments, is traced and skipped.
                                    String newPath = Path.Combine(familyFolder, category, famName);
                                    if (!IsInsideFolder(familyFolder, newPath))
                                    {
                                        Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, "family path outside folder: " + newPath));
                                        Trace.Flush();
                                        continue;
                                    }

                                    // The category folder is created if needed, and a file of the
                                    // same name is overwritten.
                                    Directory.CreateDirectory(Path.GetDirectoryName(newPath));
                                    File.WriteAllBytes(newPath, data);

                                    // Each family loads in its own transaction, and its name
                                    // leaves the work list only after Commit. A failure is traced
                                    // and the name stays, so it is reported below.
                                    using (Transaction t = new Transaction(doc))
                                    {
                                        t.Start("Load family");
                                        Family f;
                                        doc.LoadFamily(newPath, out f);

                                        t.Commit();
                                        familyNames.Remove(famName);
                                    }
                                }
                                catch (Exception exc)
                                {
                                    Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                    Trace.Indent();
                                    Trace.WriteLine(exc.StackTrace);
                                    Trace.Unindent();
                                    Trace.Flush();
                                }
                            }

                        }

                    }

                    // Names still in the set were not in CAx_Families, had no blob, were skipped
                    // or failed to load.
                    if (familyNames.Any())
                    {
                        Util.InfoMsg(VelvaTro.FamiliesNotFound, VelvaTro.FamiliesNotFoundMsg);

                    }
                }
            }
        }

        /// <summary>
        /// Both paths are made absolute, and the base gets exactly one trailing separator before
        /// the prefix test. So base C:\x\fam accepts C:\x\fam\a.rfa but not C:\x\family\a.rfa. An
        /// empty base means the current directory, and the comparison ignores case.
        /// </summary>
        private static bool IsInsideFolder(String baseFolder, String path)
        {
            String fullBase = Path.GetFullPath(String.IsNullOrEmpty(baseFolder) ? "." : baseFolder)
                                  .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                              + Path.DirectorySeparatorChar;
            String fullPath = Path.GetFullPath(path);
            return fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Stores one .rfa file per family used by the selected instances in CAx_Families. Each
        /// family document is opened with EditFamily and saved under a folder beside the database
        /// named after its BuiltInCategory, unless that file already exists. The file is then read
        /// back as bytes and inserted, and the category folders are deleted at the end. Errors are
        /// traced and never reach the caller, and the result is true on every path.
        /// </summary>
        public static bool WriteFamiliesToDatabase(Document doc, SQLiteCommand cmd, IList<DataItem> selListe)
        {
            List<string> familyList = new List<string>();
            try
            {

                var directories = new HashSet<string>();
                var familyNames = new HashSet<string>();
                // i counts inserted families from 1 and drives a percentage bar; with 4 families
                // the bar shows 25, 50, 75 and 100.
                int i = 1;

                App.ThisApp.MyOTWriteForm.WriteProgressBar.Value = 0;

                // get all family names of family instances
                foreach (DataItem dataItem in selListe)
                {
                    // Items whose exported element is gone or is not a family instance add
                    // nothing. The set keeps each family name once, however many instances use it.
                    Element element = doc.GetElement(dataItem.ExportedUniqueId);
                    if (element is FamilyInstance)
                    {
                        FamilySymbol type = doc.GetElement(element.GetTypeId()) as FamilySymbol;
                        if (type != null)
                        {
                            familyNames.Add(type.FamilyName);
                        }
                    }

                }

                try
                {
                    foreach (string item in familyNames)
                    {
                        // The family element is looked up by name, and a name without a match is
                        // skipped.
                        var family = Util.FindElementByName(doc, typeof(Family), item) as Family;

                        if (family != null)
                        {
                            Document familyDoc = null;
                            try
                            {
                                using (Transaction t = new Transaction(doc))
                                {
                                    // EditFamily opens a separate family document that has to be
                                    // closed. The finally block below closes it whenever the save
                                    // branch did not.
                                    familyDoc = doc.EditFamily(family);
                                    if (familyDoc != null && familyDoc.IsFamilyDocument)
                                    {
                                        // The folder name is the BuiltInCategory enum name of the
                                        // family's category. The same text is stored in the
                                        // Category column, which LoadCAxFamilies uses as the
                                        // subfolder when it writes the file back.
                                        BuiltInCategory builtInCategory = (BuiltInCategory)family.FamilyCategory.Id.IntegerValue;
                                        String catName = Enum.GetName(typeof(BuiltInCategory), builtInCategory);

                                        DirectoryInfo directory = Directory.CreateDirectory(
                                                                      Path.Combine(Path.GetDirectoryName(App.ThisApp.FileName), catName));

                                        // The family document's title becomes the stored
                                        // FamilyName, and .rfa is appended when the title has any
                                        // other or no extension. So a title "Door" is stored as
                                        // "Door.rfa", matching the name.rfa lookup in
                                        // LoadCAxFamilies.
                                        String famName = familyDoc.Title;

                                        String ext = Path.GetExtension(famName);
                                        if (ext != null && ext != ".rfa")
                                            famName += ".rfa";

                                        String filePath = Path.Combine(directory.FullName, famName);
                                        directories.Add(directory.FullName);

                                        // The family document is saved only when the file does
                                        // not exist yet; an existing file is reused as is. The
                                        // document is closed in every case.
                                        if (!File.Exists(filePath))
                                        {
                                            SaveAsOptions saveAsOptions = new SaveAsOptions();
                                            saveAsOptions.OverwriteExistingFile = true;

                                            familyDoc.SaveAs(filePath, saveAsOptions);
                                            familyDoc.Close(saveModified: false);
                                            familyDoc = null;
                                            familyList.Add(filePath);
                                        }

                                        // export to temporary database
                                        if (File.Exists(App.ThisApp.FileName))
                                        {
                                            byte[] rFamily = null;
                                            try
                                            {
                                                rFamily = File.ReadAllBytes(filePath);

                                            }
                                            catch (Exception)
                                            {
                                            }

                                            // Category, name and bytes are bound as parameters,
                                            // the blob with DbType.Binary and its length. Each
                                            // call adds a new row, since the statement is a plain
                                            // INSERT.
                                            cmd.CommandText = "INSERT INTO CAx_Families " +
                                                              "(Category, FamilyName, RevitFamily) " +
                                                              "VALUES (@category, @fName, @rFamily)";
                                            cmd.Prepare();
                                            cmd.Parameters.Clear();
                                            cmd.Parameters.AddWithValue("@category", catName);
                                            cmd.Parameters.AddWithValue("@fName", famName);
                                            cmd.Parameters.Add("@rFamily", DbType.Binary, rFamily.Length);
                                            cmd.Parameters["@rFamily"].Value = rFamily;

                                            cmd.ExecuteNonQuery();

                                            App.ThisApp.MyOTWriteForm.WriteProgressBar.Value = i * 100 / familyNames.Count;
                                            App.ThisApp.MyOTWriteForm.SetInfoText(String.Format(VelvaTro.FamiliesExported, i,
                                                        familyNames.Count));

                                            i++;
                                        }
                                    }
                                }
                            }
                            catch (SQLiteException exc)
                            {
                                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                Trace.Indent();
                                Trace.WriteLine(exc.StackTrace);
                                Trace.Unindent();
                                Trace.Flush();

                                continue;
                            }
                            finally
                            {
                                // Closes a family document that was not closed in the save branch:
                                // when the file already existed, or when an error occurred.
                                if (familyDoc != null)
                                    familyDoc.Close(saveModified: false);
                            }
                        }
                    }

                }
                catch (Exception exc)
                {
                    Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                    Trace.Indent();
                    Trace.WriteLine(exc.StackTrace);
                    Trace.Unindent();
                    Trace.Flush();
                }

                // delete directories
                foreach (string directoy in directories)
                {
                    // The saved .rfa files were only needed to read their bytes, so each category
                    // folder is removed with its contents once all families are stored.
                    Directory.Delete(directoy, true);
                }

            }
            catch (Exception exc)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                Trace.Indent();
                Trace.WriteLine(exc.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
            return true;
        }

        private static bool WriteElementsToDatabase(String Filename, SQLiteCommand cmd, IList<DataItem> SelListe)
        {
            if (File.Exists(App.ThisApp.FileName))
            {
                try
                {
                    SQLiteHelper sqlitehelper = new SQLiteHelper(cmd);

                    // already exported elements
                    string selectExported = String.Format($"SELECT * FROM CAx_Openings");
                    var dictExported = sqlitehelper.Select(selectExported)
                             .AsEnumerable()
                             .ToDictionary<DataRow, string, object>((row) => row.Field<string>(1), (row) => row);

                    App.TimeStamp = DateTime.Now;
                    int count = 0;
                    int sum = SelListe.Count;

                    App.ThisApp.MyOTWriteForm.WriteProgressBar.Value = 0;
                    App.ThisApp.MyOTWriteForm.WriteProgressBar.Maximum = SelListe.Count;


                    sqlitehelper.BeginTransaction();
                    foreach (DataItem dataItem in SelListe)
                    {
                        if (dictExported.Any() && dictExported.ContainsKey(dataItem.ExportedUniqueId))
                        {
                            DataRow row = dictExported[dataItem.ExportedUniqueId] as DataRow;
                            long? id = row["ID_Number"] as long?;
                            if (id != null)
                            {
                                dataItem.DataDict["ID_Number"] = id.Value;
                            }
                            String importedUniqueId = row["ImportedUniqueId"] as String;
                            if (importedUniqueId != String.Empty)
                            {
                                dataItem.DataDict["ImportedUniqueId"] = importedUniqueId;
                            }
                        }
                        if (dataItem.RowType == DataRowType.New)
                        {
                            dataItem.DataDict["LastWrite"] = App.TimeStamp;
                            dataItem.DataDict["Deleted"] = false;
                            dataItem.DataDict["ID_Number"] = null;

                            sqlitehelper.Insert("CAx_Openings", dataItem.DataDict, prefetch: false);
                        }
                        else if (dataItem.RowType == DataRowType.Updated)
                        {

                            dataItem.DataDict["Deleted"] = false;
                            dataItem.DataDict["LastWrite"] = App.TimeStamp;
                            //modify
                            sqlitehelper.Update("CAx_Openings", dataItem.DataDict, "ExportedUniqueId", dataItem.ExportedUniqueId);
                        }
                        else if (dataItem.RowType == DataRowType.Removed)
                        {
                            dataItem.DataDict["Deleted"] = true;
                            dataItem.DataDict["LastWrite"] = App.TimeStamp;
                            //modify
                            sqlitehelper.Update("CAx_Openings", dataItem.DataDict, "ExportedUniqueId", dataItem.ExportedUniqueId);
                        }
                        if (count % 10 == 0)
                        {
                            App.ThisApp.MyOTWriteForm.WriteProgressBar.Value = count;
                            App.ThisApp.MyOTWriteForm.SetInfoText(String.Format(VelvaTro.ElementsExported, count, sum));
                        }
                        count++;
                    }
                    App.ThisApp.MyOTWriteForm.SetInfoText(String.Format(VelvaTro.ElementsExported, count, sum));

                    sqlitehelper.Commit();
                }
                catch (SQLiteException exc)
                {
                    Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                    Trace.Indent();
                    Trace.WriteLine(exc.StackTrace);
                    Trace.Unindent();
                    Trace.Flush();
                    return false;
                }
            }
            else
                return false;

            return true;
        }

        /// <summary>
        /// Writes one item to CAx_Openings using a fresh connection and one SQLiteHelper
        /// transaction. The whole table is read first to find an existing row for the item, and
        /// that row's ID_Number and import link are carried into ParaDict. RowType then picks
        /// insert, update, update with write-back into the model, or a soft delete. A RowType not
        /// listed writes nothing and commits an empty transaction.
        /// </summary>
        private static void ExportElement(Document doc, DataItem item)
        {
            using (SQLiteConnection cn = new SQLiteConnection(String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                       App.ThisApp.FileName)))
            {
                using (SQLiteCommand cmd = new SQLiteCommand(cn))
                {
                    cn.Open();

                    SQLiteHelper sqlitehelper = new SQLiteHelper(cmd);

                    // already exported elements
                    string selectExported = String.Format($"SELECT * FROM CAx_Openings");
                    // Rows are keyed by their second column, and the lookup below uses
                    // ExportedUniqueId. A duplicate or null key in that column makes ToDictionary
                    // throw. The exception then escapes before the next event is raised, so the
                    // export chain stops.
                    var dictExported = sqlitehelper.Select(selectExported)
                             .AsEnumerable()
                             .ToDictionary<DataRow, string, object>((row) => row.Field<string>(1), (row) => row);

                    sqlitehelper.BeginTransaction();

                    // An existing row supplies the ID_Number and the import link, so the update
                    // keeps them. A stored empty string leaves the item's ImportedUniqueId as it
                    // was.
                    if (dictExported.Any() && dictExported.ContainsKey(item.ExportedUniqueId))
                    {
                        DataRow row = dictExported[item.ExportedUniqueId] as DataRow;
                        long? id = row["ID_Number"] as long?;
                        if (id != null)
                        {
                            item.ParaDict["ID_Number"] = (long)id;
                        }
                        String importedUniqueId = row["ImportedUniqueId"] as String;
                        if (importedUniqueId != String.Empty)
                        {
                            item.ParaDict["ImportedUniqueId"] = importedUniqueId;
                        }
                    }
                    // A new row gets ID_Number null, LastWrite from the export timestamp and
                    // Deleted false.
                    if (item.RowType == DataRowType.New)
                    {
                        item.ParaDict["LastWrite"] = App.TimeStamp;
                        item.ParaDict["Deleted"] = false;
                        item.ParaDict["ID_Number"] = null;

                        sqlitehelper.Insert("CAx_Openings", item.ParaDict, prefetch: false);
                    }
                    else if (item.RowType == DataRowType.Updated)
                    {
                        item.ParaDict["Deleted"] = false;
                        item.ParaDict["LastWrite"] = App.TimeStamp;
                        //modify
                        sqlitehelper.Update("CAx_Openings", item.ParaDict, "ExportedUniqueId", item.ExportedUniqueId);
                    }
                    else if (item.RowType == DataRowType.UpdatedExt)
                    {
                        // UpdatedExt also pushes each non-geometric value in ParaDict back into
                        // the exported element when it differs from the parameter's current
                        // string. Each changed parameter gets its own Revit transaction, and the
                        // row is updated after that.
                        foreach (String paramName in App.DbParamNamesNonGeoDict.Keys)
                        {
                            var param = doc.GetElement(item.ExportedUniqueId).LookupParameter(paramName);

                            String newValue = item.ParaDict[App.DbParamNamesNonGeoDict[paramName]].ToString();
                            if (!newValue.Equals(param.AsString()))
                            {
                                using (Transaction t2 = new Transaction(doc))
                                {
                                    t2.Start("set parameter");
                                    // update changed model side parameter
                                    param.Set(newValue);
                                    t2.Commit();
                                }
                            }
                        }
                        item.ParaDict["Deleted"] = false;
                        item.ParaDict["LastWrite"] = App.TimeStamp;
                        //modify
                        sqlitehelper.Update("CAx_Openings", item.ParaDict, "ExportedUniqueId", item.ExportedUniqueId);
                    }
                    else if (item.RowType == DataRowType.Removed)
                    {
                        // Removed rows stay in the table and are only flagged Deleted.
                        item.ParaDict["Deleted"] = true;
                        item.ParaDict["LastWrite"] = App.TimeStamp;
                        //modify
                        sqlitehelper.Update("CAx_Openings", item.ParaDict, "ExportedUniqueId", item.ExportedUniqueId);
                    }

                    sqlitehelper.Commit();
                }
            }
        }

        private static void CreateElementsInProject(UIDocument uidoc, IList<DataItem> seList, Semaphore sem)
        {
            using (SQLiteConnection cn = new SQLiteConnection(String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                       App.ThisApp.FileName)))
            {

                Document doc = uidoc.Document;
                using (SQLiteCommand cmd = new SQLiteCommand())
                {
                    cmd.Connection = cn;
                    cn.Open();

                    SQLiteHelper sqlitehelper = new SQLiteHelper(cmd);

                    int sum = seList.Count;
                    overlappingElements.Clear();

                    using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                    {

                        ElementClassFilter filter = new ElementClassFilter(typeof(Level), false);
                        var levels = from LevelItem in collector.WherePasses(filter).Cast<Level>()
                                     orderby LevelItem.Elevation
                                     select LevelItem;

                        var dictLevel = new Dictionary<String, Level>();

                        foreach (Level level in levels)
                        {

                            dictLevel.Add(level.Name, level);

                        }

                        int countUpdate = 0;
                        int countCreate = 0;
                        int countDelete = 0;
                        int index = 0;
                        try
                        {
                            foreach (DataItem dataItem in seList)
                            {

                                using (FilteredElementCollector collector1 = new FilteredElementCollector(doc))
                                {
                                    List<Element> list = new List<Element>(collector1
                                    .OfCategory((BuiltInCategory)Category.GetCategory(doc, BuiltInCategory.OST_GenericModel).Id.IntegerValue)
                                    .OfClass(typeof(FamilySymbol))
                                    .Where(e => e.Name.Equals(dataItem.DataDict["FamilySymbolName"]) &&
                                            (e as FamilySymbol).FamilyName.Equals(dataItem.DataDict["FamilyName"])));

                                    if (list.Any())
                                    {
                                        FamilySymbol famSym = list.First() as FamilySymbol;

                                        if (dataItem.RowType == DataRowType.Removed)
                                        {
                                            try
                                            {
                                                using (Transaction t = new Transaction(doc))
                                                {
                                                    t.Start("delete element");
                                                    if (famSym.LookupParameter("CAx Typ") != null)
                                                    {
                                                        Element element = doc.GetElement(dataItem.ImportedUniqueId as string);
                                                        if (element != null)
                                                        {
                                                            doc.Delete(element.Id);
                                                            string delete = "DELETE FROM CAx_Openings WHERE ExportedUniqueId = @expUid";
                                                            sqlitehelper.Execute(delete, new List<SQLiteParameter>
                                                            {
                                                                new SQLiteParameter("@expUid", dataItem.DataDict["ExportedUniqueId"])
                                                            });
                                                            countDelete++;
                                                        }
                                                    }
                                                    t.Commit();
                                                }
                                            }
                                            catch (SQLiteException exc)
                                            {
                                                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                                Trace.Indent();
                                                Trace.WriteLine(exc.StackTrace);
                                                Trace.Unindent();
                                                Trace.Flush();
                                            }
                                            continue;
                                        }

                                        if (dataItem.RowType == DataRowType.New)
                                        {
                                            InsertDatabaseRow(doc, famSym, dataItem, ref countCreate, dictLevel);
                                        }
                                        else if (dataItem.RowType == DataRowType.Updated)
                                        {
                                            UpdateDatabaseRow(doc, famSym, dataItem, ref countUpdate);
                                        }

                                    }
                                }
                                if (index % 20 == 0)
                                {
                                    App.ThisApp.MyOTReadForm.SetInfoText(String.Format($"{index} von {sum} Elemente erzeugt"));
                                }
                                index++;
                            }
                        }
                        catch (Exception exc)
                        {
                            Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                            Trace.Indent();
                            Trace.WriteLine(exc.StackTrace);
                            Trace.Unindent();
                            Trace.Flush();

                        }
                        App.ThisApp.MyOTReadForm.SetInfoText(String.Format($"{index} von {sum} Elemente erzeugt"));

                        List<ElementId> elementIds = new List<ElementId>();

                        if (overlappingElements.Any())
                        {
                            foreach (ElementId exporedElemId in overlappingElements.Keys)
                            {
                                if (doc.GetElement(exporedElemId) != null)
                                    elementIds.Add(exporedElemId);

                            }

                            if (elementIds.Any())
                            {
                                uidoc.Selection.SetElementIds(elementIds);
                                uidoc.ShowElements(elementIds);
                                uidoc.RefreshActiveView();

                                using (var msgbx = new Form() { TopMost = true })
                                {
                                    if (MessageBox.Show(msgbx, String.Format(VelvaTro.ErrorMsg, overlappingElements.Count), "Error",
                                                  MessageBoxButtons.YesNo) == DialogResult.Yes)
                                    {

                                        foreach (ElementId exporedElemId in elementIds)
                                        {
                                            Element expElement = doc.GetElement(exporedElemId);
                                            var updateDict = new Dictionary<String, Object>();
                                            updateDict.Add("Deleted", true);

                                            sqlitehelper.Update("CAx_Openings", updateDict,
                                                whereExpression: "ImportedUniqueId", expElement.UniqueId);
                                        }
                                        using (Transaction t1 = new Transaction(doc))
                                        {
                                            t1.Start("Delete Elements");
                                            doc.Delete(elementIds);
                                            t1.Commit();
                                        }

                                    }
                                }




                            }
                        }

                        App.ThisApp.MyOTReadForm.SyncWithDB();

                        using (var msgbx = new Form() { TopMost = true })
                        {
                            MessageBox.Show(msgbx, String.Format(VelvaTro.ResultMsg2, countDelete, countCreate, countUpdate, elementIds.Count),
                                VelvaTro.ImportElements);
                        }

                    }
                    cn.Close();

                }


            }
        }

        /// <summary>
        /// Applies one database item to the model. It finds the generic-model symbol named by the
        /// item's FamilyName and FamilySymbolName, then deletes, creates or updates the imported
        /// element by RowType, counting into I_del, I_new or I_mod. Items whose symbol is not in
        /// the project are skipped without a count, and errors are traced without reaching the
        /// caller.
        /// </summary>
        private static void CreateElement(UIDocument uidoc, DataItem item)
        {
            Document doc = uidoc.Document;

            using (FilteredElementCollector collector = new FilteredElementCollector(doc))
            {

                // Levels are indexed by name, in order of elevation, so that InsertDatabaseRow can
                // reuse or add levels. The index is rebuilt for every item.
                ElementClassFilter filter = new ElementClassFilter(typeof(Level), false);
                var levels = from LevelItem in collector.WherePasses(filter).Cast<Level>()
                             orderby LevelItem.Elevation
                             select LevelItem;

                var dictLevel = new Dictionary<String, Level>();

                foreach (Level level in levels)
                {
                    dictLevel.Add(level.Name, level);
                }


                try
                {
                    using (FilteredElementCollector collector1 = new FilteredElementCollector(doc))
                    {
                        List<Element> list = new List<Element>(collector1
                        .OfCategory((BuiltInCategory)Category.GetCategory(doc, BuiltInCategory.OST_GenericModel).Id.IntegerValue)
                        .OfClass(typeof(FamilySymbol))
                        .Where(e => e.Name.Equals(item.DataDict["FamilySymbolName"]) &&
                                (e as FamilySymbol).FamilyName.Equals(item.DataDict["FamilyName"])));

                        if (list.Any())
                        {
                            FamilySymbol famSym = list.First() as FamilySymbol;

                            // Deletion touches only symbols that have a CAx Typ parameter, and
                            // only while the imported element still exists. The database row is
                            // deleted and committed before the element is deleted and the Revit
                            // transaction commits.
                            if (item.RowType == DataRowType.Removed)
                            {
                                try
                                {
                                    using (Transaction t = new Transaction(doc))
                                    {
                                        t.Start("delete element");
                                        if (famSym.LookupParameter("CAx Typ") != null)
                                        {
                                            Element element = doc.GetElement(item.ImportedUniqueId as string);
                                            if (element != null)
                                            {
                                                using (SQLiteConnection cn = new SQLiteConnection(String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                                       App.ThisApp.FileName)))
                                                {
                                                    using (SQLiteCommand cmd = new SQLiteCommand(cn))
                                                    {
                                                        cn.Open();

                                                        // The row delete runs in its own transaction on a
                                                        // new connection and is rolled back on error; the
                                                        // element is still deleted afterwards.
                                                        SQLiteTransaction transaction = cn.BeginTransaction();
                                                        try
                                                        {
                                                            cmd.Transaction = transaction;
                                                            cmd.CommandText = "DELETE FROM CAx_Openings WHERE ExportedUniqueId = @expUid";
                                                            cmd.Parameters.AddWithValue("@expUid", item.DataDict["ExportedUniqueId"]);
                                                            cmd.ExecuteNonQuery();
                                                            transaction.Commit();
                                                        }
                                                        catch (Exception exc)
                                                        {
                                                            transaction.Rollback();
                                                            Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                                            Trace.Indent();
                                                            Trace.WriteLine(exc.StackTrace);
                                                            Trace.Unindent();
                                                            Trace.Flush();
                                                        }
                                                        finally
                                                        {
                                                            cn.Close();
                                                        }
                                                    }
                                                }
                                                doc.Delete(element.Id);
                                                I_del++;
                                            }
                                        }
                                        t.Commit();
                                    }
                                }
                                catch (SQLiteException exc)
                                {
                                    Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                    Trace.Indent();
                                    Trace.WriteLine(exc.StackTrace);
                                    Trace.Unindent();
                                    Trace.Flush();
                                }
                            }
                            else if (item.RowType == DataRowType.New)
                            {
                                InsertDatabaseRow(doc, famSym, item, ref I_new, dictLevel);
                            }
                            else if (item.RowType == DataRowType.Updated || item.RowType == DataRowType.UpdatedExt)
                            {
                                // On import, UpdatedExt items are updated the same way as Updated
                                // ones.
                                UpdateDatabaseRow(doc, famSym, item, ref I_mod);
                            }
                        }
                    }
                }
                catch (Exception exc)
                {
                    Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                    Trace.Indent();
                    Trace.WriteLine(exc.StackTrace);
                    Trace.Unindent();
                    Trace.Flush();
                    return;
                }
            }
        }

        /// <summary>
        /// In export mode (App.FieldIdx is ExportIdx), updates the item's CAx_Openings row with
        /// LastWrite and every DataDict column that is a value of App.DbParamNamesNonGeoMepDict.
        /// The statement is built per item and runs in its own transaction. In import mode nothing
        /// is written.
        /// </summary>
        private static void AdjustCommentParameter(UIDocument uidoc, DataItem dataItem)
        {
            using (SQLiteConnection cn = new SQLiteConnection(String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                           App.ThisApp.FileName)))
            {
                using (SQLiteCommand cmd = new SQLiteCommand(cn))
                {

                    cn.Open();

                    try
                    {
                        if (App.FieldIdx == TransferIndex.ExportIdx)
                        {
                            SQLiteTransaction transaction = cn.BeginTransaction();
                            cmd.Transaction = transaction;

                            cmd.CommandText = "UPDATE CAx_Openings SET LastWrite=@timestamp";
                            cmd.Prepare();

                            // A column name enters the SQL text only when it is a value of
                            // App.DbParamNamesNonGeoMepDict, and its value is bound as a
                            // parameter. Example: keys Par_A and Par_B yield "UPDATE CAx_Openings
                            // SET LastWrite=@timestamp, Par_A=@Par_A, Par_B=@Par_B WHERE
                            // ExportedUniqueId=@ExpUniqueId".
                            foreach (KeyValuePair<String, Object> pair in dataItem.DataDict)
                            {

                                if (App.DbParamNamesNonGeoMepDict.Values.Contains(pair.Key))
                                {

                                    cmd.CommandText += ", " + pair.Key + "=@" + pair.Key;

                                    // Values are bound according to their runtime type: Int32,
                                    // bool, Double or String.
                                    Type type = pair.Value.GetType();
                                    if (type == typeof(Int32))
                                    {
                                        Int32 value = (Int32)pair.Value;
                                        cmd.Parameters.AddWithValue("@" + pair.Key, value);
                                    }
                                    else if (type == typeof(bool))
                                    {
                                        Boolean value = (Boolean)pair.Value;
                                        cmd.Parameters.AddWithValue("@" + pair.Key, value);

                                    }
                                    else if (type == typeof(Double))
                                    {
                                        Double value = (Double)pair.Value;
                                        cmd.Parameters.AddWithValue("@" + pair.Key, value);
                                    }
                                    else if (type == typeof(String))
                                    {
                                        String value = pair.Value.ToString();
                                        cmd.Parameters.AddWithValue("@" + pair.Key, value);
                                    }
                                    else if (type == typeof(System.DBNull))
                                    {
                                    }
                                }
                                else
                                {
                                    if (App.DbParamNamesNonGeoArchDict.Values.Contains(pair.Key))
                                    {
                                        // revit changes precedes import !!
                                        if (dataItem.LastRead < dataItem.LastWrite)

                                            continue;
                                    }



                                }


                            }

                            // The key and timestamp are bound after the loop. The WHERE clause is
                            // appended last, so it follows every SET column.
                            cmd.Parameters.AddWithValue("@timestamp", App.TimeStamp);
                            cmd.Parameters.AddWithValue("@ExpUniqueId", dataItem.ExportedUniqueId);
                            cmd.CommandText += " WHERE ExportedUniqueId=@ExpUniqueId";
                            cmd.ExecuteNonQuery();

                            transaction.Commit();
                        }
                        else if (App.FieldIdx == TransferIndex.ImportIdx)
                        {

                        }
                    }
                    catch (Exception exc)
                    {
                        Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                        Trace.Indent();
                        Trace.WriteLine(exc.StackTrace);
                        Trace.Unindent();
                        Trace.Flush();
                    }
                    finally
                    {
                        cn.Close();

                    }
                }
            }
        }

        /// <summary>
        /// Creates the imported family instance for one database item and links it back. Inside one
        /// transaction it places the instance on a matching or newly made level, copies text and
        /// size parameters, rotates it and pins it. After Commit, the row gets the new element's
        /// unique id as ImportedUniqueId, plus LastRead. Nothing is created when the symbol lacks a
        /// CAx Typ parameter, and any exception is traced while the uncommitted transaction rolls
        /// back on dispose.
        /// </summary>
        private static void InsertDatabaseRow(Document doc, FamilySymbol famSym, DataItem dataItem, ref int i_new, Dictionary<String, Level> levels)
        {
            try
            {
                FamilyInstance retElement = null;
                using (Transaction t = new Transaction(doc))
                {
                    t.Start("Create Elements");

                    // A symbol has to be active before instances of it can be placed.
                    if (!famSym.IsActive)
                    {
                        famSym.Activate();
                    }

                    // LocationPoint is stored as "x,y,z" with '.' as the decimal separator,
                    // whatever the machine's culture. Example: "1.5,-2,0.25" gives XYZ(1.5, -2,
                    // 0.25).
                    String[] words = (dataItem.DataDict["LocationPoint"] as String).Split(',');

                    NumberFormatInfo numberFormat = new NumberFormatInfo() { NumberDecimalSeparator = "." };

                    XYZ origin = new XYZ(Double.Parse(words[0], numberFormat), Double.Parse(words[1], numberFormat),
                                 Double.Parse(words[2], numberFormat));

                    Level level = null;
                    // The level is matched by elevation, not by name. The stored Par_Ebene_H is
                    // compared with each level through Util.IsEqual, and a stored value that is
                    // not a double counts as 0.
                    Double altitude = (dataItem.DataDict["Par_Ebene_H"] as Double?) ?? 0d;
                    foreach (Level levelItem in levels.Values)
                    {
                        if (Util.IsEqual(levelItem.Elevation, altitude))
                        {
                            level = levelItem;
                            break;
                        }
                    }

                    // Without a match, a level is created at that elevation and named Par_Ebene_B.
                    // It gets a floor plan view of the same name, from the first floor-plan view
                    // type, and is added to levels so later lookups by name find it.
                    if (level == null)
                    {
                        level = Level.Create(doc, altitude);
                        level.Name = dataItem.DataDict["Par_Ebene_B"].ToString();

                        using (FilteredElementCollector collector1 = new FilteredElementCollector(doc))
                        {
                            ElementClassFilter filter = new ElementClassFilter(typeof(ViewFamilyType), false);
                            var list = new List<Element>(collector1.WherePasses(filter).Where(type => (type as ViewFamilyType).ViewFamily == ViewFamily.FloorPlan));
                            ViewPlan viewPlan = ViewPlan.Create(doc, list.First().Id, level.Id) as ViewPlan;
                            viewPlan.Name = level.Name;

                            levels.Add(level.Name, level);
                        }
                    }

                    // A vertical axis through the stored point, used for the rotation below.
                    Line axis = Line.CreateBound(origin, new XYZ(origin.X, origin.Y, origin.Z + 1));

                    if (famSym.LookupParameter("CAx Typ") != null)
                    {
                        // The instance is placed at the stored X and Y with Z 0 on the chosen
                        // level. The stored Z is used only for the rotation axis.
                        retElement = doc.Create.NewFamilyInstance(new XYZ(origin.X,
                            origin.Y, 0), famSym, level, StructuralType.NonStructural);


                        // The placed sill height is copied into CAx_Versatzhöhe_Bauteil, or 0 when
                        // the instance has no sill height.
                        Parameter param1 = retElement.get_Parameter(BuiltInParameter.INSTANCE_SILL_HEIGHT_PARAM);
                        Double sillHeight = (param1 != null) ? param1.AsDouble() : 0d;

                        Parameter param2;
                        if ((param2 = retElement.LookupParameter("CAx_Versatzhöhe_Bauteil")) != null)
                        {
                            param2.Set(sillHeight);
                        }

                        // The elevation stored in CAx_Ebenenhöhenwert comes from the element in
                        // TAG_HOST_PARAM when that parameter exists, otherwise from the instance's
                        // own level.
                        Parameter levelOffset = retElement.get_Parameter(BuiltInParameter.TAG_HOST_PARAM);
                        Level level1 = (levelOffset != null) ? doc.GetElement(levelOffset.AsElementId()) as Level :
                                       doc.GetElement(retElement.LevelId) as Level;
                        if (level1 != null)
                        {

                            Parameter param3;
                            if ((param3 = retElement.LookupParameter("CAx_Ebenenhöhenwert")) != null)
                            {
                                param3.Set(level1.Elevation);
                            }
                        }

                        // Text parameters are copied one by one from DataDict columns named Par_
                        // plus a suffix. Each is written only when the instance has the parameter,
                        // and a missing DataDict key throws, which rolls back the whole element.
                        Parameter param;
                        // trade
                        if ((param = retElement.LookupParameter("CAx_Gewerk")) != null)
                        {
                            String trade = dataItem.DataDict["Par_Gewerk"].ToString();
                            param.Set(trade);
                        }

                        // use
                        if ((param = retElement.LookupParameter("CAx Nutzung")) != null)
                        {
                            String use = dataItem.DataDict["Par_Nutzung"].ToString();
                            param.Set(use);
                        }

                        // comments
                        if ((param = retElement.LookupParameter("Kommentare")) != null)
                        {
                            String comments = dataItem.DataDict["Par_Kommentare"].ToString();
                            param.Set(comments);
                        }

                        if ((param = retElement.LookupParameter("CAx_Kommentar")) != null)
                        {
                            String comment = dataItem.DataDict["Par_Kommentar"].ToString();
                            param.Set(comment);
                        }

                        if ((param = retElement.LookupParameter("CAx_Architekt_Kommentar")) != null)
                        {
                            String comment = dataItem.DataDict["Par_Architekt_Kommentar"].ToString();
                            param.Set(comment);
                        }

                        if ((param = retElement.LookupParameter("CAx_Architekt_WWW_Verweis")) != null)
                        {
                            String comment = dataItem.DataDict["Par_Architekt_WWW_Verweis"].ToString();
                            param.Set(comment);
                        }

                        if ((param = retElement.LookupParameter("CAx_Tragwerk_Kommentar")) != null)
                        {
                            String comment = dataItem.DataDict["Par_Tragwerk_Kommentar"].ToString();
                            param.Set(comment);
                        }

                        if ((param = retElement.LookupParameter("CAx_Tragwerk_WWW_Verweis")) != null)
                        {
                            String comment = dataItem.DataDict["Par_Tragwerk_WWW_Verweis"].ToString();
                            param.Set(comment);
                        }

                        if ((param = retElement.LookupParameter("CAx_Gebäudetechnik_Kommentar")) != null)
                        {
                            String comment = dataItem.DataDict["Par_Gebäudetechnik_Kommentar"].ToString();
                            param.Set(comment);
                        }

                        if ((param = retElement.LookupParameter("CAx_Gebäudetechnik_WWW_Verweis")) != null)
                        {
                            String comment = dataItem.DataDict["Par_Gebäudetechnik_WWW_Verweis"].ToString();
                            param.Set(comment);
                        }


                        // The bool flag becomes 1 or 0 for the integer parameter.
                        if ((param = retElement.LookupParameter("CAx_Basis_Bauteil_Tragend")) != null)
                        {
                            int zero_one = (dataItem.Basis_Bauteil_Tragend == true) ? 1 : 0;
                            param.Set(zero_one);
                        }

                        if ((param = retElement.LookupParameter("CAx BSK Architektur")) != null)
                        {
                            String comment = dataItem.DataDict["Par_BSK_Architektur"].ToString();
                            param.Set(comment);
                        }

                        if ((param = retElement.LookupParameter("CAx BSK-Klasse")) != null)
                        {
                            String comment = dataItem.DataDict["Par_BSK_Klasse"].ToString();
                            param.Set(comment);
                        }

                        // The symbol's CAx Typ text selects the size parameters. Values starting
                        // with WS or WD use the first set, and exactly DD or DD RU the second. Any
                        // other value gets no rotation and no size parameters.
                        if (famSym.LookupParameter("CAx Typ").AsString().StartsWith("WS") ||
                            famSym.LookupParameter("CAx Typ").AsString().StartsWith("WD"))
                        {
                            // Rotation turns the element about the vertical axis through the
                            // stored point; a stored value that is not a double counts as 0.
                            // Regenerate updates the model before the size parameters are set.
                            Double rotation = (dataItem.DataDict["Rotation"] as Double?) ?? 0d;
                            retElement.Location.Rotate(axis, rotation);
                            doc.Regenerate();

                            if ((param = retElement.LookupParameter("OKB_zu_Achse")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_OKB_zu_Achse"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            // normal dimension
                            if ((param = retElement.LookupParameter("Tiefe")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_Tiefe"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            if ((param = retElement.LookupParameter("Trassenbreite")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_Trassenbreite"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            if ((param = retElement.LookupParameter("Trassenhöhe")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_Trassenhöhe"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            // normal depth
                            if ((param = retElement.LookupParameter("X_Überstand")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_X_Überstand"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            if ((param = retElement.LookupParameter("Z_Überstand")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_Z_Überstand"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            // normal height
                            if ((param = retElement.LookupParameter("WS Höhe")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_WsHoehe"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            if ((param = retElement.LookupParameter("WS Tiefe")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_WsTiefe"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            if ((param = retElement.LookupParameter("WS Breite")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_WsBreite"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            // The top level is set only when a level with the stored Par_Ebene_O
                            // name exists, including one created above.
                            Parameter levelO = retElement.get_Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM);
                            if (levelO != null)
                            {
                                String nameLevelO = dataItem.DataDict["Par_Ebene_O"].ToString();
                                if (levels.ContainsKey(nameLevelO))
                                {
                                    levelO.Set(levels[nameLevelO].Id);
                                }
                            }
                        }
                        else if (famSym.LookupParameter("CAx Typ").AsString().Equals("DD") ||
                                 famSym.LookupParameter("CAx Typ").AsString().Equals("DD RU"))
                        {
                            Double rotation = (dataItem.DataDict["Rotation"] as Double?) ?? 0d;
                            retElement.Location.Rotate(axis, rotation);
                            doc.Regenerate();

                            if ((param = retElement.LookupParameter("Versatz")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_Versatz"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            if ((param = retElement.LookupParameter("Offset")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_Offset"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            if ((param = retElement.LookupParameter("Z_Niveauversatz")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_Z_Niveauversatz"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            if ((param = retElement.LookupParameter("Tiefe_Obj")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_Tiefe_Obj"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            if ((param = retElement.LookupParameter("Breite_Obj")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_Breite_Obj"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            if ((param = retElement.LookupParameter("X_Überstand")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_X_Überstand"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            if ((param = retElement.LookupParameter("Y_Überstand")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_Y_Überstand"] as Double?) ?? 0d;
                                param.Set(value);
                            }

                            if ((param = retElement.LookupParameter("Deckenhöhe")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_Deckenhöhe"] as Double?) ?? 0d;
                                param.Set(value);
                            }


                            if ((param = retElement.LookupParameter("Winkel X")) != null)
                            {
                                Double value = (dataItem.DataDict["Par_Winkel_X"] as Double?) ?? 0d;
                                // Winkel X is stored in internal units and written through
                                // SetValueString in the parameter's display unit, with at most two
                                // decimals. Example: 0.785398 with degrees as display unit becomes
                                // 45 and is set as "45".
                                Double winDegrees = UnitUtils.ConvertFromInternalUnits(value, param.DisplayUnitType);
                                param.SetValueString(String.Format("{0:0.##}", winDegrees));
                            }
                        }

                        Parameter comments1 = retElement.LookupParameter("Kommentare");
                        if (comments1 != null)
                        {
                            CultureInfo culture = new CultureInfo("de-DE");
                        }

                        Parameter comment1 = retElement.LookupParameter("CAx_Kommentar");
                        if (comment1 != null)
                        {
                            CultureInfo culture = new CultureInfo("de-DE");
                            // Set last, this replaces the Par_Kommentar value copied above with
                            // "erstellt: " and the timestamp's German short date in the form
                            // dd.MM.yyyy.
                            comment1.Set("erstellt: " + App.TimeStamp.ToString("d", culture));
                        }

                        // Pinning stops the element from being moved in the user interface;
                        // UpdateDatabaseRow unpins it for its move and pins it again.
                        retElement.Pinned = true;
                    }
                    t.Commit();
                }

                // The database link is written only after the Revit transaction has committed, so
                // a rolled-back element never gets a link.
                if (retElement != null)
                {
                    using (SQLiteConnection cn = new SQLiteConnection(String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                           App.ThisApp.FileName)))
                    {
                        using (SQLiteCommand cmd = new SQLiteCommand(cn))
                        {
                            cn.Open();

                            SQLiteTransaction transaction = cn.BeginTransaction();
                            try
                            {
                                cmd.Transaction = transaction;
                                // ImportedUniqueId ties the row to the created element; later
                                // imports, highlights and updates look the element up through it.
                                cmd.CommandText = "UPDATE CAx_Openings SET " +
                                                    "ImportedUniqueId=@familyUniqueId, " +
                                                    "LastRead=@timestamp " +
                                                    "WHERE ExportedUniqueId=@ExpUniqueId";
                                cmd.Prepare();
                                cmd.Parameters.AddWithValue("@familyUniqueId", retElement.UniqueId);

                                cmd.Parameters.AddWithValue("@timestamp", App.TimeStamp);
                                cmd.Parameters.AddWithValue("@ExpUniqueId", dataItem.DataDict["ExportedUniqueId"].ToString());
                                cmd.ExecuteNonQuery();
                                transaction.Commit();
                            }
                            catch (SQLiteException exc)
                            {
                                transaction.Rollback();
                                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                Trace.Indent();
                                Trace.WriteLine(exc.StackTrace);
                                Trace.Unindent();
                                Trace.Flush();
                            }
                            // The created element is counted even when the database update was
                            // rolled back.
                            i_new++;
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                Trace.Indent();
                Trace.WriteLine(exc.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        /// <summary>
        /// Brings an existing imported element in line with its database item, then records the
        /// read in CAx_Openings. The element is found through ImportedUniqueId. When it is gone, or
        /// the symbol has no CAx Typ, nothing changes and nothing is counted. Only SQLite errors
        /// are caught here; other exceptions go to CreateElement, which traces them.
        /// </summary>
        private static void UpdateDatabaseRow(Document doc, FamilySymbol famSym, DataItem dataItem, ref int i_mod)
        {
            try
            {
                FamilyInstance retElement = null;
                using (Transaction t = new Transaction(doc))
                {

                    t.Start("Load family");

                    if (famSym.LookupParameter("CAx Typ") != null)
                    {
                        Element famInstance = doc.GetElement(dataItem.ImportedUniqueId as string);
                        if (famInstance != null)
                        {
                            retElement = doc.GetElement(famInstance.Id) as FamilyInstance;
                            // The element is unpinned for the move and the parameter writes, and
                            // pinned again at the end of this transaction.
                            retElement.Pinned = false;

                            // The new location is parsed in the same x,y,z format as in
                            // InsertDatabaseRow, and the move below uses all three coordinates.
                            String[] words = (dataItem.DataDict["LocationPoint"] as String).Split(',');

                            NumberFormatInfo numberFormat = new NumberFormatInfo() { NumberDecimalSeparator = "." };
                            XYZ newPoint = new XYZ(Double.Parse(words[0], numberFormat), Double.Parse(words[1], numberFormat),
                                           Double.Parse(words[2], numberFormat));

                            // The element moves only when its location differs according to
                            // Util.IsEqual, by the vector from the old point to the new one.
                            LocationPoint point = retElement.Location as LocationPoint;
                            if (!Util.IsEqual(point.Point, newPoint))
                            {
                                ElementTransformUtils.MoveElement(doc, famInstance.Id, newPoint - point.Point);
                            }
                            Parameter parameter;
                            // trade
                            if ((parameter = retElement.LookupParameter("CAx_Gewerk")) != null)
                            {
                                if (!parameter.IsReadOnly)
                                {
                                    String value = dataItem.DataDict["Par_Gewerk"].ToString();
                                    parameter.Set(value);
                                }
                            }

                            // use
                            if ((parameter = retElement.LookupParameter("CAx Nutzung")) != null)
                            {
                                if (!parameter.IsReadOnly)
                                {
                                    String value = dataItem.DataDict["Par_Nutzung"].ToString();
                                    parameter.Set(value);
                                }
                            }

                            // comments
                            if ((parameter = retElement.LookupParameter("Kommentare")) != null)
                            {
                                if (!parameter.IsReadOnly)
                                {
                                    String value = dataItem.DataDict["Par_Kommentare"].ToString();
                                    // Comment values are written only when they differ from the
                                    // current text, so unchanged parameters are not set again.
                                    if (!value.Equals(parameter.AsString()))
                                        parameter.Set(value);

                                }
                            }

                            // comment
                            if ((parameter = retElement.LookupParameter("CAx_Kommentar")) != null)
                            {
                                if (!parameter.IsReadOnly)
                                {
                                    String value = dataItem.DataDict["Par_Kommentar"].ToString();
                                    if (!value.Equals(parameter.AsString()))
                                        parameter.Set(value);

                                }
                            }

                            // Architect and structural comments come from the database only when
                            // it was written after the last import, that is when LastWrite is
                            // later than LastRead. The building-services comments below always
                            // come from the database.
                            if (dataItem.LastWrite > dataItem.LastRead)
                            {
                                if ((parameter = retElement.LookupParameter("CAx_Architekt_Kommentar")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        String value = dataItem.DataDict["Par_Architekt_Kommentar"].ToString();
                                        if (!value.Equals(parameter.AsString()))
                                            parameter.Set(value);
                                    }
                                }

                                if ((parameter = retElement.LookupParameter("CAx_Architekt_WWW_Verweis")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        String value = dataItem.DataDict["Par_Architekt_WWW_Verweis"].ToString();
                                        if (!value.Equals(parameter.AsString()))
                                            parameter.Set(value);
                                    }
                                }

                                if ((parameter = retElement.LookupParameter("CAx_Tragwerk_Kommentar")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        String value = dataItem.DataDict["Par_Tragwerk_Kommentar"].ToString();
                                        if (!value.Equals(parameter.AsString()))
                                            parameter.Set(value);
                                    }
                                }

                                if ((parameter = retElement.LookupParameter("CAx_Tragwerk_WWW_Verweis")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        String value = dataItem.DataDict["Par_Tragwerk_WWW_Verweis"].ToString();
                                        if (!value.Equals(parameter.AsString()))
                                            parameter.Set(value);
                                    }
                                }

                            }
                            if ((parameter = retElement.LookupParameter("CAx_Gebäudetechnik_Kommentar")) != null)
                            {
                                if (!parameter.IsReadOnly)
                                {
                                    String value = dataItem.DataDict["Par_Gebäudetechnik_Kommentar"].ToString();
                                    if (!value.Equals(parameter.AsString()))
                                        parameter.Set(value);

                                }
                            }
                            if ((parameter = retElement.LookupParameter("CAx_Gebäudetechnik_WWW_Verweis")) != null)
                            {
                                if (!parameter.IsReadOnly)
                                {
                                    String value = dataItem.DataDict["Par_Gebäudetechnik_WWW_Verweis"].ToString();
                                    if (!value.Equals(parameter.AsString()))
                                        parameter.Set(value);

                                }
                            }


                            // Type-specific sizes are chosen by CAx Typ as in InsertDatabaseRow.
                            // Here any value starting with DD takes the second branch, and
                            // rotation is not applied again.
                            if (famSym.LookupParameter("CAx Typ").AsString().StartsWith("WS") ||
                                famSym.LookupParameter("CAx Typ").AsString().StartsWith("WD"))
                            {
                                if ((parameter = retElement.LookupParameter("OKB_zu_Achse")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        // normal dimension
                                        Double value = (dataItem.DataDict["Par_OKB_zu_Achse"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }
                                // normal dimension
                                if ((parameter = retElement.LookupParameter("Tiefe")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_Tiefe"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }

                                if ((parameter = retElement.LookupParameter("Trassenbreite")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_Trassenbreite"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }

                                if ((parameter = retElement.LookupParameter("Trassenhöhe")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_Trassenhöhe"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }

                                // normal depth
                                if ((parameter = retElement.LookupParameter("X_Überstand")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_X_Überstand"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }

                                if ((parameter = retElement.LookupParameter("Z_Überstand")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_Z_Überstand"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }

                                // normal height
                                if ((parameter = retElement.LookupParameter("WS Höhe")) != null)
                                {
                                    Double value = (dataItem.DataDict["Par_WsHoehe"] as Double?) ?? 0d;
                                    parameter.Set(value);
                                }

                                if ((parameter = retElement.LookupParameter("WS Höhewert")) != null)
                                {
                                    Double value = (dataItem.DataDict["Par_WsHoehewert"] as Double?) ?? 0d;
                                    parameter.Set(value);
                                }

                                if ((parameter = retElement.LookupParameter("WS Tiefe")) != null)
                                {
                                    Double value = (dataItem.DataDict["Par_WsTiefe"] as Double?) ?? 0d;
                                    parameter.Set(value);
                                }

                                if ((parameter = retElement.LookupParameter("WS Breite")) != null)
                                {
                                    Double value = (dataItem.DataDict["Par_WsBreite"] as Double?) ?? 0d;
                                    parameter.Set(value);
                                }

                            }
                            else if (famSym.LookupParameter("CAx Typ").AsString().StartsWith("DD"))
                            {
                                if ((parameter = retElement.LookupParameter("Versatz")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_Versatz"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }

                                if ((parameter = retElement.LookupParameter("Offset")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_Offset"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }

                                if ((parameter = retElement.LookupParameter("Z_Niveauversatz")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_Z_Niveauversatz"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }

                                if ((parameter = retElement.LookupParameter("Breite_Obj")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_Breite_Obj"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }

                                if ((parameter = retElement.LookupParameter("Tiefe_Obj")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_Tiefe_Obj"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }

                                if ((parameter = retElement.LookupParameter("X_Überstand")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_X_Überstand"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }
                                if ((parameter = retElement.LookupParameter("Y_Überstand")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_Y_Überstand"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }

                                if ((parameter = retElement.LookupParameter("Deckenhöhe")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_Deckenhöhe"] as Double?) ?? 0d;
                                        parameter.Set(value);
                                    }
                                }


                                if ((parameter = retElement.LookupParameter("Winkel X")) != null)
                                {
                                    if (!parameter.IsReadOnly)
                                    {
                                        Double value = (dataItem.DataDict["Par_Winkel_X"] as Double?) ?? 0d;
                                        Double winDegrees = UnitUtils.ConvertFromInternalUnits(value, parameter.DisplayUnitType);
                                        parameter.SetValueString(String.Format("{0:0.##}", winDegrees));
                                    }
                                }
                            }

                            // The change note replaces CAx_Kommentar, including a value copied
                            // from Par_Kommentar earlier in this method, with "geändert: " and the
                            // German short date.
                            if ((parameter = retElement.LookupParameter("CAx_Kommentar")) != null)
                            {
                                if (!parameter.IsReadOnly)
                                {
                                    CultureInfo culture = new CultureInfo("de-DE");
                                    parameter.Set("geändert: " + App.TimeStamp.ToString("d", culture));
                                }
                            }

                            retElement.Pinned = true;
                        }
                    }
                    t.Commit();
                }
                // After Commit, the row's LastRead is set to the import timestamp, keyed by
                // ExportedUniqueId.
                if (retElement != null)
                {
                    using (SQLiteConnection cn = new SQLiteConnection(String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                           App.ThisApp.FileName)))
                    {
                        using (SQLiteCommand cmd = new SQLiteCommand(cn))
                        {
                            cn.Open();

                            SQLiteTransaction transaction = cn.BeginTransaction();
                            try
                            {
                                cmd.Transaction = transaction;
                                cmd.CommandText = "UPDATE CAx_Openings SET LastRead=@timestamp";
                                cmd.Prepare();
                                cmd.Parameters.AddWithValue("@timestamp", App.TimeStamp);
                                cmd.Parameters.AddWithValue("@ExpUniqueId", dataItem.DataDict["ExportedUniqueId"].ToString());

                                // Otherwise those comment columns are written back with the
                                // model's values. A column is added only where the model value
                                // differs from the stored one.
                                if (dataItem.LastWrite < dataItem.LastRead)
                                {
                                    // Example: LastWrite t1 is earlier than LastRead t2, the
                                    // stored architect comment is "B" and the model holds "A". The
                                    // statement then gains ", Par_Architekt_Kommentar=@archComm"
                                    // bound to "A". With equal times, neither this block nor the
                                    // model update above runs.
                                    Parameter paramX = retElement.LookupParameter("CAx_Architekt_Kommentar");
                                    if (paramX != null)
                                    {
                                        String value = dataItem.DataDict["Par_Architekt_Kommentar"].ToString();
                                        if (!value.Equals(paramX.AsString()))
                                        {
                                            cmd.CommandText += ", Par_Architekt_Kommentar=@archComm";
                                            cmd.Parameters.AddWithValue("@archComm", paramX.AsString());
                                        }
                                    }

                                    paramX = retElement.LookupParameter("CAx_Architekt_WWW_Verweis");
                                    if (paramX != null)
                                    {
                                        String value = dataItem.DataDict["Par_Architekt_WWW_Verweis"].ToString();
                                        if (!value.Equals(paramX.AsString()))
                                        {
                                            cmd.CommandText += ", Par_Architekt_WWW_Verweis=@archWeb";
                                            cmd.Parameters.AddWithValue("@archWeb", paramX.AsString());
                                        }
                                    }

                                    paramX = retElement.LookupParameter("CAx_Tragwerk_Kommentar");
                                    if (paramX != null)
                                    {
                                        String value = dataItem.DataDict["Par_Tragwerk_Kommentar"].ToString();
                                        if (!value.Equals(paramX.AsString()))
                                        {
                                            cmd.CommandText += ", Par_Tragwerk_Kommentar=@structComm";
                                            cmd.Parameters.AddWithValue("@structComm", paramX.AsString());
                                        }
                                    }
                                    paramX = retElement.LookupParameter("CAx_Tragwerk_WWW_Verweis");
                                    if (paramX != null)
                                    {
                                        String value = dataItem.DataDict["Par_Tragwerk_WWW_Verweis"].ToString();
                                        if (!value.Equals(paramX.AsString()))
                                        {
                                            cmd.CommandText += ", Par_Tragwerk_WWW_Verweis=@structWeb";
                                            cmd.Parameters.AddWithValue("@structWeb", paramX.AsString());
                                        }
                                    }
                                }
                                // The WHERE clause is appended after any optional columns, so it
                                // always ends the statement.
                                cmd.CommandText += " WHERE ExportedUniqueId=@ExpUniqueId";
                                cmd.ExecuteNonQuery();

                                transaction.Commit();
                            }
                            catch (Exception exc)
                            {
                                transaction.Rollback();
                                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                                Trace.Indent();
                                Trace.WriteLine(exc.StackTrace);
                                Trace.Unindent();
                                Trace.Flush();
                            }
                            finally
                            {
                                cn.Close();

                            }
                            // The element is counted even when the database update was rolled
                            // back.
                            i_mod++;

                        }
                    }
                }
            }
            catch (SQLiteException exc)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                Trace.Indent();
                Trace.WriteLine(exc.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        /// <summary>
        /// Builds one DataItem per family instance whose type has CAx_KZ equal to AUSSP, filling
        /// ParaDict with identity, placement, level and parameter values read from the model. Each
        /// item starts with RowType Default and is marked as never imported: ImportedUniqueId is
        /// the Guid.Empty string and LastRead is DateTime.MinValue. Its LastWrite is App.TimeStamp,
        /// which the callers set just before. Other elements in the collection are ignored.
        /// </summary>
        public static List<DataItem> GetElementParameterValues(Document doc, ICollection<Autodesk.Revit.DB.ElementId> collection)
        {
            List<DataItem> lDataItems = new List<DataItem>();

            foreach (ElementId id in collection)
            {
                if (doc.GetElement(id) is FamilyInstance famInst)
                {

                    var param = famInst.Symbol.LookupParameter("CAx_KZ");
                    // HasValue is checked before AsString. Types without CAx_KZ, or with another
                    // value, yield no item.
                    if (param != null && param.HasValue && param.AsString().Equals("AUSSP"))
                    {
                        lDataItems.Add(new DataItem(new Dictionary<string, object>(), new Dictionary<string, object>()));
                        lDataItems.Last().RowType = DataRowType.Default;
                        // Several fields are set in ParaDict and in the matching DataItem property
                        // by chained assignment; DataDict receives only CAx_KZ here.
                        lDataItems.Last().ParaDict["CAx_KZ"] = lDataItems.Last().DataDict["CAx_KZ"] = param.AsString();
                        lDataItems.Last().ParaDict["ExportedUniqueId"] = lDataItems.Last().ExportedUniqueId = famInst.UniqueId;
                        lDataItems.Last().ParaDict["ImportedUniqueId"] = lDataItems.Last().ImportedUniqueId = Guid.Empty.ToString();
                        lDataItems.Last().ParaDict["LastWrite"] = lDataItems.Last().LastWrite = App.TimeStamp;
                        lDataItems.Last().ParaDict["LastRead"] = lDataItems.Last().LastRead = DateTime.MinValue;
                        lDataItems.Last().ParaDict["CategoryName"] = famInst.Symbol.Family.FamilyCategory.Name;
                        lDataItems.Last().ParaDict["FamilyName"] = lDataItems.Last().FamilyName = famInst.Symbol.Family.Name;
                        lDataItems.Last().ParaDict["FamilySymbolName"] = famInst.Symbol.Name;
                        // Location and rotation are recorded only for instances placed by a point.
                        if (famInst.Location is LocationPoint locationPoint)
                        {
                            lDataItems.Last().ParaDict["LocationPoint"] = lDataItems.Last().LocationPoint = Util.PointString(locationPoint.Point);
                            lDataItems.Last().ParaDict["Rotation"] = locationPoint.Rotation;
                        }


                        // Par_Ebene_B and Par_Ebene_H hold the base level's name and elevation,
                        // the same keys InsertDatabaseRow reads from DataDict to find or create
                        // the level.
                        Level level;
                        if ((level = doc.GetElement(famInst.LevelId) as Level) != null)
                        {
                            lDataItems.Last().ParaDict["Par_Ebene_B"] = lDataItems.Last().LevelName_B = level.Name;
                            lDataItems.Last().ParaDict["Par_Ebene_H"] = lDataItems.Last().Level = level.Elevation;
                        }

                        // Par_Ebene_O holds the top level's name when the instance has a top-level
                        // parameter with a value.
                        Parameter lParameter = famInst.get_Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM);
                        if (lParameter != null && lParameter.HasValue)
                        {
                            Level l_level = doc.GetElement(lParameter.AsElementId()) as Level;
                            String l_name = l_level.Name;
                            lDataItems.Last().ParaDict["Par_Ebene_O"] = lDataItems.Last().LevelName_O = l_name;
                        }

                        lDataItems.Last().ParaDict["FacingOrientation"] = Util.PointString(famInst.FacingOrientation);
                        lDataItems.Last().ParaDict["HandOrientation"] = Util.PointString(famInst.HandOrientation);
                        // ID_Number starts at 0 here. ExportElement replaces it with the stored
                        // number for an existing row, or with null for a new row.
                        lDataItems.Last().ParaDict["ID_Number"] = 0L;

                        // Parameter values from App.DbParamNamesDict are added last, so a column
                        // of the same name overwrites any key written above.
                        InsertParamsInList(famInst, lDataItems.Last());
                    }
                }
            }
            return lDataItems;
        }

        /// <summary>
        /// Get data stored in database
        /// </summary>
        public static Dictionary<string, object> GetDatabaseParameterValues()
        {

            // Returns every CAx_Openings row keyed by its second column, as ExportElement does, or
            // null when the table is empty. A duplicate or null key in that column makes
            // ToDictionary throw.
            using (SQLiteConnection cn = new SQLiteConnection(String.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;",
                                   App.ThisApp.FileName)))
            {
                using (SQLiteCommand cmd = new SQLiteCommand())
                {

                    cmd.Connection = cn;
                    cmd.CommandText = String.Format($"SELECT * FROM CAx_Openings");
                    cn.Open();

                    HashSet<string> Exporteds = new HashSet<string>();

                    SQLiteDataReader reader = cmd.ExecuteReader();
                    using (DataTable dt = new DataTable())
                    {

                        dt.Load(reader, LoadOption.OverwriteChanges);
                        if (dt.Rows.Count > 0)
                        {
                            return dt.AsEnumerable()
                              .ToDictionary<DataRow, string, object>((row) => row.Field<string>(1), (row) => row);
                        }

                    }
                }
            }
            return null;
        }

        private Autodesk.Revit.DB.XYZ getP3(Autodesk.Revit.UI.UIDocument uidoc)
        {
            UIView uiView = GetActiveUiView(uidoc);
            Autodesk.Revit.DB.Rectangle windowRectangle = uiView.GetWindowRectangle();

            System.Drawing.Point mp = System.Windows.Forms.Cursor.Position;
            System.Windows.Forms.Cursor.Position = new System.Drawing.Point(mp.X, mp.Y);
            double xt = (Convert.ToDouble(mp.X) - windowRectangle.Left) / (windowRectangle.Right - windowRectangle.Left);
            double yt = (Convert.ToDouble(mp.Y) - windowRectangle.Bottom) / (windowRectangle.Top - windowRectangle.Bottom);

            IList<Autodesk.Revit.DB.XYZ> zoomCorners = uiView.GetZoomCorners();
            Autodesk.Revit.DB.XYZ zoomMin = zoomCorners[0];
            Autodesk.Revit.DB.XYZ vector = zoomCorners[1] - zoomMin;
            return (zoomMin + (xt * vector.X * Autodesk.Revit.DB.XYZ.BasisX + yt * vector.Y * Autodesk.Revit.DB.XYZ.BasisY));

        }

        private Autodesk.Revit.UI.UIView GetActiveUiView(Autodesk.Revit.UI.UIDocument uidoc)
        {
            Autodesk.Revit.DB.View activeView = uidoc.Document.ActiveView;
            IList<Autodesk.Revit.UI.UIView> uiviews = uidoc.GetOpenUIViews();
            UIView ui = null;
            foreach (UIView uiv in uiviews)
                if (uiv.ViewId.Equals(activeView.Id))
                {
                    ui = uiv;
                    break;
                }
            return ui;
        }

        /// <summary>
        /// Handles Revit's FailuresProcessing event while an import runs. Every failure message is
        /// deleted with DeleteWarning. Duplicate-instance messages first store their first two
        /// failing element ids in overlappingElements. A message whose deletion throws is traced
        /// and left in place.
        /// </summary>
        public static void FailuresProcessor(object sender, FailuresProcessingEventArgs e)
        {
            Boolean remove = false;
            using (UIApplication res = new UIApplication(sender as Autodesk.Revit.ApplicationServices.Application))
            {
                // get failure and setup failureAccessor
                Document doc = res.ActiveUIDocument.Document;
                FailuresAccessor failuresAccessor = e.GetFailuresAccessor();

                // get failureMessages and check for duplicate elements
                foreach (FailureMessageAccessor fma in failuresAccessor.GetFailureMessages().ToList())
                {
                    try
                    {
                        FailureDefinitionId failId = fma.GetFailureDefinitionId();
                        if (failId != BuiltInFailures.InaccurateFailures.InaccurateSketchLine &&
                            failId != BuiltInFailures.InaccurateFailures.InaccurateLine &&
                            failId == BuiltInFailures.OverlapFailures.DuplicateInstances)
                        {
                            var results = fma.GetFailingElementIds().ToList();
                            // Only the first pair for a given first element is kept, and later
                            // duplicates of that element are ignored.
                            if (!overlappingElements.ContainsKey(results[0]))
                            {
                                overlappingElements.Add(results[0], results[1]);
                            }
                        }
                        // Every message is deleted, duplicate or not, so none of them remain once
                        // processing ends.
                        failuresAccessor.DeleteWarning(fma);
                        remove = true;
                    }
                    catch (Exception exc)
                    {
                        Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, exc.Message));
                        Trace.Indent();
                        Trace.WriteLine(exc.StackTrace);
                        Trace.Unindent();
                        Trace.Flush();
                    }
                }

                if (remove)
                    e.SetProcessingResult(FailureProcessingResult.ProceedWithCommit);
                e.SetProcessingResult(FailureProcessingResult.Continue);
            }
        }
    }
}
