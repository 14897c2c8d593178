/*
 * Runs the add-in end to end against XML models and throwaway SQLite files, checking results both
 * in the model and directly in the database. Open makes a model the active document and starts the
 * add-in on its first call in the run, and Send hands a request to a fresh handler and lets the
 * host run the raised event. ExportAndImport is the shared setup: it writes the MEP model's
 * openings as New rows into a new database and imports those rows into the architecture model, so
 * most tests start from two linked openings, one on OG and one on EG. App.ThisApp persists between
 * tests, but each test gets its own model documents and its own database file.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Xunit;

// App, the handler's counters and the database file are static: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace OpeningsTransfer.Tests
{
    public class OpeningsTransferTests
    {
        /// <summary>
        /// Three folders up from the test assembly's directory; the model XML files are read
        /// relative to this path.
        /// </summary>
        static readonly string Source = Path.Combine(Path.GetDirectoryName(typeof(OpeningsTransferTests).Assembly.Location), "..", "..", "..");
        /// <summary>
        /// Replaced on every Open, so Send and the selection checks always act on the most recently
        /// opened model.
        /// </summary>
        static UIApplication uiapp;
        /// <summary>
        /// Guards the Idle subscription so it is added once per thread; without it every Open would
        /// add another handler.
        /// </summary>
        [ThreadStatic] static bool answering;

        /// <summary>
        /// Opens a test model as the active document; the first call starts the add-in as Revit
        /// does. Message boxes that the jobs show are answered with their default button.
        /// </summary>
        static Document Open(string model)
        {
            // A fresh Application and document are built from the XML on every call, so model
            // changes never carry over between tests.
            var application = new Autodesk.Revit.ApplicationServices.Application();
            Document doc = Document.FromXml(File.ReadAllText(Path.Combine(Source, model)), application);
            uiapp = new UIApplication(application) { ActiveUIDocument = new UIDocument(doc) };
            // Startup runs only while App.ThisApp is null, so later calls leave the running add-in
            // as it is and only swap the active document.
            if (App.ThisApp == null)
            {
                // the shared tab that EvroTix, loaded before, makes in Revit
                var uicapp = new UIControlledApplication(uiapp);
                // The tab is created before OnStartup, so the add-in finds it already present, as
                // when another add-in made it first.
                uicapp.CreateRibbonTab("RALDERIO");
                Assert.Equal(Result.Succeeded, new App().OnStartup(uicapp));
            }
            if (!answering)
            {
                // On each idle pass, every modal WinForms form with an AcceptButton gets that
                // button clicked. Jobs that ask a question therefore continue with the default
                // answer instead of blocking, which the duplicate-import test relies on.
                System.Windows.Forms.Application.Idle += (s, e) =>
                {
                    // ToList copies the forms first, because a click can close a form and change
                    // OpenForms while it is being enumerated.
                    foreach (var form in System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().ToList())
                        if (form.Modal && form.AcceptButton is System.Windows.Forms.IButtonControl b) b.PerformClick();
                };
                answering = true;
            }
            return doc;
        }

        /// <summary>A new database made by the shipped OpeningsTransfer.sql ("New DB"), in a folder of its own.</summary>
        static string NewDb()
        {
            // Each database gets its own GUID-named temp folder, so the openings_org.db3 backup
            // written beside it during import can't be mistaken for another test's backup.
            string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ot-" + Guid.NewGuid())).FullName;
            string db = Path.Combine(dir, "openings.db3");
            using (var con = new SQLiteConnection("Data Source=" + db))
            using (var cmd = new SQLiteCommand(File.ReadAllText(Path.Combine(App.AddinDirectory, "OpeningsTransfer.sql")), con))
            {
                con.Open();
                // The whole schema script runs as one ExecuteNonQuery, creating every table the
                // add-in expects.
                cmd.ExecuteNonQuery();
            }
            return db;
        }

        /// <summary>
        /// Opens a new connection for each statement and loads any result rows into a DataTable.
        /// For INSERT, UPDATE or DELETE the returned table is simply empty. Opening a path that
        /// does not exist creates the file, as the Adjust_fails test uses.
        /// </summary>
        static DataTable Sql(string db, string sql)
        {
            using (var con = new SQLiteConnection("Data Source=" + db))
            using (var cmd = new SQLiteCommand(sql, con))
            {
                con.Open();
                var t = new DataTable();
                using (var reader = cmd.ExecuteReader()) t.Load(reader);
                return t;
            }
        }

        /// <summary>Sends a request as the windows do and lets the host run the external events.</summary>
        static void Send(RequestId id, IList<DataItem> items)
        {
            // A new handler and external event replace App.ThisApp's pair on each call, so nothing
            // left in an earlier handler is reused.
            var handler = new RequestHandler();
            App.ThisApp.MyHandler = handler;
            App.ThisApp.MyExEvent = ExternalEvent.Create(handler);
            handler.Request.MakeXRequest(new ExchangeRequest { ReqId = id, SelListe = items });
            App.ThisApp.MyExEvent.Raise();
            // Send returns only after RunPending has let the host run the raised event, so callers
            // assert on the model and database right after.
            ExternalEvent.RunPending(uiapp);
        }

        /// <summary>The rows of CAx_Openings as the read window lists them.</summary>
        static List<DataItem> Rows(string db, DataRowType type)
        {
            // Every column is put into both ParaDict and DataDict, so the two sides of a row
            // listed here are equal. The id columns are cast to string, so a NULL ExportedUniqueId
            // or ImportedUniqueId would throw here.
            return Sql(db, "SELECT * FROM CAx_Openings").AsEnumerable().Select(r => new DataItem
            {
                ParaDict = r.Table.Columns.Cast<DataColumn>().ToDictionary(c => c.ColumnName, c => r[c]),
                DataDict = r.Table.Columns.Cast<DataColumn>().ToDictionary(c => c.ColumnName, c => r[c]),
                ExportedUniqueId = (string)r["ExportedUniqueId"],
                ImportedUniqueId = (string)r["ImportedUniqueId"],
                RowType = type
            }).ToList();
        }

        static List<FamilyInstance> Openings(Document doc)
        {
            // Every FamilyInstance in the document; in these models they are the openings.
            return new FilteredElementCollector(doc).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>().ToList();
        }

        /// <summary>The MEP model's openings written to a new database, then read into the architecture model.</summary>
        static Document ExportAndImport(string db, string sqlBeforeImport = null)
        {
            Document mep = Open("mep.xml");
            App.ThisApp.FileName = db;
            // Every opening read from the MEP model is marked New, so the export inserts each one
            // as a row.
            List<DataItem> items = OpeningsTransferHelper.ReadElementParameters(mep).Values.ToList();
            items.ForEach(i => i.RowType = DataRowType.New);
            Send(RequestId.ExportElementsToDatabase, items);
            // Runs between export and import, letting a test change the database that the import
            // then reads.
            if (sqlBeforeImport != null) Sql(db, sqlBeforeImport);

            // Opening the architecture model makes it the active document that the import Send
            // acts on.
            Document arch = Open("arch.xml");
            Send(RequestId.ImportElementsFromDatabase, Rows(db, DataRowType.New));
            return arch;
        }

        /// <summary>The imported opening on OG, with an architect's comment set in the model.</summary>
        static FamilyInstance CommentOnOG(Document arch)
        {
            // Single throws unless exactly one opening sits on level OG.
            FamilyInstance og = Openings(arch).Single(f => arch.GetElement(f.LevelId).Name == "OG");
            using (var t = new Transaction(arch, "comment"))
            {
                t.Start();
                // Model changes need an open transaction; this gives the OG opening a value that
                // its database row lacks, so Adjust lists it.
                og.LookupParameter("CAx_Architekt_Kommentar").Set("Sturz prüfen");
                t.Commit();
            }
            return og;
        }

        [Fact]
        public void Export_writes_rows_families_and_log_and_import_creates_the_openings()
        {
            string db = NewDb();
            Document arch = ExportAndImport(db);

            DataTable rows = Sql(db, "SELECT * FROM CAx_Openings ORDER BY ExportedUniqueId");
            Assert.Equal(2, rows.Rows.Count);
            DataRow og = rows.AsEnumerable().Single(r => (string)r["Par_Ebene_B"] == "OG");
            // The elevation is stored in feet, the same 10.0 that the created level gets.
            Assert.Equal(10.0, og["Par_Ebene_H"]);
            Assert.Equal(0.8, og["Par_Tiefe"]);
            Assert.Equal("HLS", og["Par_Gewerk"]);
            // LocationPoint is stored as raw "x,y,z" text in feet, the format
            // DataItem.SLocationPoint parses.
            Assert.Equal("3,4,0", og["LocationPoint"]);
            DataTable families = Sql(db, "SELECT * FROM CAx_Families");
            Assert.Equal("CAx_WD.rfa", families.Rows.Cast<DataRow>().Single()["FamilyName"]);
            Assert.Equal("OST_GenericModel", families.Rows[0]["Category"]);
            // UserLog gains one row per job in ID order: the export first with Is_TgaUser true,
            // then the import with false.
            Assert.Equal(new object[] { true, false }, Sql(db, "SELECT Is_TgaUser FROM UserLog ORDER BY ID").AsEnumerable().Select(r => r[0]).ToArray());

            // the family came from the blob; the missing level OG and its plan were created
            Assert.Single(new FilteredElementCollector(arch).OfClass(typeof(Family)));
            Level level = new FilteredElementCollector(arch).OfClass(typeof(Level)).Cast<Level>().Single(l => l.Name == "OG");
            Assert.Equal(10.0, level.Elevation);
            Assert.Single(new FilteredElementCollector(arch).OfClass(typeof(ViewPlan)).Cast<View>(), v => v.Name == "OG");
            FamilyInstance fi = Openings(arch).Single(f => f.LevelId == level.Id);
            Assert.True(((LocationPoint)fi.Location).Point.IsAlmostEqualTo(new XYZ(3, 4, 0)));
            // The rotation of 1.5 radians carried in the row is compared to nine decimals.
            Assert.Equal(1.5, ((LocationPoint)fi.Location).Rotation, 9);
            Assert.Equal(0.8, fi.LookupParameter("Tiefe").AsDouble());
            Assert.StartsWith("erstellt: ", fi.LookupParameter("CAx_Kommentar").AsString());
            Assert.True(fi.Pinned);

            // each row now links the imported instance; the database was backed up first
            Assert.Equal(fi.UniqueId, Sql(db, "SELECT ImportedUniqueId FROM CAx_Openings WHERE Par_Ebene_B = 'OG'").Rows[0][0]);
            // openings_org.db3 sits in the same folder as the database, which NewDb made private
            // to this test.
            Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(db), "openings_org.db3")));
        }

        [Fact]
        public void Export_reads_the_openings_past_a_line_based_one_and_import_skips_a_family_row_without_blob()
        {
            // the opening on OG placed along a line: the one on EG is still read
            string model = Path.Combine(Path.GetTempPath(), "ot-line-" + Guid.NewGuid() + ".xml");
            // The replacement turns the OG opening's point location into a line from 3,4,0 to
            // 6,4,0.
            File.WriteAllText(model, File.ReadAllText(Path.Combine(Source, "mep.xml")).Replace(
                "point=\"3,4,0\" rotation=\"1.5\" category=\"OST_GenericModel\">",
                "category=\"OST_GenericModel\"><Location><Line p0=\"3,4,0\" p1=\"6,4,0\"/></Location>"));
            Dictionary<string, DataItem> read = OpeningsTransferHelper.ReadElementParameters(Open(model));
            // The line-based opening doesn't stop the read: both openings come back.
            Assert.Equal(2, read.Count);
            Assert.Equal("8,4,0", read.Values.Last().LocationPoint);

            // a second row of the family with no blob: the family still loads and both openings are made
            Document arch = ExportAndImport(NewDb(), "INSERT INTO CAx_Families (Category, FamilyName) VALUES ('OST_GenericModel', 'CAx_WD.rfa')");
            Assert.Equal(2, Openings(arch).Count);
        }

        [Fact]
        public void Reimport_moves_updated_openings_and_deletes_removed_ones()
        {
            string db = NewDb();
            Document arch = ExportAndImport(db);
            // Moves the OG row in the database alone, as an edit made outside this model would.
            Sql(db, "UPDATE CAx_Openings SET LocationPoint = '5,4,0' WHERE Par_Ebene_B = 'OG'");

            List<DataItem> rows = Rows(db, DataRowType.Updated);
            DataItem removed = rows.Single(r => (string)r.DataDict["Par_Ebene_B"] == "EG");
            // All rows go as Updated except EG, which is marked Removed. The import deletes EG's
            // instance and its row and moves OG.
            removed.RowType = DataRowType.Removed;
            Send(RequestId.ImportElementsFromDatabase, rows);

            FamilyInstance moved = Openings(arch).Single();
            Assert.True(((LocationPoint)moved.Location).Point.IsAlmostEqualTo(new XYZ(5, 4, 0)));
            Assert.StartsWith("geändert: ", moved.LookupParameter("CAx_Kommentar").AsString());
            Assert.Null(arch.GetElement(removed.ImportedUniqueId));
            // Only the OG row is left in CAx_Openings.
            Assert.Equal("OG", Sql(db, "SELECT Par_Ebene_B FROM CAx_Openings").Rows.Cast<DataRow>().Single()[0]);
        }

        [Fact]
        public void Importing_twice_as_new_deletes_the_duplicates()
        {
            string db = NewDb();
            Document arch = ExportAndImport(db);
            List<string> first = Openings(arch).Select(f => f.UniqueId).ToList();

            // the default answer (Yes) deletes the new twins
            Send(RequestId.ImportElementsFromDatabase, Rows(db, DataRowType.New));

            // Same ids in the same order: the second import's new twins were deleted and the
            // originals kept.
            Assert.Equal(first, Openings(arch).Select(f => f.UniqueId).ToList());
        }

        [Fact]
        public void Adjust_lists_only_differing_openings_and_copies_values_both_ways()
        {
            string db = NewDb();
            Document arch = ExportAndImport(db);
            FamilyInstance og = CommentOnOG(arch);

            // the import side is recognised; the opening on EG has equal values and is not listed
            Dictionary<string, DataItem> list = OpeningsTransferHelper.ReadElementDBParameters(arch, true, true);
            // Reading the architecture model sets App.FieldIdx to ImportIdx, so rows are matched
            // through ImportedUniqueId.
            Assert.Equal(TransferIndex.ImportIdx, App.FieldIdx);
            DataItem item = list.Values.Single();
            Assert.Equal(og.UniqueId, item.ImportedUniqueId);

            // Updated: the model's value goes into the database
            Func<DataRowType, List<DataItem>> asListed = type => list.Values.Select(v => new DataItem
            {
                DataDict = v.DataDict, ParaDict = v.ParaDict, RowType = type,
                ExportedUniqueId = (string)v.DataDict["ExportedUniqueId"], ImportedUniqueId = (string)v.DataDict["ImportedUniqueId"]
            }).ToList();
            Send(RequestId.AdjustComments, asListed(DataRowType.Updated));
            DataRow row = Sql(db, "SELECT * FROM CAx_Openings WHERE Par_Ebene_B = 'OG'").Rows[0];
            Assert.Equal("Sturz prüfen", row["Par_Architekt_Kommentar"]);
            // The mask checks only bit 8 of FromUser, so other bits may also be set.
            Assert.Equal(8, Convert.ToInt32(row["FromUser"]) & 8);

            // UpdatedExt: the database's values go into the model
            Send(RequestId.AdjustComments, asListed(DataRowType.UpdatedExt));
            Assert.Equal("HLS", og.LookupParameter("CAx_Gewerk").AsString());
            Assert.Equal("Zuluft", og.LookupParameter("CAx_Gebäudetechnik_Kommentar").AsString());
        }

        [Fact]
        public void Adjust_lists_the_differing_openings_past_one_without_a_stored_row()
        {
            string db = NewDb();
            Document arch = ExportAndImport(db);
            // the opening on OG, read first, has no row any more; the one on EG differs after it
            Sql(db, "DELETE FROM CAx_Openings WHERE Par_Ebene_B = 'OG'");
            FamilyInstance eg = Openings(arch).Single(f => arch.GetElement(f.LevelId).Name == "EG");
            using (var t = new Transaction(arch, "comment"))
            {
                t.Start();
                eg.LookupParameter("CAx_Architekt_Kommentar").Set("Brüstung prüfen");
                t.Commit();
            }

            // EG is still returned, so a missing row is skipped rather than ending the read.
            Assert.Equal(eg.UniqueId, OpeningsTransferHelper.ReadElementDBParameters(arch, true, true).Values.Single().ImportedUniqueId);
        }

        [Fact]
        public void Adjust_fails_on_a_file_that_holds_no_openings_table()
        {
            Document arch = ExportAndImport(NewDb());
            string other = Path.Combine(Path.GetTempPath(), "ot-" + Guid.NewGuid() + ".db3");
            // Creates a new file holding one unrelated table and points the add-in at it.
            Sql(other, "CREATE TABLE Other (Id INTEGER)");
            App.ThisApp.FileName = other;

            // ThrowsAny also accepts types derived from SQLiteException.
            Assert.ThrowsAny<SQLiteException>(() => OpeningsTransferHelper.ReadElementDBParameters(arch, true, true));
        }

        [Fact]
        public void Adjust_writes_the_model_comment_back_also_where_FromUser_is_null()
        {
            string db = NewDb();
            Document arch = ExportAndImport(db);
            CommentOnOG(arch);
            // Clears FromUser on every row.
            Sql(db, "UPDATE CAx_Openings SET FromUser = NULL");

            DataItem item = OpeningsTransferHelper.ReadElementDBParameters(arch, true, true).Values.Single();
            Send(RequestId.AdjustComments, new List<DataItem> { new DataItem
            {
                DataDict = item.DataDict, ParaDict = item.ParaDict, RowType = DataRowType.Updated,
                ExportedUniqueId = (string)item.DataDict["ExportedUniqueId"], ImportedUniqueId = (string)item.DataDict["ImportedUniqueId"]
            } });

            // The model comment is still written, so a NULL FromUser doesn't block an Updated row.
            Assert.Equal("Sturz prüfen", Sql(db, "SELECT Par_Architekt_Kommentar FROM CAx_Openings WHERE Par_Ebene_B = 'OG'").Rows[0][0]);
        }

        [Fact]
        public void Highlight_of_the_exchange_window_selects_the_linked_openings()
        {
            string db = NewDb();
            Document arch = ExportAndImport(db);

            Send(RequestId.HighlightRvtDb, Rows(db, DataRowType.Unchanged));

            // Both sides are sorted by integer value, so only the set of selected ids is compared,
            // not their order.
            Assert.Equal(Openings(arch).Select(f => f.Id).OrderBy(i => i.IntegerValue), uiapp.ActiveUIDocument.Selection.GetElementIds().OrderBy(i => i.IntegerValue));
        }

        [Fact]
        public void Password_hash_verifies_the_password_it_was_made_from()
        {
            string stored = Convert.ToBase64String(new PasswordHash("tga-geheim").ToArray());

            var hash = new PasswordHash(Convert.FromBase64String(stored));
            Assert.True(hash.Verify("tga-geheim"));
            Assert.False(hash.Verify("aca-geheim"));
            // Two hashes of the same password give different stored bytes, yet each verifies that
            // password.
            Assert.NotEqual(stored, Convert.ToBase64String(new PasswordHash("tga-geheim").ToArray()));
        }

        [Fact]
        public void Selection_watcher_reports_each_change_of_the_revit_selection_once()
        {
            Document doc = Open("mep.xml");
            // The watcher reports through OnSelectionChangedDelegate, which receives the watcher
            // itself as sender.
            var watcher = new SelectionChangedWatcher(null);
            var seen = new List<string>();
            watcher.OnSelectionChangedDelegate = (s, e) => seen.Add(string.Join(",", ((SelectionChangedWatcher)s).Selection));
            var uicapp = new UIControlledApplication(uiapp);
            watcher.addHandlerToIdleTask(uicapp);

            uiapp.ActiveUIDocument.Selection.SetElementIds(new List<ElementId> { new ElementId(20) });
            uiapp.RaiseIdling();
            // A second idle pass with an unchanged selection adds nothing to seen.
            uiapp.RaiseIdling();
            uiapp.ActiveUIDocument.Selection.SetElementIds(new List<ElementId> { new ElementId(21) });
            uiapp.RaiseIdling();
            uiapp.ActiveUIDocument.Selection.SetElementIds(new List<ElementId>());
            // Clearing the selection is reported too, joined as an empty string.
            uiapp.RaiseIdling();
            watcher.removeHandlerFromIdleTask(uicapp);
            uiapp.ActiveUIDocument.Selection.SetElementIds(new List<ElementId> { new ElementId(20) });
            // After removeHandlerFromIdleTask, idle passes no longer reach the watcher, so this
            // change is not reported.
            uiapp.RaiseIdling();

            Assert.Equal(new[] { "20", "21", "" }, seen);
        }
    }
}
