/*
 * Provides a modeless WPF window for importing openings from an SQLite .db3 file into the Revit
 * model. The sync button asks for a database file and a password, reads every row of the
 * CAx_Openings table, and builds a level list from it. SyncWithDB then turns each row into a
 * DataItem, filters it by the checkboxes and the selected levels, and fills both the grid and the
 * shared App.OpeningsList. Action buttons package the selected grid rows into an ExchangeRequest,
 * store it on the RequestHandler and raise the ExternalEvent, so the model work runs in Revit's
 * API context. Public methods such as ChangeSelection, ResetSelection, SetInfoText and
 * ReadProgressBar let other code update the window. State is shared through App.ThisApp.FileName,
 * App.OpeningsList, App.CancelImport and SelectedLevels.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SQLite;
using System.Diagnostics;
using System.Drawing.Printing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using VelvaTro_Utils;
using log4net;
using Microsoft.Win32;
using OpeningsTransfer.Resources;

namespace OpeningsTransfer
{
    // the resource class, not DalroMex's namespace VelvaTro
    using VelvaTro = OpeningsTransfer.Resources.VelvaTro;
    /// <summary>
    ///     Interaction logic for OTReadModlessForm.xaml
    /// </summary>
    public partial class OTReadModlessForm: Window
    {
        /// <summary>
        /// One logger for the class; only the two comment-writing handlers report errors through
        /// it, while the other handlers write to Trace.
        /// </summary>
        private static readonly ILog               log               = LogManager.GetLogger(typeof(OTReadModlessForm));
        /// <summary>
        /// Path of the assembly that contains App. The directory beside it is derived once, when
        /// the type is initialized.
        /// </summary>
        private static          string             m_addInPath       = typeof(App).Assembly.Location;
        private static          string             m_addinDirectory  = Path.GetDirectoryName(m_addInPath);
        /// <summary>
        /// Maps a level height read from Par_Ebene_H to the first level name (Par_Ebene_B) seen for
        /// that height. The sync handler rebuilds it on each database load, and ReadParameterData
        /// reads it again.
        /// </summary>
        private Dictionary<double,string>          m_levels          = new Dictionary<double, string>();
        /// <summary>
        /// Column names the form starts with. The constructor appends every value of
        /// App.DbParamNamesDict to this list.
        /// </summary>
        private List<string>                       dataColumsKeys    = new List<string>(){"LocationPoint", "Rotation", "FacingOrientation", "HandOrientation", "Rotation", "Par_Ebene_B", "Par_Ebene_H", "Par_Ebene_O"};
        private Autodesk.Revit.UI.UIApplication    m_uiapp           = null;
        /// <summary>
        /// The handler and the external event are used as a pair in MakeRequest. The request is
        /// stored on the handler first, and then the event is raised.
        /// </summary>
        private RequestHandler                     m_Handler         = null;
        private Autodesk.Revit.UI.ExternalEvent    m_ExEvent         = null;
        /// <summary>
        /// The last list given to ReadProjectData is kept here. SyncWithDB fills the grid from
        /// database rows instead and does not touch this field.
        /// </summary>
        private List<DataItem>                     m_openingsList;
        /// <summary>
        /// Level names that pass the level filter when SyncWithDB runs with refreshOnly. It is
        /// filled from every row on a full load and rebuilt from the list box when the user changes
        /// its selection.
        /// </summary>
        public  HashSet<string>                    SelectedLevels { get; set; } = new HashSet<string>();

        /// <summary>
        /// The columns are created in code, and each binds a DataItem property by name. The buttons
        /// that need a loaded database stay disabled until the sync handler or SyncWithDB() has
        /// read one.
        /// </summary>
        public OTReadModlessForm(Autodesk.Revit.UI.UIApplication uiapp, Autodesk.Revit.UI.ExternalEvent exEvent, RequestHandler handler)
        {
            // The UI culture is set before InitializeComponent and Localize so that every
            // VelvaTro resource string is read in the language chosen in Data.Language.
            Thread.CurrentThread.CurrentUICulture = Data.Language;
            InitializeComponent();
            Localize();
            dataColumsKeys.AddRange(App.DbParamNamesDict.Values);
            m_uiapp    = uiapp;
            m_Handler  = handler;
            m_ExEvent  = exEvent;
            // Title is assigned after Localize, so this Import title replaces the one Localize has
            // just set.
            Title      = VelvaTro.RibbonTabName + " - Import";
            TextBox_DbInfo.Text    = VelvaTro.DbFilename + ": ";
            // Create, refresh, select, deselect and highlight are all enabled together once a
            // database has been read. The comment tab is enabled only by ChangeSelection.
            Button_createDbElements.IsEnabled     = false;
            Button_refreshDb.IsEnabled            = false;
            Button_selectAll.IsEnabled            = false;
            Button_deselectAll.IsEnabled          = false;
            Button_highliteElements.IsEnabled     = false;
            TabItem_CommentParameter.IsEnabled    = false;
#pragma warning disable CS8622
            m_listBox_Levels.SelectionChanged += ListBox_Levels_SelectionChanged;
#pragma warning restore CS8622
            m_listBox_Levels.Items.Clear();

            // Showing only column headers hides the row-header strip at the left of the grid.
            DataGrid_Openings.HeadersVisibility = DataGridHeadersVisibility.Column;

            // Column order in the grid follows the order of the Add calls: ID, family,
            // load-bearing, level, height, width, depth and section.
            var treeHeader = new DataGridTextColumn
                             {
                                 CanUserResize  = false ,
                                 CanUserReorder = false,
                                 Header         = "ID Nr",
                                 Width          = 40,
                                 Binding        = new Binding("ID_Number")
                             };
            DataGrid_Openings.Columns.Add(treeHeader);

            treeHeader = new DataGridTextColumn
                         {
                             CanUserResize  = true,
                             CanUserReorder = false,
                             Width          = 220,
                             Header=VelvaTro.FamilyName,
                             Binding        = new Binding("FamilyName"),
                         };
            DataGrid_Openings.Columns.Add(treeHeader);

            // A checkbox column bound to Basis_Bauteil_Tragend. SyncWithDB sets that property from
            // Par_Basis_Bauteil_Tragend, which is read as a bool.
            var elementGuidHeader = new DataGridCheckBoxColumn
                                    {
                                        CanUserResize  = false ,
                                        CanUserReorder = false,
                                        Header         = VelvaTro.loadBearing,
                                        Width          = 50,
                                        Binding        = new Binding("Basis_Bauteil_Tragend")
                                    };
            DataGrid_Openings.Columns.Add(elementGuidHeader);

            treeHeader = new DataGridTextColumn
                         {
                             CanUserResize  = true,
                             CanUserReorder = false,
                             Header         = VelvaTro.level,
                             Width          = 80,
                             Binding        = new Binding("LevelName_B")
                         };
            DataGrid_Openings.Columns.Add(treeHeader);

            treeHeader = new DataGridTextColumn
                                {
                                    CanUserResize  = false ,
                                    CanUserReorder = false,
                                    Width          = 120,
                                    Header         = VelvaTro.heightWidth,
                                    Binding        = new Binding("Height")
                                };
            DataGrid_Openings.Columns.Add(treeHeader);

            treeHeader = new DataGridTextColumn
                         {
                             CanUserResize  = true,
                             CanUserReorder = false,
                             Width          = 60,
                             Header         = VelvaTro.length,
                             Binding        = new Binding("Width")
                         };
            DataGrid_Openings.Columns.Add(treeHeader);

            treeHeader = new DataGridTextColumn
                         {
                             CanUserResize  = true,
                             CanUserReorder = false,
                             Width          = 60,
                             Header         = VelvaTro.thickness,
                             Binding        = new Binding("Depth")
                         };
            DataGrid_Openings.Columns.Add(treeHeader);

            treeHeader = new DataGridTextColumn
                         {
                             CanUserResize  = true,
                             CanUserReorder = false,
                             Width          = 60,
                             Header         = VelvaTro.section,
                             Binding        = new Binding("Gewerk")
                         };
            DataGrid_Openings.Columns.Add(treeHeader);
        }

        /// <summary>
        /// Exposes the progress bar so that code outside the form can advance it during an import.
        /// Button_createDbElements_Click sets its Maximum.
        /// </summary>
        public ProgressBar ReadProgressBar => ProgressBar_readOpenings;


        /// <summary>
        /// These six filters read the checkboxes live, so each SyncWithDB pass uses the boxes as
        /// they are at that moment. The null-forgiving Value throws if a box is in the
        /// indeterminate state.
        /// </summary>
        public bool ElementNotInDB => CheckBox_notInDb.IsChecked!.Value;
        public bool ElementModifiedExtern => CheckBox_ModifiedExtern.IsChecked!.Value;
        public bool ElementEqualDB => CheckBox_match.IsChecked!.Value;
        public bool DbItemNotInProject => CheckBox_notInProject.IsChecked!.Value;
        public bool ItemInStructural => CheckBox_inStructural.IsChecked!.Value;
        public bool ItemNotInStructural => CheckBox_notInStructural.IsChecked!.Value;

        private void EnableCommands(bool status)
        {
        }

        /// <summary>
        /// Sends a request to the model side. When no handler was passed, nothing is sent, but
        /// DozeOff still runs.
        /// </summary>
        public void MakeRequest(ExchangeRequest request)
        {
            if (m_Handler != null)
            {
                m_Handler.Request.MakeXRequest(request);
                // Raise only queues the event; Revit calls the handler later, when it is idle.
                // That is why the request is stored on the handler before this call.
                m_ExEvent.Raise();
            }
            DozeOff();
        }

        private void DozeOff()
        {
            EnableCommands(false);
        }

        public void WakeUp()
        {
            EnableCommands(true);
        }
        /// <summary>
        /// Sets the window title, the checkbox captions and the button captions from the VelvaTro
        /// resources in the current UI culture. A missing resource is traced and the window stays
        /// usable.
        /// </summary>
        internal void Localize()
        {
            try
            {
                Title  = "RALDERIO Revit" + VelvaTro.RibbonTabName + " - Export";

                CheckBox_notInDb.Content          = VelvaTro.notInDb;
                CheckBox_ModifiedExtern.Content   = VelvaTro.ElementModifiedExtern;
                CheckBox_match.Content            = VelvaTro.match;
                CheckBox_notInProject.Content     = VelvaTro.notInProject;
                CheckBox_inStructural.Content     = VelvaTro.inStructural;
                CheckBox_notInStructural.Content  = VelvaTro.notInStructural;

                TextBlock_createDbElements.Text = VelvaTro.createDbElements;
                TextBlock_syncWithDB.Text       = VelvaTro.syncWithDB;
                TextBlock_refreshDb.Text        = VelvaTro.refreshDb;
                TextBlock_highliteElements.Text = VelvaTro.highliteElements;
                TextBlock_selectAll.Text        = VelvaTro.selectAll;
                TextBlock_deselectAll.Text      = VelvaTro.deselectAll;
                TextBlock_exit.Text             = VelvaTro.exit;
                TextBlock_cancelImport.Text     = VelvaTro.CancelImport;
            }
            catch
                (Exception ex)
            {
                // Failures are written to the Trace listeners with a timestamp, the message and an
                // indented stack trace. Flush pushes them out at once, and the form keeps running.
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        #region ButtonControls
        /// <summary>
        /// Selecting every row raises the grid's SelectionChanged. With more or fewer than one row
        /// selected, that handler disables the comment tab.
        /// </summary>
        private void Button_selectAll_Click(object sender, RoutedEventArgs e)
        {
            DataGrid_Openings.SelectAll();
        }
        private void Button_deselectAll_Click(object sender, RoutedEventArgs e)
        {
            DataGrid_Openings.UnselectAll();
        }
        /// <summary>
        /// Sends the selected rows for highlighting. With no row selected, it shows a WPF message
        /// box instead of raising the external event.
        /// </summary>
        private void Button_highlightElements_Click(object sender, EventArgs e)
        {
            try
            {
                var request = new ExchangeRequest
                              {
                                  ReqId   = RequestId.HighlightImportedElements,
                                  SelListe = GetSelectionList()
                              };
                if (request.SelListe.Any())
                {
                    MakeRequest(request);
                }
                else
                {
                    MessageBox.Show(VelvaTro.selectElementInList, VelvaTro.noElementSelected);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }
        /// <summary>
        /// Full database load. The user picks a file and passes the password dialog, then the table
        /// is read, the level list is rebuilt with every level selected, and SyncWithDB fills the
        /// grid. The file name is stored in App.ThisApp before the password check, so a cancelled
        /// password still changes the database path used by refresh.
        /// </summary>
        private void Button_syncWithDB_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The dialog opens in the folder of the last chosen database. If that folder is
                // unknown or no longer exists, it falls back to the add-in directory.
                var appDir = Path.GetDirectoryName(App.ThisApp.FileName);
                if (appDir == null ||
                    !Directory.Exists(appDir))
                {
                    appDir = App.AddinDirectory;
                }

                var openFileDialog = new OpenFileDialog
                                     {
                                         DefaultExt = ".db3",
                                         Filter = "sqlite database (.db3)|*.db3",
                                         InitialDirectory = appDir
                                     };
                var parDialog = openFileDialog.ShowDialog();

                // ShowDialog returns a nullable bool. Only an explicit true continues; cancel or
                // close leaves the current grid as it is.
                if (parDialog == true)
                {
                    App.ThisApp.FileName    = openFileDialog.FileName;
                    TextBox_DbInfo.Text     = VelvaTro.DbFilename + ": " + App.ThisApp.FileName;
                    var passwordDialog      = new PasswordDialog {WriteOpenings = false, SetPassword = false};
                    var passwordDialogValue = passwordDialog.ShowDialog();
                    // Only an explicit false from the password dialog stops the load. A null
                    // result continues.
                    if (passwordDialogValue == false)
                        return;


                    // The connection and the command are disposed at the end of this block. The
                    // pooling options in the string let a later open of the same file reuse a
                    // pooled connection.
                    using (var connection = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
                    using (var cmd = new SQLiteCommand())
                    {
                        cmd.Connection = connection;
                        connection.Open();
                        var sqLiteHelper       = new SQLiteHelper(cmd);
                        
                        string command         = $"SELECT * FROM CAx_Openings";
                        var    datatableResult = sqLiteHelper.Select(command);
                        // Rows are keyed by the string in column index 1. A duplicate or null
                        // value there makes ToDictionary throw, and the catch below traces the
                        // error before any level or grid state is changed.
                        var    dictionaryRows  = datatableResult.AsEnumerable().ToDictionary(row => row.Field<string>(1), row => (object) row);
                        // If the table has no FromUser column, the column is added to the database
                        // file. The DataTable read above still lacks it, so SyncWithDB skips the
                        // FromUser check on this first pass.
                        if (!datatableResult.Columns.Contains("FromUser"))
                        {
                            cmd.CommandText = "ALTER TABLE CAx_Openings ADD FromUser INT NULL";
                            cmd.ExecuteNonQuery();
                        }
                        // A single DataItem is reused as scratch space for every row. Level can
                        // keep the previous row's value, but the guard below adds a pair only when
                        // both level columns of the current row are set.
                        DataItem dataItem = new DataItem();

                        m_levels.Clear();
                        m_listBox_Levels.Items.Clear();
                        foreach (DataRow row in dictionaryRows.Values)
                        {
                            if (row["Par_Ebene_B"] != DBNull.Value)
                            {
                                dataItem.LevelName_B = row["Par_Ebene_B"].ToString();
                            }
                            if (row["Par_Ebene_O"] != DBNull.Value)
                            {
                                dataItem.LevelName_O = row["Par_Ebene_O"].ToString();
                            }

                            if (row["Par_Ebene_H"] != DBNull.Value)
                            {
                                dataItem.Level = (double) row["Par_Ebene_H"];
                            }
                            // The first name seen for a height wins. For example, rows (3.5, A)
                            // and (3.5, B) leave just 3.5 mapped to A.
                            if (row["Par_Ebene_B"] != DBNull.Value && row["Par_Ebene_H"] != DBNull.Value && !m_levels.ContainsKey(dataItem.Level))
                            {
                                m_levels.Add(dataItem.Level,dataItem.LevelName_B);
                            }
                        }

                        // Sorting and then reversing lists the highest level first. For example,
                        // heights 0.0, 7.0 and 3.5 are added as 7.0, 3.5, 0.0.
                        var levelList = m_levels.Keys.ToList();
                        levelList.Sort();
                        levelList.Reverse();
                        // The handler is detached while every level is preselected, so
                        // SelectedLevels is not rebuilt once per added item. SyncWithDB refills it
                        // from every row.
                        m_listBox_Levels.SelectionChanged -= ListBox_Levels_SelectionChanged;
                        foreach (var level in levelList)
                        {
                            // Items.Add returns the new index, which is used to fetch the same
                            // object back so it can be selected.
                            int  itemNum = m_listBox_Levels.Items.Add(m_levels[level]);
                            m_listBox_Levels.SelectedItems.Add(m_listBox_Levels.Items.GetItemAt(itemNum));
                        }
                        m_listBox_Levels.SelectionChanged += ListBox_Levels_SelectionChanged;

                        // SyncWithDB runs as a full load here, so it adds every row's level to
                        // SelectedLevels.
                        SyncWithDB(dictionaryRows);

                        // The buttons are enabled only after a successful read. An exception above
                        // jumps to the catch and leaves them as they were.
                        Button_createDbElements.IsEnabled = true;
                        Button_refreshDb.IsEnabled        = true;
                        Button_selectAll.IsEnabled        = true;
                        Button_deselectAll.IsEnabled      = true;
                        Button_highliteElements.IsEnabled = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        /// <summary>
        /// Sets the shared cancel flag and disables the button so it cannot be pressed twice.
        /// Button_createDbElements_Click resets both before the next import.
        /// </summary>
        private void Button_cancelImport_Click(object sender, RoutedEventArgs e)
        {
            App.CancelImport        = true;
            Button_cancelImport.IsEnabled = false;
        }


        /// <summary>
        /// Rereads the current database file without asking for a password, and leaves the level
        /// list box as it is. SyncWithDB runs with refreshOnly, so only rows on levels in
        /// SelectedLevels are listed and no levels are added.
        /// </summary>
        public void Button_refreshDb_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // If no database has been chosen yet, App.ThisApp.FileName has no path to open.
                // Any resulting failure is caught and traced below.
                using (var connection = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
                using (var cmd = new SQLiteCommand())
                {
                    cmd.Connection = connection;
                    connection.Open();
                    var sqLiteHelper = new SQLiteHelper(cmd);
                    string command         = $"SELECT * FROM CAx_Openings";
                    var    datatableResult = sqLiteHelper.Select(command);
                    var    dictionaryRows  = datatableResult.AsEnumerable().ToDictionary(row => row.Field<string>(1), row => (object) row);
                    SyncWithDB(dictionaryRows, true);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }
        /// <summary>
        /// Works like Button_highlightElements_Click. The one difference is that an empty selection
        /// is reported through a Windows Forms message box.
        /// </summary>
        private void Button_highliteElements_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var request = new ExchangeRequest
                              {
                                  ReqId = RequestId.HighlightImportedElements,
                                  SelListe = GetSelectionList()
                              };
                if (request.SelListe.Any())
                {
                    MakeRequest(request);
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show(VelvaTro.selectElementInList, VelvaTro.noElementSelected);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }
        /// <summary>
        /// Starts an import of the selected rows. It asks for the password with SetPassword set to
        /// true, resets the cancel state and sizes the progress bar before raising the request.
        /// </summary>
        private void Button_createDbElements_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var passwordDialog      = new PasswordDialog {WriteOpenings = false, SetPassword = true};
                var passwordDialogValue = passwordDialog.ShowDialog();
                // As in the sync handler, only an explicit false from the dialog returns; a null
                // result continues.
                if (passwordDialogValue == false) 
                    return;

                var request = new ExchangeRequest
                              {
                                  ReqId = RequestId.ImportElementsFromDatabase,
                                  SelListe = GetSelectionList()
                              };

                // The flag and the cancel button are reset before the request is raised, so an
                // earlier cancel does not stop the new import.
                App.CancelImport        = false;
                Button_cancelImport.IsEnabled = true;
                // The selection is read a second time here. It matches SelListe, so for 12
                // selected rows the bar runs from 0 to 12.
                ProgressBar_readOpenings.Maximum = GetSelectionList().Count;
                if (request.SelListe.Any())
                {
                    MakeRequest(request);
                }
                else
                {
                    MessageBox.Show(VelvaTro.selectElementInList, VelvaTro.noElementSelected);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }
        private void Button_exit_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Copies the six website and comment boxes into the DataDict of every selected row, then
        /// sends them as a ModifyReadElements request.
        /// </summary>
        private void Button_WriteToElement_Click(object sender, RoutedEventArgs e)
        {

            try
            {
                var request = new ExchangeRequest
                              {
                                  ReqId    = RequestId.ModifyReadElements,
                                  SelListe = DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList()
                              };
                foreach (var dataItem in request.SelListe)
                {
                    // The DataDict indexer overwrites the value for an existing key and adds the
                    // key if it is missing.
                    dataItem.DataDict["Par_Architekt_WWW_Verweis"]        = TextBox_ArchWebsite.Text;
                    dataItem.DataDict["Par_Architekt_Kommentar"]          = TextBox_ArchComment.Text;
                    dataItem.DataDict["Par_Tragwerk_WWW_Verweis"]         = TextBox_StructWebsite.Text;
                    dataItem.DataDict["Par_Tragwerk_Kommentar"]           = TextBox_StructComment.Text;
                    dataItem.DataDict["Par_Gebäudetechnik_WWW_Verweis"]   = TextBox_SysWebsite.Text;
                    dataItem.DataDict["Par_Gebäudetechnik_Kommentar"]     = TextBox_SysComment.Text;
                }
                MakeRequest(request);
            }
            catch (Exception ex)
            {
                log.Error($"Error: ", ex);
            }
        }


        /// <summary>
        /// Same copy as Button_WriteToElement_Click, but the request carries
        /// RequestId.WriteComments.
        /// </summary>
        private void Button_writeComments_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var request = new ExchangeRequest
                              {
                                  SelListe = DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList(),
                                  ReqId    = RequestId.WriteComments
                              };
                foreach (var dataItem in request.SelListe)
                {
                    dataItem.DataDict["Par_Architekt_WWW_Verweis"]        = TextBox_ArchWebsite.Text;
                    dataItem.DataDict["Par_Architekt_Kommentar"]          = TextBox_ArchComment.Text;
                    dataItem.DataDict["Par_Tragwerk_WWW_Verweis"]         = TextBox_StructWebsite.Text;
                    dataItem.DataDict["Par_Tragwerk_Kommentar"]           = TextBox_StructComment.Text;
                    dataItem.DataDict["Par_Gebäudetechnik_WWW_Verweis"]   = TextBox_SysWebsite.Text;
                    dataItem.DataDict["Par_Gebäudetechnik_Kommentar"]     = TextBox_SysComment.Text;
                }
                MakeRequest(request);
            }
            catch (Exception ex)
            {
                log.Error($"Error: ", ex);
            }
        }

        #endregion
        /// <summary>
        /// Rebuilds the level list box from m_levels in ascending height order, lowest level first.
        /// It reselects only names already in SelectedLevels, then shows the given list in the
        /// grid.
        /// </summary>
        public void ReadParameterData(List<DataItem> openingsList)
        {
            m_listBox_Levels.Items.Clear();
            var levelList = m_levels.Keys.ToList();
            levelList.Sort();
            // The handler is detached while items are selected one by one, so SelectedLevels is
            // not rebuilt from a partial selection.
            m_listBox_Levels.SelectionChanged -= ListBox_Levels_SelectionChanged;
            foreach (var level in levelList)
            {
                int  itemNum = m_listBox_Levels.Items.Add(m_levels[level]);
                var objValue = m_listBox_Levels.Items.GetItemAt(itemNum);
                // Items are level-name strings, so ToString returns the name itself for the
                // lookup.
                if (SelectedLevels.Contains(objValue!.ToString()))
                {
                    m_listBox_Levels.SelectedItems.Add(objValue);
                }
            }
            m_listBox_Levels.SelectionChanged += ListBox_Levels_SelectionChanged;
            ReadProjectData(openingsList);
        }

        /// <summary>
        /// Returns a new list each call, so changing it does not change the grid's selection.
        /// </summary>
        public IList<DataItem> GetSelectionList()
        {
            return DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList();
        }

        /// <summary>
        /// Full opacity on activation and 0.85 on deactivation make the window look faded while
        /// another window has focus.
        /// </summary>
        private void ModelessForm_Activated(object sender, EventArgs e)
        {
            try
            {

            }
            finally
            {
                Opacity = 1.0;
            }
        }
        private void ModelessForm_Deactivate(object? sender, EventArgs e)
        {
            try
            {
                Opacity = 0.85;
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        /// <summary>
        /// Clears the grid selection, locks the comment tab and switches back to the first tab.
        /// </summary>
        public void ResetSelection()
        {
            DataGrid_Openings.SelectedItems.Clear();
            TabItem_CommentParameter.IsEnabled = false;
            // The tab change is queued on the dispatcher, so it runs after the current call
            // returns instead of in the middle of the tab update.
            Dispatcher.BeginInvoke(new Action(() => TabControl_Config.SelectedIndex = 0));
        }

        /// <summary>
        /// Selects every grid row whose ImportedUniqueId is in guidList, scrolls to the first
        /// selected row and then unlocks the comment tab. The tab is unlocked even when no row
        /// matched.
        /// </summary>
        public void ChangeSelection(IList<string> guidList)
        {
            TabItem_CommentParameter.IsEnabled = false;
            DataGrid_Openings.SelectedItems.Clear();
            int countIndex = 0;
            foreach (DataItem item in DataGrid_Openings.Items)
            {
                if (guidList.Contains(item.ImportedUniqueId))
                {
                    DataGrid_Openings.SelectedItems.Add(item);
                    // The post-increment stops the loop at the last expected match. With three
                    // ids, the loop breaks on the third hit, when countIndex is 2.
                    if (countIndex++ == guidList.Count - 1)
                    {
                        break;
                    }
                }
            }

            var allSelectedItems = DataGrid_Openings.SelectedItems.OfType<object>().ToList();
            // UpdateLayout builds the row containers first, so ScrollIntoView can find the row.
            DataGrid_Openings.UpdateLayout();
            if (allSelectedItems.Any())
            {
                DataGrid_Openings.ScrollIntoView(allSelectedItems.First());
            }
            // The grid's selection handler disables the tab whenever more or fewer than one row is
            // selected. This final assignment runs after all the selection changes, so the tab
            // ends up enabled.
            TabItem_CommentParameter.IsEnabled = true;
        }
        /// <summary>
        /// The list is rebuilt only while at least one level is selected. Clearing the whole
        /// selection leaves SelectedLevels as it was, so a refresh then still uses the previous
        /// levels.
        /// </summary>
        private void ListBox_Levels_SelectionChanged(object sender, EventArgs e)
        {
            if (sender is ListBox box && box.SelectedItems.Count > 0)
            {
                SelectedLevels.Clear();
                foreach (var selectedItem in box.SelectedItems)
                {
                    // Items are added as strings, so the cast keeps each level name.
                    SelectedLevels.Add(selectedItem as string);
                }
            }
        }

        public void SetInfoText(string infoText)
        {
            TextBox_InfoText.Text = infoText;
            TextBox_InfoText.Refresh();
        }

        /// <summary>
        /// The comment tab is usable only with exactly one row selected. Any other count locks it
        /// and sends the view back to the first tab.
        /// </summary>
        private void DataGrid_Openings_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var dataGrid = sender as DataGrid;
            if (dataGrid!.SelectedItems.Count != 1)
            {
                TabItem_CommentParameter.IsEnabled = false;
                Dispatcher.BeginInvoke(new Action(() => TabControl_Config.SelectedIndex = 0));
            }
        }

        private void DataGrid_Openings_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
        }

        /// <summary>
        /// Rereads the whole table from the current database file, as a full load that adds every
        /// level to SelectedLevels. It then enables the database buttons, without opening any
        /// dialog or changing the level list box.
        /// </summary>
        public void SyncWithDB()
        {
            try
            {
                using (var connection = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
                using (var cmd = new SQLiteCommand())
                {
                    cmd.Connection = connection;
                    connection.Open();
                    var sqLiteHelper = new SQLiteHelper(cmd);
                    string command         = $"SELECT * FROM CAx_Openings";
                    var    datatableResult = sqLiteHelper.Select(command);
                    var    dictionaryRows  = datatableResult.AsEnumerable().ToDictionary(row => row.Field<string>(1), row => (object) row);

                    SyncWithDB(dictionaryRows);

                    Button_refreshDb.IsEnabled        = true;
                    Button_createDbElements.IsEnabled = true;
                    Button_selectAll.IsEnabled        = true;
                    Button_deselectAll.IsEnabled      = true;
                    Button_highliteElements.IsEnabled = true;
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        /// <summary>
        /// Replaces the grid content with the given list and sorts it by Level descending and then
        /// by RowType ascending.
        /// </summary>
        public void ReadProjectData(List<DataItem> openingsList)
        {
            m_openingsList = openingsList;
            DataGrid_Openings.Items.Clear();
            foreach (var item in openingsList)
            {
                DataGrid_Openings.Items.Add(item);
            }
            DataGrid_Openings.Items.SortDescriptions.Clear();
            // Clearing each column's SortDirection removes the arrow of an earlier header click,
            // because that order has just been replaced.
            foreach (var column in this.DataGrid_Openings.Columns)
            {
                column.SortDirection = null;
            }
            DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("Level", ListSortDirection.Descending));
            DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("RowType", ListSortDirection.Ascending));
        }

        /// <summary>
        /// Turns table rows into DataItems, then lists those that pass the filters in the grid and
        /// records the listed ones in App.OpeningsList. With refreshOnly false, every row's level
        /// is added to SelectedLevels and no level filter applies; with true, rows whose level is
        /// not in SelectedLevels are skipped.
        /// </summary>
        public void SyncWithDB(Dictionary<string, object> openingsDict, bool refreshOnly = false)
        {
            try
            {
                DataGrid_Openings.Items.Clear();
                var openingsDictionary = App.OpeningsList;
                // App.OpeningsList is cleared and refilled in the same pass, so it holds only rows
                // that end up listed in the grid.
                openingsDictionary.Clear();

                foreach (var row in openingsDict)
                {
                    var dbRow = row.Value as DataRow;
                    // ParaDict and DataDict are built as two separate dictionaries with the same
                    // column-to-value pairs. The comment handlers later overwrite entries in
                    // DataDict only.
                    var dataItem = new DataItem
                                   {
                                       ParaDict = dbRow!.Table.Columns.Cast<DataColumn>().ToDictionary(col => col.ColumnName, col => dbRow[col]), 
                                       DataDict = dbRow.Table.Columns.Cast<DataColumn>().ToDictionary(col => col.ColumnName, col => dbRow[col])
                                   };

                    if (dbRow["Par_Ebene_B"] != DBNull.Value)
                    {
                        dataItem.LevelName_B = dbRow["Par_Ebene_B"].ToString();
                    }

                    if (dbRow["Par_Basis_Bauteil_Tragend"] != DBNull.Value)
                    {
                        dataItem.Basis_Bauteil_Tragend = (bool) dbRow["Par_Basis_Bauteil_Tragend"];
                    }
                    // On a full load, every row's level is added, also of rows dropped below, so a
                    // later refresh keeps those levels unless the user changes the selection.
                    if (!refreshOnly)
                        SelectedLevels.Add(dataItem.LevelName_B);

                    // The two structural checkboxes act separately. For example, with only "in
                    // structural" ticked, rows whose load-bearing flag is false are skipped; with
                    // neither box ticked, every row is skipped.
                    if ((!ItemInStructural        && dataItem.Basis_Bauteil_Tragend)          ||
                        (!ItemNotInStructural     && !dataItem.Basis_Bauteil_Tragend)         ||
                        (refreshOnly              && !SelectedLevels.Contains(dataItem.LevelName_B)))
                        continue;

                    if (dbRow["ID_Number"] != DBNull.Value)
                    {
                        dataItem.ID_Number = (long) dbRow["ID_Number"];
                    }
                    if (dbRow["ExportedUniqueId"] != DBNull.Value)
                    {
                        dataItem.ExportedUniqueId = dbRow["ExportedUniqueId"].ToString();
                    }
                    if (dbRow["ImportedUniqueId"] != DBNull.Value)
                    {
                        dataItem.ImportedUniqueId = dbRow["ImportedUniqueId"].ToString();
                    }

                    if (dbRow["FamilyName"] != DBNull.Value)
                    {
                        dataItem.FamilyName = dbRow["FamilyName"].ToString();
                    }
                    if (dbRow["Par_Ebene_H"] != DBNull.Value)
                    {
                        dataItem.Level = (double) dbRow["Par_Ebene_H"];
                    }
                    if (dbRow["Par_Ebene_O"] != DBNull.Value)
                    {
                        dataItem.LevelName_O = dbRow["Par_Ebene_O"].ToString();
                    }
                    if (dbRow["Par_Gewerk"] != DBNull.Value)
                    {
                        dataItem.Gewerk = dbRow["Par_Gewerk"].ToString();
                    }

                    if (dbRow["LocationPoint"] != DBNull.Value)
                    {
                        dataItem.LocationPoint = dbRow["LocationPoint"].ToString();
                    }

                    if (dbRow["LastRead"] != DBNull.Value)
                    {
                        dataItem.LastRead = (DateTime) dbRow["LastRead"];
                    }

                    if (dbRow["LastWrite"] != DBNull.Value)
                    {
                        dataItem.LastWrite = (DateTime) dbRow["LastWrite"];
                    }

                    if (dbRow["Deleted"] != DBNull.Value)
                    {
                        dataItem.Deleted = (bool) dbRow["Deleted"];
                        if (dataItem.Deleted)
                        {
                            dataItem.RowType = DataRowType.Removed;
                        }
                    }



                    // The "F" format with NumberDecimalDigits set to 3 and a dot separator gives
                    // three decimals in every culture. For example, 1.5 becomes "1.500".
                    NumberFormatInfo nfi = new NumberFormatInfo { NumberDecimalSeparator = ".", NumberDecimalDigits = 3};
                    // The size columns are read in a fixed order, and a later non-null column
                    // overwrites an earlier one. For Height, Par_WsHoehewert wins over
                    // Par_Tiefe_Obj, which wins over Par_Trassenhöhe.
                    if (dbRow["Par_Trassenhöhe"] != DBNull.Value)
                    {
                        dataItem.Height = Util.FootToMeter((double) dbRow["Par_Trassenhöhe"]).ToString("F",nfi);
                    }
                    if (dbRow["Par_Trassenbreite"] != DBNull.Value)
                    {
                        dataItem.Width = Util.FootToMeter((double) dbRow["Par_Trassenbreite"]).ToString("F",nfi);
                    }
                    if (dbRow["Par_Tiefe"] != DBNull.Value)
                    {
                        dataItem.Depth = Util.FootToMeter((double) dbRow["Par_Tiefe"]).ToString("F",nfi);
                    }
                    if (dbRow["Par_Tiefe_Obj"] != DBNull.Value)
                    {
                        dataItem.Height = Util.FootToMeter((double) dbRow["Par_Tiefe_Obj"]).ToString("F",nfi);
                    }
                    if (dbRow["Par_Breite_Obj"] != DBNull.Value)
                    {
                        dataItem.Width = Util.FootToMeter((double) dbRow["Par_Breite_Obj"]).ToString("F",nfi);
                    }
                    if (dbRow["Par_Deckenhöhe"] != DBNull.Value)
                    {
                        dataItem.Depth = Util.FootToMeter((double) dbRow["Par_Deckenhöhe"]).ToString("F",nfi);
                    }
                    // The Par_Ws columns and FromUser may be absent from the table, so they are
                    // read only when the column name exists.
                    var columnNames = dbRow.Table.Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToHashSet();

                    var keyString="Par_WsHoehewert";
                    if (columnNames.Contains(keyString) 
                        && dbRow[keyString] != DBNull.Value)
                    {
                        dataItem.Height = Util.FootToMeter((double) dbRow[keyString]).ToString("F",nfi);
                    }

                    keyString="Par_WsBreite";
                    if (columnNames.Contains(keyString) 
                        && dbRow[keyString] != DBNull.Value)
                    {
                        dataItem.Width = Util.FootToMeter((double) dbRow[keyString]).ToString("F",nfi);
                    }

                    keyString="Par_WsTiefe";
                    if (columnNames.Contains(keyString) 
                        && dbRow[keyString] != DBNull.Value)
                    {
                        dataItem.Depth = Util.FootToMeter((double) dbRow[keyString]).ToString("F",nfi);
                    }

                    // The first matching case sets the row type: Deleted gives Removed, an
                    // empty-GUID ImportedUniqueId gives New, and bit 0 of FromUser gives Updated.
                    // For example, FromUser 3 (3 & 1 = 1) is Updated, while FromUser 2 is not.
                    if (dataItem.Deleted)
                    {
                        dataItem.RowType = DataRowType.Removed;
                    }
                    else if (dataItem.ImportedUniqueId.Equals(Guid.Empty.ToString()))
                    {
                        dataItem.RowType = DataRowType.New;
                    }
                    else if (columnNames.Contains("FromUser") &&
                                dbRow["FromUser"] != DBNull.Value && ((int?) dbRow["FromUser"] & 0x01) == 1)
                    {
                        dataItem.RowType = DataRowType.Updated;
                    }

                    // int.MinValue marks a row as not added. Only rows the grid accepted reach
                    // App.OpeningsList below.
                    var itemNumber = int.MinValue;
                    // Updated rows are always listed. Each other row type is listed only when its
                    // checkbox is ticked.
                    if (dataItem.RowType == DataRowType.Updated)
                    {
                        itemNumber = DataGrid_Openings.Items.Add(dataItem);
                    }
                    if (dataItem.RowType == DataRowType.UpdatedExt && ElementModifiedExtern)
                    {
                        itemNumber = DataGrid_Openings.Items.Add(dataItem);
                    }
                    if (dataItem.RowType == DataRowType.Undefined && ElementEqualDB)
                    {
                        itemNumber = DataGrid_Openings.Items.Add(dataItem);
                    }
                    if (dataItem.RowType == DataRowType.New && ElementNotInDB)
                    {
                        itemNumber = DataGrid_Openings.Items.Add(dataItem);
                    }
                    if (dataItem.RowType == DataRowType.Removed && DbItemNotInProject)
                    {
                        itemNumber = DataGrid_Openings.Items.Add(dataItem);
                    }
                    // Rows with an empty-GUID ImportedUniqueId stay out of App.OpeningsList. For
                    // duplicate ids, the first listed row is kept.
                    if (itemNumber >= 0
                       &&  dataItem.ImportedUniqueId != Guid.Empty.ToString()
                       && !openingsDictionary.ContainsKey(dataItem.ImportedUniqueId))
                    {
                        openingsDictionary.Add(dataItem.ImportedUniqueId, dataItem);
                    }
                }

                DataGrid_Openings.Items.SortDescriptions.Clear();
                foreach (var column in this.DataGrid_Openings.Columns)
                {
                    column.SortDirection = null;
                }
                // The grid is sorted by the DataItem properties Level (highest first) and RowType,
                // the same order ReadProjectData uses.
                DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("Level", ListSortDirection.Descending));
                DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("RowType", ListSortDirection.Ascending));

                SetInfoText(String.Format(VelvaTro.OpeningsListed,DataGrid_Openings.Items.Count));
            }
            catch (Exception ex)
            {
                // On any failure, the grid and App.OpeningsList are both emptied, so no partial
                // result stays on screen. The error message replaces the row count in the info
                // box.
                DataGrid_Openings.Items.Clear();
                App.OpeningsList.Clear();
                SetInfoText(ex.Message);
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

    }
}
