/*
 * A modeless Revit window that reads the CAx_Openings table of a SQLite file and lists its rows in
 * a data grid. The rows are filtered by level, by the load-bearing flag and by change-state
 * checkboxes. Each row's change state comes from its LastRead and LastWrite timestamps. Actions on
 * the selected rows become ExchangeRequests, which are handed to the RequestHandler and run when
 * the ExternalEvent is raised. The handler side then calls back into ReadParameterData,
 * ChangeSelection, ResetSelection, SetInfoText or the progress bar. State shared with the rest of
 * the add-in lives in App.ThisApp.FileName (the current database path), App.OpeningsList (the
 * listed rows keyed by ImportedUniqueId) and App.CancelImport.
 */
#region Namespaces

using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using LanvaRen.Resources;
using VelvaTro_Utils;
using Microsoft.Win32;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Data.OleDb;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media.Imaging;

using STB = VelvaTro_Utils.Util;
using LanvaRen;
using System.ComponentModel;
#endregion // Namespaces


namespace LanvaRen
{
    /// <summary>
    /// Interaction logic for OTReadModlessForm.xaml
    /// </summary>
    public partial class OTReadModlessForm : Window
    {
        #region Members 

        /// <summary>
        /// Maps a level elevation (Par_Ebene_H) to a level name (Par_Ebene_B). Because elevation is
        /// the key, each elevation is listed once and the first name read for it is kept. It is
        /// rebuilt only when a database file is picked, and it feeds the level list box.
        /// </summary>
        Dictionary<double, string> m_levels = new Dictionary<double, string>();

        UIApplication m_uiapp;
        /// <summary>
        /// The handler receives each request through MakeRequest; m_ExEvent is then raised so Revit
        /// runs it.
        /// </summary>
        RequestHandler m_Handler;
        ExternalEvent m_ExEvent;

        /// <summary>
        /// Holds the last list passed to ReadProjectData.
        /// </summary>
        List<DataItem> m_openingsList;
        

        public Semaphore Sem;
        /// <summary>
        /// Used by the refresh and comment buttons, which log errors instead of tracing them.
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(OTReadModlessForm));


        private static string m_addInPath = typeof(App).Assembly.Location;
        private static string m_addinDirectory = Path.GetDirectoryName(m_addInPath);

        /// <summary>
        /// Names of the levels whose rows a refresh (refreshOnly) keeps. A full read adds every
        /// row's level to it, and the level list box replaces its contents whenever at least one
        /// level is selected.
        /// </summary>
        public HashSet<string> SelectedLevels { get; set; } = new HashSet<string>();

        /// <summary>
        /// Starts with fixed geometry and level column names; the constructor appends the values of
        /// App.DbParamNamesDict.
        /// </summary>
        List<string> dataColumsKeys = new List<string> { "LocationPoint",  "Rotation",
            "FacingOrientation", "HandOrientation", "Rotation", "Par_Ebene_B", "Par_Ebene_H","Par_Ebene_O" };
        #endregion // Members

        #region Properties
        /// <summary>
        /// Exposes the progress bar so request-side code can advance it; its Maximum is set to the
        /// number of selected rows before an import request.
        /// </summary>
        public ProgressBar ReadProgressBar
        {
            get
            {
                return ProgressBar_readOpenings;
            }
        }

        public bool ElementNotInDB
        {
            get
            {
                // Casting IsChecked (a bool?) to bool needs the checkbox to be checked or
                // unchecked; a null, indeterminate state would throw here. When true, rows
                // classified as New are listed.
                return (bool)CheckBox_notInDb.IsChecked;
            }
        }
        public bool ElementModifiedExtern
        {
            get
            {
                // When true, rows classified as UpdatedExt (changed in the database after the last
                // read) are listed.
                return (bool)CheckBox_ModifiedExtern.IsChecked;
            }
        }
        public bool ElementEqualDB
        {
            get
            {
                // When true, rows classified as EqualDB are listed.
                return (bool)CheckBox_match.IsChecked;
            }
        }

        public bool DbItemNotInProject
        {
            get
            {
                // When true, rows classified as Removed are listed.
                return (bool)CheckBox_notInProject.IsChecked;
            }
        }

        public bool ItemInStructural
        {
            get
            {
                // When unchecked, SyncWithDB skips every row whose Basis_Bauteil_Tragend is true.
                return (bool)CheckBox_inStructural.IsChecked;
            }
        }
        public bool ItemNotInStructural
        {
            get
            {
                // When unchecked, SyncWithDB skips every row whose Basis_Bauteil_Tragend is false.
                return (bool)CheckBox_notInStructural.IsChecked;
            }
        }
        #endregion

        #region Construction
        /// <summary>
        /// Construction
        /// </summary>
        public OTReadModlessForm(UIApplication uiapp, 
            ExternalEvent exEvent, 
            RequestHandler handler)
        {
            // The UI culture is set before InitializeComponent and Localize, so every VelvaTro
            // resource lookup below resolves in that language.
            System.Threading.Thread.CurrentThread.CurrentUICulture = LanvaRen.Resources.Data.Language;
            InitializeComponent();
            Localize();

            // Appended after construction of the fixed list, so the database parameter names
            // follow the fixed keys.
            dataColumsKeys.AddRange(App.DbParamNamesDict.Values);
            m_uiapp = uiapp;
            m_Handler = handler;
            m_ExEvent = exEvent;
            // Replaces the title that Localize just set, so the window shows the Import title.
            this.Title = "RALDERIO Revit" + VelvaTro.RibbonTabName + " - Import";

            // No file is chosen yet; Button_syncWithDB_Click appends the path once a file is
            // picked.
            TextBox_DbInfo.Text = VelvaTro.DbFilename + ": ";
            // These stay disabled until a database read succeeds, which enables them in
            // Button_syncWithDB_Click or SyncWithDB().
            Button_createDbElements.IsEnabled = false;
            Button_refreshDb.IsEnabled = false;
            Button_selectAll.IsEnabled = false;
            Button_deselectAll.IsEnabled = false;
            Button_highliteElements.IsEnabled = false;
            TabItem_CommentParameter.IsEnabled = false;
            m_listBox_Levels.Items.Clear();
            // Wired here, and later detached and re-attached around bulk fills of the list box so
            // that programmatic selection does not rewrite SelectedLevels.
            m_listBox_Levels.SelectionChanged += this.ListBox_Levels_SelectionChanged;

            // Only column headers are shown; rows get no header cells.
            DataGrid_Openings.HeadersVisibility = System.Windows.Controls.DataGridHeadersVisibility.Column;

            // Columns are built in code. Each binding names a DataItem property, so renaming a
            // property silently empties its column.
            DataGridTextColumn col = new DataGridTextColumn();
            col.CanUserResize = false;
            col.CanUserReorder = false;
            col.Header = "ID Nr";
            col.Width = 40;
            col.Binding = new Binding("ID_Number");
            DataGrid_Openings.Columns.Add(col);

            col = new DataGridTextColumn();
            col.CanUserResize = true;
            col.CanUserReorder = false;
            col.Width = 220;
            col.Header = VelvaTro.FamilyName;
            col.Binding = new Binding("FamilyName");
            DataGrid_Openings.Columns.Add(col);

            DataGridCheckBoxColumn cCol = new DataGridCheckBoxColumn();
            cCol.CanUserResize = false;
            cCol.CanUserReorder = false;
            cCol.Header = VelvaTro.loadBearing;
            cCol.Width = 50;
            cCol.Binding = new Binding("Basis_Bauteil_Tragend");
            DataGrid_Openings.Columns.Add(cCol);

            col = new DataGridTextColumn();
            col.CanUserResize = true;
            col.CanUserReorder = false;
            col.Header = VelvaTro.level;
            col.Width = 80;
            col.Binding = new Binding("LevelName_B");
            DataGrid_Openings.Columns.Add(col);

            col = new DataGridTextColumn();
            col.CanUserResize = false;
            col.CanUserReorder = false;
            col.Width = 120;
            col.Header = VelvaTro.heightWidth;
            // The column headed height/width shows Height, which SyncWithDB fills from whichever
            // height column of the row was read last.
            col.Binding = new Binding("Height");
            DataGrid_Openings.Columns.Add(col);
            col = new DataGridTextColumn();
            col.CanUserResize = true;
            col.CanUserReorder = false;
            col.Width = 60;
            col.Header = VelvaTro.length;
            col.Binding = new Binding("Width");
            DataGrid_Openings.Columns.Add(col);
            col = new DataGridTextColumn();
            col.CanUserResize = true;
            col.CanUserReorder = false;
            col.Width = 60;
            col.Header = VelvaTro.thickness;
            col.Binding = new Binding("Depth");
            DataGrid_Openings.Columns.Add(col);
            col = new DataGridTextColumn();
            col.CanUserResize = true;
            col.CanUserReorder = false;
            col.Width = 60;
            col.Header = VelvaTro.section;
            col.Binding = new Binding("Gewerk");
            DataGrid_Openings.Columns.Add(col);
        }


        /// <summary>
        /// To enable or disable commands.
        /// </summary>
        /// <param name="status">Need this status</param>
        private void EnableCommands(bool status)
        {

        }

        /// <summary>
        /// Make a request.
        /// </summary>
        /// <param name="request">The request</param>
        public void MakeRequest(ExchangeRequest request)
        {
            // If request handler available.
            if (m_Handler != null)
            {
                // Make request and raise event to execute the request.
                m_Handler.Request.MakeXRequest(request);
                m_ExEvent.Raise();
            }
            DozeOff();
        }

        /// <summary>
        /// To do when dozing off.
        /// </summary>
        private void DozeOff()
        {
            EnableCommands(false);
        }

        /// <summary>
        /// To wake form up.
        /// </summary>
        public void WakeUp()
        {
            EnableCommands(true);
        }
        #endregion Construction
        #region internal methods
        /// <summary>
        /// Localize item texts to german or english(default)
        /// </summary>
        internal void Localize()
        {
            // Every visible text comes from VelvaTro resources for the current UI culture. If
            // one lookup fails, the rest stay unset and the error is only traced.
            try
            {
                // This Export title is overwritten by the constructor right after Localize
                // returns.
                Title = "RALDERIO Revit" + VelvaTro.RibbonTabName + " - Export";

                CheckBox_notInDb.Content = VelvaTro.notInDb;
                CheckBox_ModifiedExtern.Content = VelvaTro.ElementModifiedExtern;
                CheckBox_match.Content = VelvaTro.match;
                CheckBox_notInProject.Content = VelvaTro.notInProject;
                CheckBox_inStructural.Content = VelvaTro.inStructural;
                CheckBox_notInStructural.Content = VelvaTro.notInStructural;

                TextBlock_createDbElements.Text = VelvaTro.createDbElements;
                TextBlock_syncWithDB.Text = VelvaTro.syncWithDB;
                TextBlock_refreshDb.Text = VelvaTro.refreshDb;
                TextBlock_highliteElements.Text = VelvaTro.highliteElements;
                TextBlock_selectAll.Text = VelvaTro.selectAll;
                TextBlock_deselectAll.Text = VelvaTro.deselectAll;
                TextBlock_exit.Text = VelvaTro.exit;
                TextBlock_cancelImport.Text = VelvaTro.CancelImport;

                TabItem_CommentParameter.Header = VelvaTro.TabItem_CommentParameter;
                TabItem_Architecture.Header = VelvaTro.TabItem_Architecture;
                TabItem_Structure.Header = VelvaTro.TabItem_Structure;
                TabItem_System.Header = VelvaTro.TabItem_System;

                Label_ArchWebsite.Content = VelvaTro.Label_Website;
                Label_ArchComment.Content = VelvaTro.Label_Comment;
                Label_StructWebsite.Content = VelvaTro.Label_Website;
                Label_StructComment.Content = VelvaTro.Label_Comment;
                Label_SysWebsite.Content = VelvaTro.Label_Website;
                Label_SysComment.Content = VelvaTro.Label_Comment;

                TextBlock_SetComments.Text = VelvaTro.TextBlock_SetComments;
            }
            catch (Exception e)
            {
                // The failure is only traced; labels not yet reached keep their XAML text.
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, e.Message));
                Trace.Indent();
                Trace.WriteLine(e.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return;
            }
        }

        #endregion

        #region Events

        /// <summary>
        /// select all Db elements in list
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_selectAll_Click(object sender, RoutedEventArgs e)
        {
            // Selecting every row raises the grid's SelectionChanged; with more than one row
            // selected, the comment tab is disabled.
            DataGrid_Openings.SelectAll();
        }

        /// <summary>
        /// deselect all Db elements in list
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_deselectAll_Click(object sender, RoutedEventArgs e)
        {
            DataGrid_Openings.UnselectAll();
        }
        /// <summary>
        /// highlight the selected elements in the project
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_highlightElements_Click(object sender, EventArgs e)
        {
            try
            {
                // The request carries a copy of the rows selected now. With an empty selection, no
                // request is sent and a message is shown instead.
                ExchangeRequest request = new ExchangeRequest
                {
                    ReqId = RequestId.HighlightImportedElements,
                    SelListe = GetSelectionList()
                };
                if (request.SelListe.Any())
                {
                    MakeRequest(request);
                    return;
                }
                // WPF MessageBox: the first argument is the message and the second is the caption.
                MessageBox.Show(VelvaTro.selectElementInList, VelvaTro.noElementSelected);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return;
            }
        }


        #region ImportConfigButtons
        /// <summary>
        /// Synchronize Db with actual data and fill list with parameter data
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_syncWithDB_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The file dialog opens in the folder of the last database file, or in the add-in
                // directory if that folder does not exist.
                string dir = Path.GetDirectoryName(App.ThisApp.FileName);
                if (dir == null || !Directory.Exists(dir))
                {
                    dir = App.AddinDirectory;
                }
                Microsoft.Win32.OpenFileDialog openFileDialog1 = new OpenFileDialog
                {
                    DefaultExt = ".db3",
                    Filter = "sqlite database (.db3)|*.db3",
                    InitialDirectory = dir
                };
                bool? result = openFileDialog1.ShowDialog();
                if (result == true)
                {
                    // The path is stored before the password check, so a cancelled password dialog
                    // still leaves the new file as App.ThisApp.FileName for later refreshes.
                    App.ThisApp.FileName = openFileDialog1.FileName;
                    TextBox_DbInfo.Text = VelvaTro.DbFilename + ": " + App.ThisApp.FileName;

                    // The dialog runs with SetPassword false. Closing it with false aborts the
                    // read before the file is opened.
                    if (new PasswordDialog{WriteOpenings = false,SetPassword = false}.ShowDialog() == false)
                    {
                        return;
                    }

                    // The using blocks dispose the command and the connection even when a step
                    // below throws into the outer catch.
                    using (SQLiteConnection conn = new SQLiteConnection("Data Source=" + App.ThisApp.FileName + ";Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
                    {
                        using (SQLiteCommand command = new SQLiteCommand())
                        {
                            command.Connection = conn;
                            conn.Open();
                            SQLiteHelper db = new SQLiteHelper(command);
                            HashSet<String> columnNames = new HashSet<String>();

                            var query = String.Format("SELECT * FROM CAx_Openings");
                            var rows = db.Select(query).AsEnumerable();
                            // Rows are keyed by the string in column index 1. A duplicate or null
                            // key makes ToDictionary throw, which the catch below only traces,
                            // before any list or grid is cleared.
                            Dictionary<String, Object> openingsDict = rows.ToDictionary<DataRow, String, Object>(row => row.Field<string>(1), row => row);
                            // One scratch DataItem is reused for every row. The add below requires
                            // both Par_Ebene_B and Par_Ebene_H in the current row, so the name and
                            // elevation it uses are always that row's.
                            DataItem dataRow = new DataItem();

                            m_levels.Clear();
                            m_listBox_Levels.Items.Clear();
                            foreach (DataRow item in openingsDict.Values)
                            {
                                if (item["Par_Ebene_B"] != System.DBNull.Value)
                                {
                                    dataRow.LevelName_B = item["Par_Ebene_B"].ToString();
                                }
                                if (item["Par_Ebene_O"] != System.DBNull.Value)
                                {
                                    dataRow.LevelName_O = item["Par_Ebene_O"].ToString();
                                }
                                if (item["Par_Ebene_H"] != System.DBNull.Value)
                                {
                                    // This is an unboxing cast, so the column value must be a
                                    // Double; any other type throws into the catch.
                                    dataRow.Level = (Double)item["Par_Ebene_H"];
                                }

                                // Only the first name per elevation is kept. For example, rows
                                // (3.0, "A") then (3.0, "B") leave m_levels[3.0] = "A".
                                if(item["Par_Ebene_B"] != System.DBNull.Value && item["Par_Ebene_H"] != System.DBNull.Value && !m_levels.ContainsKey(dataRow.Level))
                                {
                                    m_levels.Add(dataRow.Level, dataRow.LevelName_B);
                                }
                            }
                            // Sorted then reversed, so the highest elevation is listed first: keys
                            // 0, 3, 6 become 6, 3, 0.
                            List<double> levelList = m_levels.Keys.ToList();
                            levelList.Sort();
                            levelList.Reverse();
                            // Detached so that the programmatic selections below do not fire the
                            // handler once per item and overwrite SelectedLevels.
                            m_listBox_Levels.SelectionChanged -= this.ListBox_Levels_SelectionChanged;
                            foreach (double key in levelList)
                            {
                                int i = m_listBox_Levels.Items.Add(m_levels[key]);
                                m_listBox_Levels.SelectedItems.Add(m_listBox_Levels.Items.GetItemAt(i));    //default 
                            }
                            m_listBox_Levels.SelectionChanged += this.ListBox_Levels_SelectionChanged;

                            // This is a full read (refreshOnly false): every row's level joins
                            // SelectedLevels, and rows are not filtered by level.
                            SyncWithDB(openingsDict);
                            Button_createDbElements.IsEnabled = true;
                            Button_refreshDb.IsEnabled = true;
                            Button_selectAll.IsEnabled = true;
                            Button_deselectAll.IsEnabled = true;
                            Button_highliteElements.IsEnabled = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return;
            }
        }

        private void Button_cancelImport_Click(object sender, RoutedEventArgs e)
        {
            // The shared flag is reset to false by Button_createDbElements_Click before each
            // import. This button stays disabled until that handler re-enables it.
            App.CancelImport = true;
            Button_cancelImport.IsEnabled = false;
        }

        /// <summary>
        /// Synchronize Parameter from actual data with Db 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void Button_refreshDb_Click(object sender, RoutedEventArgs e)
        {
            // Rereads the file already stored in App.ThisApp.FileName, with no dialog or password.
            // The button is enabled only after a read has succeeded.
            try
            {
                using (SQLiteConnection conn = new SQLiteConnection("Data Source=" + App.ThisApp.FileName + ";Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
                {
                    using (SQLiteCommand command = new SQLiteCommand())
                    {
                        command.Connection = conn;
                        conn.Open();
                        SQLiteHelper db = new SQLiteHelper(command);
                        HashSet<String> columnNames = new HashSet<String>();

                        var query = String.Format("SELECT * FROM CAx_Openings");
                        var rows = db.Select(query).AsEnumerable();
                        Dictionary<String, Object> openingsDict = rows.ToDictionary<DataRow, String, Object>(row => row.Field<string>(1), row => row);

                        // refreshOnly true keeps only rows whose level name is in SelectedLevels
                        // and leaves SelectedLevels unchanged.
                        SyncWithDB(openingsDict, true);
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return;
            }


            // Reached only when the reread succeeded, because the catch above returns. The request
            // carries whatever grid rows are selected after the refill.
            try
            {
                ExchangeRequest request = new ExchangeRequest { ReqId = RequestId.GetDataValues, SelListe = getSelectionList() };
                MakeRequest(request);
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
            }
        }

        /// <summary>
        /// highlight the selected elements in the project
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_highliteElements_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The request carries a copy of the rows selected now. With an empty selection, no
                // request is sent.
                ExchangeRequest request = new ExchangeRequest
                {
                    ReqId = RequestId.HighlightImportedElements,
                    SelListe = GetSelectionList()
                };
                if (request.SelListe.Any())
                {
                    MakeRequest(request);
                    return;
                }
                // The WinForms MessageBox is used here: the first argument is the text and the
                // second is the caption.
                System.Windows.Forms.MessageBox.Show(VelvaTro.selectElementInList, VelvaTro.noElementSelected);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return;
            }
        }

        /// <summary>
        /// create selected Db elements in Revit
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_createDbElements_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // SetPassword true here, unlike the read path. A dialog result of false cancels
                // the import before any flag or progress state changes.
                if (new PasswordDialog{WriteOpenings = false,SetPassword = true}.ShowDialog() == false)
                {
                    return;
                }
                ExchangeRequest request = new ExchangeRequest
                {
                    ReqId = RequestId.ImportElementsFromDatabase,
                    SelListe = GetSelectionList()
                };
                // The cancel flag is cleared and the cancel button enabled before the request is
                // raised, so the user can stop the import while it runs.
                App.CancelImport = false;
                Button_cancelImport.IsEnabled = true;
                // The progress range equals the number of selected rows; for example, 25 selected
                // rows give a Maximum of 25.
                ProgressBar_readOpenings.Maximum = GetSelectionList().Count;
                if (request.SelListe.Any())
                {
                    MakeRequest(request);
                    return;
                }
                MessageBox.Show(VelvaTro.selectElementInList, VelvaTro.noElementSelected);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return;
            }
        }

        /// <summary>
        /// Cancel Dialog
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_exit_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
        #endregion //Import


        #region CommentsButtons
        /// <summary>
        /// Write comments to Db elements
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_WriteToElement_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The six comment and link values from the text boxes overwrite those keys in each
                // selected row's DataDict. Dictionary assignment adds a key if it is missing.
                // ParaDict is a separate dictionary, so it keeps the values read from the
                // database.
                ExchangeRequest request = new ExchangeRequest() { SelListe = DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList(), ReqId = RequestId.ModifyReadElements };

                foreach (DataItem item in request.SelListe)
                {
                    item.DataDict["Par_Architekt_WWW_Verweis"] = TextBox_ArchWebsite.Text;
                    item.DataDict["Par_Architekt_Kommentar"] = TextBox_ArchComment.Text;
                    item.DataDict["Par_Tragwerk_WWW_Verweis"] = TextBox_StructWebsite.Text;
                    item.DataDict["Par_Tragwerk_Kommentar"] = TextBox_StructComment.Text;
                    item.DataDict["Par_Gebäudetechnik_WWW_Verweis"] = TextBox_SysWebsite.Text;
                    item.DataDict["Par_Gebäudetechnik_Kommentar"] = TextBox_SysComment.Text;
                }
                // The request is sent even when no row is selected; its list is then empty.
                MakeRequest(request);
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
            }
        }

        /// <summary>
        /// Write comments to Db and Revit elements
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_writeComments_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Same copy of the six text-box values as the write-to-element button, but sent as
                // a WriteComments request.
                ExchangeRequest request = new ExchangeRequest() { SelListe = DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList(), ReqId = RequestId.WriteComments };

                foreach (DataItem item in request.SelListe)
                {
                    item.DataDict["Par_Architekt_WWW_Verweis"] = TextBox_ArchWebsite.Text;
                    item.DataDict["Par_Architekt_Kommentar"] = TextBox_ArchComment.Text;
                    item.DataDict["Par_Tragwerk_WWW_Verweis"] = TextBox_StructWebsite.Text;
                    item.DataDict["Par_Tragwerk_Kommentar"] = TextBox_StructComment.Text;
                    item.DataDict["Par_Gebäudetechnik_WWW_Verweis"] = TextBox_SysWebsite.Text;
                    item.DataDict["Par_Gebäudetechnik_Kommentar"] = TextBox_SysComment.Text;
                }
                MakeRequest(request);
            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
            }
        }
        #endregion //comments

        public IList<DataItem> getSelectionList()
        {
            // Cast<DataItem> relies on the grid holding only DataItem rows, as both fill paths in
            // this class add. ToList returns a new list, so later selection changes do not alter a
            // request.
            return DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList();
        }

        /// <summary>
        /// Read data to Openinglist
        /// </summary>
        public void ReadParameterData(List<DataItem> openingsList)
        {
            // Called back with project data. The level list is rebuilt from m_levels in ascending
            // elevation order, since there is no Reverse here, unlike the file-pick path.
            m_listBox_Levels.Items.Clear();
            List<double> levelList = m_levels.Keys.ToList();
            levelList.Sort();
            m_listBox_Levels.SelectionChanged -= this.ListBox_Levels_SelectionChanged;
            foreach (double key in levelList)
            {
                int i = m_listBox_Levels.Items.Add(m_levels[key]);
                var item = m_listBox_Levels.Items.GetItemAt(i);
                // Only levels still in SelectedLevels are selected again; the comparison uses the
                // level name text.
                if (SelectedLevels.Contains(item.ToString()))
                {
                    m_listBox_Levels.SelectedItems.Add(item);
                }
            }
            m_listBox_Levels.SelectionChanged += this.ListBox_Levels_SelectionChanged;
            // Replaces the grid contents with the given list.
            ReadProjectData(openingsList);
        }

        public IList<DataItem> GetSelectionList()
        {
            return DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList();
        }

        #region Form events

        private void ModelessForm_Activated(object sender, EventArgs e)
        {
            try
            {
            }
            finally
            {
                //Always set the opacity back.
                this.Opacity = 1.0f;
            }
        }

        private void ModelessForm_Deactivate(object sender, EventArgs e)
        {
            try
            {
                //Trick to fade out our form.
                this.Opacity = 0.85f;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return;
            }
        }

        #endregion Form events

        #region Methods

        public void ResetSelection()
        {
            // Clearing the selection raises SelectionChanged with zero rows, which also disables
            // the comment tab.
            DataGrid_Openings.SelectedItems.Clear();
            TabItem_CommentParameter.IsEnabled = false;
            
            // The tab switch is queued on the dispatcher, so it runs after the current selection
            // handling finishes.
            Dispatcher.BeginInvoke(new Action(() =>
            {
                TabControl_Config.SelectedIndex = 0;
            }));
        }

        /// <summary>
        /// Selects the grid rows whose ImportedUniqueId is in guidList, then scrolls to the first
        /// selected row.
        /// </summary>
        public void ChangeSelection(IList<String> guidList)
        {
            TabItem_CommentParameter.IsEnabled = false;
            DataGrid_Openings.SelectedItems.Clear();

            int i = 0;
            // Rows are visited in the grid's current (sorted) order, so the row scrolled to is the
            // first match in that order.
            foreach (DataItem item in DataGrid_Openings.Items)
            {
                if (guidList.Contains(item.ImportedUniqueId))
                {
                    DataGrid_Openings.SelectedItems.Add(item);
                    // i counts matches and the loop stops once it reaches guidList.Count. With two
                    // ids, the first match tests 0 == 1 and the second tests 1 == 1, which breaks.
                    // Grid rows that share an id also count toward the limit.
                    if (i++ == guidList.Count - 1)
                    {
                        break;
                    }
                }
            }

            List<object> oList = DataGrid_Openings.SelectedItems.OfType<object>().ToList();

            // The layout is updated before ScrollIntoView so the grid's rows are generated for the
            // new selection.
            DataGrid_Openings.UpdateLayout();
            if (oList.Any())
            {
                DataGrid_Openings.ScrollIntoView(oList.First());
            }
            // The comment tab ends up enabled, even though each Add above raised SelectionChanged,
            // which disables it for more than one row.
            TabItem_CommentParameter.IsEnabled = true;
        }

        #endregion Methods

        #region UI anchor events


        /// <summary>
        /// Store the levels selected by the user
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ListBox_Levels_SelectionChanged(object sender, EventArgs e)
        {
            var listBox = sender as ListBox;
            // Deselecting every level keeps the previous SelectedLevels, so a refresh never runs
            // with an empty level set.
            if (listBox.SelectedItems.Count > 0)
            {
                SelectedLevels.Clear();
                foreach (var item in listBox.SelectedItems)
                {
                    SelectedLevels.Add(item as String);
                }
            }
        }
        /// <summary>
        /// Show Infotext in Status bar
        /// </summary>
        /// <param name="infoText"></param>
        public void SetInfoText(String infoText)
        {
            TextBox_InfoText.Text = infoText;
            TextBox_InfoText.Refresh();
        }

        private void DataGrid_Openings_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            System.Windows.Controls.DataGrid grid = sender as System.Windows.Controls.DataGrid;

            // The comment fields are loaded and editable only when exactly one row is selected.
            if (grid.SelectedItems.Count == 1)
            {
                DataItem item = grid.SelectedItem as DataItem;
                // DataDict was filled from the row's columns in SyncWithDB, so these keys are the
                // table's column names. A DBNull value becomes null through the as cast.
                TextBox_ArchWebsite.Text = item.DataDict["Par_Architekt_WWW_Verweis"] as String;
                TextBox_ArchComment.Text = item.DataDict["Par_Architekt_Kommentar"] as String;
                TextBox_StructWebsite.Text = item.DataDict["Par_Tragwerk_WWW_Verweis"] as String;
                TextBox_StructComment.Text = item.DataDict["Par_Tragwerk_Kommentar"] as String;
                TextBox_SysWebsite.Text = item.DataDict["Par_Gebäudetechnik_WWW_Verweis"] as String;
                TextBox_SysComment.Text = item.DataDict["Par_Gebäudetechnik_Kommentar"] as String;
                TabItem_CommentParameter.IsEnabled = true;
            }
            else
            {
                TabItem_CommentParameter.IsEnabled = false;
                // With zero or several rows, the comment tab is disabled and the first tab is
                // reselected after the current event finishes.
                Dispatcher.BeginInvoke(new Action(() =>
                {
                    TabControl_Config.SelectedIndex = 0;
                }));
            }
        }

        private void DataGrid_Openings_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
           
        }


        #endregion //UI anchor events

        #region Read datasets from Database and/or Project
        /// <summary>
        /// Read DB and fill data grid with its datasets
        /// </summary>
        public void SyncWithDB()
        {
            // Rereads the stored file with no dialog or password, doing a full read without a
            // level filter. Unlike the file-pick path, m_levels and the level list box are not
            // rebuilt.
            try
            {
                using (SQLiteConnection conn = new SQLiteConnection("Data Source=" + App.ThisApp.FileName + ";Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
                {
                    using (SQLiteCommand command = new SQLiteCommand())
                    {
                        command.Connection = conn;
                        conn.Open();
                        SQLiteHelper db = new SQLiteHelper(command);
                        HashSet<String> columnNames = new HashSet<String>();

                        var query = String.Format("SELECT * FROM CAx_Openings");
                        var rows = db.Select(query).AsEnumerable();
                        Dictionary<String, Object> openingsDict = rows.ToDictionary<DataRow, String, Object>(row => row.Field<string>(1), row => row);

                        SyncWithDB(openingsDict);
                        Button_refreshDb.IsEnabled = true;
                        Button_createDbElements.IsEnabled = true;
                        Button_selectAll.IsEnabled = true;
                        Button_deselectAll.IsEnabled = true;
                        Button_highliteElements.IsEnabled = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return;
            }
        }
        /// <summary>
        /// Read all family instances which was tagged before
        /// </summary>
        public void ReadProjectData(List<DataItem> openingsList)
        {
            // Replaces the grid rows with the given items and applies the same sort as SyncWithDB.
            m_openingsList = openingsList;
            DataGrid_Openings.Items.Clear();
            foreach (DataItem item in openingsList)
            {
                DataGrid_Openings.Items.Add(item);
            }

            DataGrid_Openings.Items.SortDescriptions.Clear();
            foreach (DataGridColumn column in DataGrid_Openings.Columns)
            {
                // Clearing each column's SortDirection removes the header arrows left by a user
                // sort, since the view is re-sorted below.
                column.SortDirection = null;
            }
            // Primary order is Level (elevation) descending; rows on the same level are ordered by
            // RowType ascending.
            DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("Level", ListSortDirection.Descending));
            DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("RowType", ListSortDirection.Ascending));
        }

        /// <summary>
        /// Read data form Database and compare with Database-timestamp 
        /// </summary>
        public void SyncWithDB(Dictionary<String, Object> openingsDict, bool refreshOnly = false)
        {
            try
            {
                // Both the grid and the shared App.OpeningsList are emptied first, so a failed
                // read below leaves no stale rows in either.
                DataGrid_Openings.Items.Clear();
                var data = App.OpeningsList;
                data.Clear();

                foreach (KeyValuePair<String, Object> keyItem in openingsDict)
                {
                    DataRow dbRow = keyItem.Value as DataRow;
                    // ParaDict and DataDict are built by two separate ToDictionary calls over all
                    // columns. Edits to DataDict, such as the comment buttons make, therefore
                    // leave ParaDict unchanged.
                    DataItem dataRow = new DataItem()
                    {
                        ParaDict = dbRow.Table.Columns.Cast<DataColumn>().ToDictionary(col => col.ColumnName, col => dbRow[col]),
                        DataDict = dbRow.Table.Columns.Cast<DataColumn>().ToDictionary(col => col.ColumnName, col => dbRow[col])
                    };

                    if (dbRow["Par_Ebene_B"] != System.DBNull.Value)
                    {
                        dataRow.LevelName_B = dbRow["Par_Ebene_B"].ToString();
                    }

                    if (dbRow["Par_Basis_Bauteil_Tragend"] != System.DBNull.Value)
                    {
                        // Unboxing casts like this and those below need exactly the column's CLR
                        // type (bool, Int64, Double, DateTime). A mismatch throws into the catch,
                        // which clears everything.
                        dataRow.Basis_Bauteil_Tragend = (bool)dbRow["Par_Basis_Bauteil_Tragend"];
                    }

                    // On a full read every row's level is added, also of rows dropped below.
                    if (!refreshOnly)
                    {
                        SelectedLevels.Add(dataRow.LevelName_B);
                    }

                    // Rows are dropped by the load-bearing checkboxes. If both boxes are
                    // unchecked, every row is skipped, although its level was already added above.
                    if ((!ItemInStructural && dataRow.Basis_Bauteil_Tragend) || (!ItemNotInStructural && !dataRow.Basis_Bauteil_Tragend))
                    {
                        continue;
                    }

                    // A full read takes every level. A refresh keeps a row only if its level name
                    // is in SelectedLevels.
                    if (!refreshOnly || SelectedLevels.Contains(dataRow.LevelName_B))
                    {
                        if (dbRow["ID_Number"] != System.DBNull.Value)
                        {
                            dataRow.ID_Number = (Int64)dbRow["ID_Number"];
                        }
                        if (dbRow["ExportedUniqueId"] != System.DBNull.Value)
                        {
                            dataRow.ExportedUniqueId = dbRow["ExportedUniqueId"].ToString();
                        }
                        if (dbRow["ImportedUniqueId"] != System.DBNull.Value)
                        {
                            dataRow.ImportedUniqueId = dbRow["ImportedUniqueId"].ToString();

                        }
                        if (dbRow["FamilyName"] != System.DBNull.Value)
                        {
                            dataRow.FamilyName = dbRow["FamilyName"].ToString();
                        }
                        if (dbRow["Par_Ebene_H"] != System.DBNull.Value)
                        {
                            dataRow.Level = (Double)dbRow["Par_Ebene_H"];
                        }
                        if (dbRow["Par_Ebene_O"] != System.DBNull.Value)
                        {
                            dataRow.LevelName_O = dbRow["Par_Ebene_O"].ToString();
                        }
                        if (dbRow["Par_Gewerk"] != System.DBNull.Value)
                        {
                            dataRow.Gewerk = dbRow["Par_Gewerk"].ToString();
                        }
                        if (dbRow["LocationPoint"] != System.DBNull.Value)
                        {
                            dataRow.LocationPoint = dbRow["LocationPoint"].ToString();
                        }

                        if (dbRow["LastRead"] != System.DBNull.Value)
                        {
                            dataRow.LastRead = (DateTime)dbRow["LastRead"];
                        }
                        if (dbRow["LastWrite"] != System.DBNull.Value)
                        {
                            dataRow.LastWrite = (DateTime)dbRow["LastWrite"];
                        }

                        if (dbRow["Deleted"] != System.DBNull.Value)
                        {
                            dataRow.Deleted = (bool)dbRow["Deleted"];
                            if (dataRow.Deleted)
                            {
                                // A deleted row is marked Removed here whether or not its
                                // timestamps show a change.
                                dataRow.RowType = DataRowType.Removed;
                            }
                        }

                        // Sizes print with a point as the decimal separator and three decimals:
                        // "F" takes NumberDecimalDigits, so a converted 1.5 prints as "1.500".
                        NumberFormatInfo fi = new NumberFormatInfo();
                        fi.NumberDecimalSeparator = ".";
                        fi.NumberDecimalDigits = 3;

                        // The three size columns can each be set from several database columns.
                        // The last non-null one in this order wins: Height from Trassenhöhe, then
                        // Tiefe_Obj, then WsHoehewert. Width and Depth follow the same pattern.
                        if (dbRow["Par_Trassenhöhe"] != System.DBNull.Value)
                        {
                            dataRow.Height = STB.FootToMeter((Double)dbRow["Par_Trassenhöhe"]).ToString("F", fi);
                        }
                        if (dbRow["Par_Trassenbreite"] != System.DBNull.Value)
                        {
                            dataRow.Width = STB.FootToMeter((Double)dbRow["Par_Trassenbreite"]).ToString("F", fi);
                        }
                        if (dbRow["Par_Tiefe"] != System.DBNull.Value)
                        {
                            dataRow.Depth = STB.FootToMeter((Double)dbRow["Par_Tiefe"]).ToString("F", fi);
                        }
                        if (dbRow["Par_Tiefe_Obj"] != System.DBNull.Value)
                        {
                            dataRow.Height = STB.FootToMeter((Double)dbRow["Par_Tiefe_Obj"]).ToString("F", fi);
                        }
                        if (dbRow["Par_Breite_Obj"] != System.DBNull.Value)
                        {
                            dataRow.Width = STB.FootToMeter((Double)dbRow["Par_Breite_Obj"]).ToString("F", fi);
                        }
                        if (dbRow["Par_Deckenhöhe"] != System.DBNull.Value)
                        {
                            dataRow.Depth = STB.FootToMeter((Double)dbRow["Par_Deckenhöhe"]).ToString("F", fi);
                        }
                        if (dbRow["Par_WsHoehewert"] != System.DBNull.Value)
                        {
                            dataRow.Height = STB.FootToMeter((Double)dbRow["Par_WsHoehewert"]).ToString("F", fi);
                        }
                        if (dbRow["Par_WsBreite"] != System.DBNull.Value)
                        {
                            dataRow.Width = STB.FootToMeter((Double)dbRow["Par_WsBreite"]).ToString("F", fi);
                        }
                        if (dbRow["Par_WsTiefe"] != System.DBNull.Value)
                        {
                            dataRow.Depth = STB.FootToMeter((Double)dbRow["Par_WsTiefe"]).ToString("F", fi);
                        }

                        // A LastWrite later than LastRead means the row changed in the database
                        // since it was last read. It is then Removed if deleted, New if
                        // ImportedUniqueId equals Guid.Empty's text, and otherwise UpdatedExt. A
                        // row without that change keeps the RowType it already had.
                        if (dataRow.LastRead < dataRow.LastWrite)
                        {
                            if (dataRow.Deleted)
                            {
                                dataRow.RowType = DataRowType.Removed;
                            }
                            else if (dataRow.ImportedUniqueId.Equals(Guid.Empty.ToString()))
                            {
                                dataRow.RowType = DataRowType.New;
                            }
                            else
                            {
                                dataRow.RowType = DataRowType.UpdatedExt;
                            }
                        }

                        // Int32.MinValue marks "not added", because Items.Add returns an index of
                        // zero or more. Since RowType holds one value, at most one branch below
                        // adds the row.
                        int i = Int32.MinValue;
                        // Updated rows are listed with no checkbox check; every other state needs
                        // its checkbox.
                        if (dataRow.RowType == DataRowType.Updated)
                        {
                            i = DataGrid_Openings.Items.Add(dataRow);
                        }
                        if (dataRow.RowType == DataRowType.UpdatedExt && ElementModifiedExtern)
                        {
                            i = DataGrid_Openings.Items.Add(dataRow);
                        }
                        if (dataRow.RowType == DataRowType.EqualDB && ElementEqualDB)
                        {
                            i = DataGrid_Openings.Items.Add(dataRow);
                        }
                        if (dataRow.RowType == DataRowType.New && ElementNotInDB)
                        {
                            i = DataGrid_Openings.Items.Add(dataRow);
                        }
                        if (dataRow.RowType == DataRowType.Removed && DbItemNotInProject)
                        {
                            i = DataGrid_Openings.Items.Add(dataRow);
                        }
                        // Only listed rows with a real imported id enter App.OpeningsList. The
                        // first row wins when two rows share an id.
                        if (i >= 0 && dataRow.ImportedUniqueId != Guid.Empty.ToString() && (!data.ContainsKey(dataRow.ImportedUniqueId)))
                        {
                            data.Add(dataRow.ImportedUniqueId, dataRow);
                        }
                    }
                }
                DataGrid_Openings.Items.SortDescriptions.Clear();
                foreach (DataGridColumn column in DataGrid_Openings.Columns)
                {
                    column.SortDirection = null;
                }
                DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("Level", ListSortDirection.Descending));
                DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("RowType", ListSortDirection.Ascending));

                // The status text shows how many rows passed all the filters.
                SetInfoText(String.Format(VelvaTro.OpeningsListed, DataGrid_Openings.Items.Count));


            }
            catch (Exception ex)
            {
                // Any failure empties the grid and the shared list and shows the exception message
                // in the status bar.
                DataGrid_Openings.Items.Clear();
                App.OpeningsList.Clear();
                SetInfoText(ex.Message);
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                return;
            }
        }


        #endregion //Read datasets from Database and/or Project

    }
}
#endregion //Read datasets from Database and/or Project
