/*
 * Shows the rows of the CAx_Openings table of a chosen SQLite file in a modeless WPF window,
 * filtered by check boxes and by level, and forwards the user's picks to Revit. Loading goes
 * through Button_syncWithDB_Click, the parameterless SyncWithDB or RefreshDb_Click. Each reads the
 * whole table into a dictionary keyed by the second column and hands it to
 * SyncWithDB(openingsDict, refreshOnly), which builds DataItem rows, classifies them and fills
 * DataGrid_Openings. The highlight and import buttons wrap the selected grid items in an
 * ExchangeRequest, store it in the RequestHandler and raise the ExternalEvent so Revit runs it.
 * SelectedLevels and App.CancelImport are public state other code can read, and ChangeSelection,
 * SetInfoText and ReadProjectData let outside code update the grid.
 */
using log4net;
using SyroRen;
using SyroRen.Resources;
using VelvaTro_Utils;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SQLite;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DataGrid = System.Windows.Controls.DataGrid;
using ListBox = System.Windows.Controls.ListBox;
using TextBox = System.Windows.Controls.TextBox;
using MessageBox = System.Windows.Forms.MessageBox;
using Autodesk.Revit.UI;
using System.Windows.Data;


namespace LanvaRen
{
    /// <summary>
    /// Interaction logic for OTReadModlessForm.xaml
    /// </summary>
    public partial class OTReadModlessForm : Window
    {
        private UIApplication m_uiapp;
        /// <summary>
        /// Handler and event are used as a pair in MakeRequest: the request is stored in the
        /// handler first, then the event is raised.
        /// </summary>
        private RequestHandler m_Handler;
        private ExternalEvent m_ExEvent;
        /// <summary>
        /// Set by ReadProjectData to the list whose items it put into the grid.
        /// </summary>
        private List<DataItem> m_openingsList;
        public bool ReadOpenings { get; set; }
        public bool SetPassword { get; set; }
        public System.Threading.Semaphore Sem;

        /// <summary>
        /// Maps level elevation (Par_Ebene_H) to level name (Par_Ebene_B). Because it is keyed by
        /// elevation, several rows at the same height add one entry, carrying the first name seen.
        /// </summary>
        private Dictionary<double, string> m_levels = new Dictionary<double, string>();
        /// <summary>
        /// Level names that pass the level filter when SyncWithDB runs with refreshOnly true. A
        /// full sync adds every row's level name, and the level list box replaces the set when its
        /// selection changes.
        /// </summary>
        public HashSet<string> SelectedLevels { get; set; } = new HashSet<string>() { };

        /// <summary>
        /// Column names of CAx_Openings; as a HashSet it keeps a single copy of the names listed
        /// twice, Rotation and Par_Deckenhöhe.
        /// </summary>
        private HashSet<string> dataColumsKeys = new HashSet<string>()
        {
                    "LocationPoint",
                    "Rotation",
                    "FacingOrientation",
                    "HandOrientation",
                    "Rotation",

                    "Par_Ebene_B",
                    "Par_Ebene_H",
                    "Par_Ebene_O",
                    "Par_OKB_zu_Achse",
                    "Par_Tiefe",
                    "Par_Trassenbreite",
                    "Par_Trassenhöhe",
                    "Par_Deckenhöhe",
                    "Par_X_Überstand",
                    "Par_Z_Überstand",
                    "Par_Versatz",
                    "Par_Offset",
                    "Par_Z_Niveauversatz",
                    "Par_Breite_Obj",
                    "Par_Y_Überstand",
                    "Par_Deckenhöhe",
                    "Par_Gewerk",
                    "Par_Nutzung",
                    "Par_Basis_Bauteil_Tragend",
                    "Par_Kommentar",
                    "Par_Kommentare",
                    "Par_Architekt_Kommentar",
                    "Par_Tragwerk_Kommentar",
                    "CAx_Gebäudetechnik_Kommentar",
        };

        public ProgressBar ReadProgressBar
        { get { return ProgressBar_readOpenings; } }
        /// <summary>
        /// These properties read the check boxes directly; IsChecked.Value throws if a check box is
        /// ever in the indeterminate (null) state.
        /// </summary>
        public bool ElementNotInDB
        { get { return CheckBox_notInDb.IsChecked.Value; } }
        public bool ElementNotEqualDB
        { get { return CheckBox_notEqual.IsChecked.Value; } }
        public bool ElementEqualDB
        { get { return CheckBox_match.IsChecked.Value; } }
        public bool DbItemNotInProject
        { get { return CheckBox_notInProject.IsChecked.Value; } }
        public bool ItemInStructural
        { get { return CheckBox_inStructural.IsChecked.Value; } }
        public bool ItemNotInStructural
        { get { return CheckBox_notInStructural.IsChecked.Value; } }
       


        private static readonly ILog log = LogManager.GetLogger(typeof(OTReadModlessForm));
        /// <summary>
        /// Folder of the assembly that defines SyroRen.App, derived in the next field from its file
        /// location.
        /// </summary>
        private static string m_addInPath = typeof(SyroRen.App).Assembly.Location;
        private static string m_addinDirectory = Path.GetDirectoryName(m_addInPath);

        public OTReadModlessForm(UIApplication uiapp, ExternalEvent exEvent, RequestHandler handler)
        {
            // The UI culture is set before InitializeComponent and Localize, so the resource
            // lookups in Localize return texts in the chosen language.
            Thread.CurrentThread.CurrentUICulture = Data.Language;
            this.InitializeComponent();
            this.Localize(); // language support

            m_uiapp = uiapp;
            m_Handler = handler;
            m_ExEvent = exEvent;

            // Runs after Localize, so this Import title replaces the Export title that Localize
            // sets.
            this.Title = "RALDERIO Revit" + VelvaTro.RibbonTabName + " - Import";
            TextBox_DbInfo.Text = VelvaTro.DbFilename + ": ";
               
            // The row commands stay disabled until a database has been loaded by
            // Button_syncWithDB_Click or SyncWithDB(), since they act on grid rows.
            Button_createDbElements.IsEnabled = false;
            Button_refreshDb.IsEnabled = false;
            Button_selectAll.IsEnabled = false;
            Button_deselectAll.IsEnabled = false;
            Button_highliteElements.IsEnabled = false;

            m_listBox_Levels.Items.Clear();
            // Keeps SelectedLevels in step with the user's level choice; Button_syncWithDB_Click
            // detaches this handler while it fills the list.
            m_listBox_Levels.SelectionChanged += ListBox_Levels_SelectionChanged;
           

            DataGrid_Openings.HeadersVisibility = DataGridHeadersVisibility.Column;


            // Columns are built in code. Each Binding path names a DataItem property, so renaming
            // a property there means changing the path here.
            DataGridTextColumn column = new DataGridTextColumn
            {
                CanUserResize = false,  // Fixed Width
                CanUserReorder = false,
                Header = "ID Nr",
                Width = 40,
                Binding = new Binding("ID_Number"),
            };

            DataGrid_Openings.Columns.Add(column);

            column = new DataGridTextColumn
            {
                CanUserResize = true,
                CanUserReorder = false,
                Width = 210,
                Header = "Family Name",
                Binding = new Binding("FamilyName"),
            };

            DataGrid_Openings.Columns.Add(column);

            // Shows Basis_Bauteil_Tragend, the same flag the two structural check boxes filter on
            // in SyncWithDB.
            DataGridCheckBoxColumn checkboxColumn = new DataGridCheckBoxColumn
            {
                CanUserResize = false,  // Fixed Width
                CanUserReorder = false,
                Header = VelvaTro.loadBearing,
                Width = 50,
                Binding = new Binding("Basis_Bauteil_Tragend"),
            };

            DataGrid_Openings.Columns.Add(checkboxColumn);

            column = new DataGridTextColumn
            {
                CanUserResize = true,
                CanUserReorder = false,
                Header = VelvaTro.level,
                Width = 100,
                Binding = new Binding("LevelName_B"),

            };

            DataGrid_Openings.Columns.Add(column);

            // Height is filled from Par_Trassenhöhe or, when present, Par_Tiefe_Obj in SyncWithDB.
            column = new DataGridTextColumn
            {
                CanUserResize = false,  // Fixed Width
                CanUserReorder = false,
                Width = 70,
                Header = VelvaTro.heightWidth,
                Binding = new Binding("Height"),

            };

            DataGrid_Openings.Columns.Add(column);

            column = new DataGridTextColumn
            {
                CanUserResize = true,
                CanUserReorder = false,
                Width = 60,
                Header = VelvaTro.length,
                Binding = new Binding("Width"),

            };

            DataGrid_Openings.Columns.Add(column);

            column = new DataGridTextColumn
            {
                CanUserResize = true,
                CanUserReorder = false,
                Width = 60,
                Header = VelvaTro.thickness,
                Binding = new Binding("Depth"),
            };

            DataGrid_Openings.Columns.Add(column);

            column = new DataGridTextColumn
            {
                CanUserResize = true,
                CanUserReorder = false,
                Width = 60,
                Header = VelvaTro.section,
                Binding = new Binding("Gewerk"),

            };
            DataGrid_Openings.Columns.Add(column);

        }

        private void EnableCommands(bool status)
        {
        }

        /// <summary>
        /// Stores the request in the handler and raises the external event, so Revit calls the
        /// handler later in a valid API context. Without a handler nothing is sent, but DozeOff
        /// still runs.
        /// </summary>
        public void MakeRequest(ExchangeRequest request)
        {
            if (m_Handler != null)
            {
                m_Handler.Request.MakeXRequest(request);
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
        /// Fills captions from the VelvaTro resources for the current UI culture. A failure stops
        /// the remaining assignments, leaving those captions at their XAML values, and is only
        /// written to Trace.
        /// </summary>
        internal void Localize()
        {
            try
            {
                Title = "RALDERIO Revit" + VelvaTro.RibbonTabName + " - Export";

                GroupBox_selectElements.Header = VelvaTro.selectElements;
                CheckBox_notInDb.Content = VelvaTro.notInDb;
                CheckBox_notEqual.Content = VelvaTro.notEqual;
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

            }
            catch (Exception ex)
            {
                // Same trace pattern as the other handlers: message with timestamp, then the
                // indented stack trace, flushed at once.
                System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                System.Diagnostics.Trace.Indent();
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Unindent();
                System.Diagnostics.Trace.Flush();
            }

        }

        private void Button_selectAll_Click(object sender, RoutedEventArgs e)
        {
            DataGrid_Openings.SelectAll();
        }

        private void Button_deselectAll_Click(object sender, RoutedEventArgs e)
        {
            // deselect all
            DataGrid_Openings.UnselectAll();
        }


        /// <summary>
        /// Sends the same request as Button_highliteElements_Click but shows its notice with the
        /// WPF MessageBox. The selection is copied once, so later grid changes do not alter the
        /// request.
        /// </summary>
        private void Button_highlightElements_Click(object sender, EventArgs e)
        {

            try
            {
                ExchangeRequest request = new ExchangeRequest
                {
                    ReqId = RequestId.HighlightImportedElements,
                    SelListe = GetSelectionList(),
                };

                if (request.SelListe.Any())
                {
                    MakeRequest(request);
                }
                else
                    System.Windows.MessageBox.Show("Elemente in Liste wählen", "Es wurde kein Elemente in der Liste gewählt.", MessageBoxButton.OK);

            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                System.Diagnostics.Trace.Indent();
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Unindent();
                System.Diagnostics.Trace.Flush();
            }

        }

        private void Button_syncWithDB_Click(object sender, EventArgs e)
        {

            try
            {
                // Starts the file dialog in the folder of the last database. If there is none, or
                // it no longer exists, the add-in folder is used.
                var directory = Path.GetDirectoryName(App.ThisApp.FileName);
                if (directory == null || !Directory.Exists(directory))
                    directory = App.AddinDirectory;

                Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog
                {
                    DefaultExt = ".db3", // Required file extension 
                    Filter = "sqlite database (.db3)|*.db3", // Optional file extension filter
                    InitialDirectory = directory,
                };

                var result = dlg.ShowDialog();

                // ShowDialog returns bool?, so only an explicit OK continues.
                if (result == true)
                {
                    // The path is stored on App.ThisApp before the password check, so
                    // RefreshDb_Click and SyncWithDB() use this file even if the password dialog
                    // is then cancelled.
                    App.ThisApp.FileName = dlg.FileName;
                    TextBox_DbInfo.Text = VelvaTro.DbFilename + ": " + App.ThisApp.FileName;

                    // Opened with WriteOpenings and SetPassword both false; only a false result
                    // stops the load.
                    result = new PasswordDialog() { WriteOpenings = false, SetPassword = false }.ShowDialog();
                    if (result == false)
                        return;

                    // Version 3 file with UTF-8 text and pooled connections; the using blocks
                    // close the connection once the table has been read.
                    using (SQLiteConnection cn = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
                    {
                        using (SQLiteCommand cmd = new SQLiteCommand())
                        {
                            cmd.Connection = cn;
                            cn.Open();
                            SQLiteHelper sql = new SQLiteHelper(cmd);

                            string query = "SELECT * FROM CAx_Openings";

                            // Each row is keyed by its second column (index 1) read as a string. A
                            // repeated or null value there makes ToDictionary throw, which ends in
                            // the catch with the level list and grid unchanged.
                            var opglist = sql.Select(query).AsEnumerable().ToDictionary(row => row.Field<string>(1), row => (object)row);
                            // One DataItem is reused as scratch space for all rows, and a DBNull
                            // keeps the previous row's value. The check before m_levels.Add
                            // therefore tests the row itself, so the name and elevation come from
                            // the same row.
                            DataItem item = new DataItem();

                            m_levels.Clear();
                            m_listBox_Levels.Items.Clear();

                            // collect levels from database
                            foreach (DataRow row in opglist.Values)
                            {
                                object resultObj = row["Par_Ebene_B"];
                                if (resultObj != DBNull.Value)
                                    item.LevelName_B = resultObj.ToString();

                                resultObj = row["Par_Ebene_O"];
                                if (resultObj != DBNull.Value)
                                    item.LevelName_O = resultObj.ToString();

                                resultObj = row["Par_Ebene_H"];
                                // The cast requires Par_Ebene_H to be stored as a double; any
                                // other stored type throws and ends in the catch.
                                if (resultObj != DBNull.Value)
                                    item.Level = (double)resultObj;

                                if (row["Par_Ebene_B"] != DBNull.Value && row["Par_Ebene_H"] != DBNull.Value && !m_levels.ContainsKey(item.Level))
                                    m_levels.Add(item.Level, item.LevelName_B);
                            }

                            // Ascending sort then Reverse lists the highest elevation first:
                            // elevations 0.0, 3.5 and 7.0 are listed as 7.0, 3.5, 0.0.
                            var keylist = m_levels.Keys.ToList();
                            // sort and reverse it
                            keylist.Sort();
                            keylist.Reverse();

                            // Detached while filling, so adding and selecting each level does not
                            // rebuild SelectedLevels once per item. Every level starts selected,
                            // and SyncWithDB below fills SelectedLevels from the rows instead.
                            m_listBox_Levels.SelectionChanged -= ListBox_Levels_SelectionChanged;
                            // add levels to listBox
                            foreach (var key in keylist)
                            {
                                var index = m_listBox_Levels.Items.Add(m_levels[key]);
                                m_listBox_Levels.SelectedItems.Add(m_listBox_Levels.Items.GetItemAt(index));
                            }
                            m_listBox_Levels.SelectionChanged += ListBox_Levels_SelectionChanged;

                            // Full sync (refreshOnly false): every row's level name is added to
                            // SelectedLevels, and no level filter applies.
                            this.SyncWithDB(opglist);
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
                System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                System.Diagnostics.Trace.Indent();
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Unindent();
                System.Diagnostics.Trace.Flush();
            }

        }

        /// <summary>
        /// Sets the shared App.CancelImport flag; Button_createDbElements_Click clears it and
        /// re-enables this button before each import.
        /// </summary>
        private void Button_cancelImport_Click(object sender, RoutedEventArgs e)
        {
            App.CancelImport = true;
            Button_cancelImport.IsEnabled = false;
        }


        private void Button_refreshDb_Click(object sender, RoutedEventArgs e)
        {
            RefreshDb_Click();
        }

        /// <summary>
        /// Reloads the whole table from the current file and rebuilds the grid with refreshOnly
        /// true, so the current level selection and check boxes filter the rows. The level list
        /// itself is not rebuilt, and errors go only to Trace.
        /// </summary>
        public void RefreshDb_Click()
        {

            try
            {
                using (SQLiteConnection cn = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
                {
                    using (SQLiteCommand cmd = new SQLiteCommand())
                    {
                        cmd.Connection = cn;
                        cn.Open();
                        SQLiteHelper sql = new SQLiteHelper(cmd);

                        string query = "SELECT * FROM CAx_Openings";

                        Dictionary<string, object> opglist = sql.Select(query).AsEnumerable().ToDictionary(row => row.Field<string>(1), row => (object)row);

                        this.SyncWithDB(opglist, refreshOnly: true);
                    }
                }

            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                System.Diagnostics.Trace.Indent();
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Unindent();
                System.Diagnostics.Trace.Flush();
            }
        }

        /// <summary>
        /// Uses the Windows Forms MessageBox, whose Show takes the message text first and the
        /// caption second.
        /// </summary>
        private void Button_highliteElements_Click(object sender, RoutedEventArgs e)
        {

            try
            {
                ExchangeRequest request = new ExchangeRequest
                {
                    ReqId = RequestId.HighlightImportedElements,
                    SelListe = GetSelectionList(),
                };

                if (request.SelListe.Any())
                {
                    MakeRequest(request);
                }
                else
                    MessageBox.Show("Elemente in Liste wählen", "Es wurde kein Elemente in der Liste gewählt.");
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                System.Diagnostics.Trace.Indent();
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Unindent();
                System.Diagnostics.Trace.Flush();
            }
        }

        private void Button_createDbElements_Click(object sender, RoutedEventArgs e)
        {
            try
            {

                // This import path opens the password dialog with SetPassword true; a false result
                // returns before anything is sent.
                bool? result = new PasswordDialog() { WriteOpenings = false, SetPassword = true }.ShowDialog();
                if (result == false)
                    return;

                ExchangeRequest request = new ExchangeRequest
                {
                    ReqId = RequestId.ImportElementsFromDatabase,
                    SelListe = GetSelectionList(),
                };

                // Reset before the request so a cancel from an earlier import does not stop this
                // one; the cancel button is enabled for the run.
                App.CancelImport = false;
                Button_cancelImport.IsEnabled = true;
                // The progress bar maximum is the number of selected rows, taken from a fresh copy
                // of the selection. It is set even when nothing is selected, in which case no
                // request is sent.
                ProgressBar_readOpenings.Maximum = GetSelectionList().Count();

                if (request.SelListe.Any())
                {
                    MakeRequest(request);
                }
                else
                    System.Windows.MessageBox.Show("Elemente in Liste wählen", "Es wurde kein Elemente in der Liste gewählt.", MessageBoxButton.OK);
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                System.Diagnostics.Trace.Indent();
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Unindent();
                System.Diagnostics.Trace.Flush();
            }

        }

        private void Button_exit_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Returns a copy of the selected rows. Cast throws if a selected item is not a DataItem;
        /// SyncWithDB and ReadProjectData add only DataItem objects.
        /// </summary>
        public IList<DataItem> GetSelectionList()
        {
            return DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList();
        }

        /// <summary>
        /// Full opacity while the form is active, 0.85 once another window takes focus.
        /// </summary>
        private void ModelessForm_Activated(object sender, EventArgs e)
        {
            this.Opacity = 1;
        }

        private void ModelessForm_Deactivate(object sender, EventArgs e)
        {
            try
            {
                this.Opacity = 0.85;
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                System.Diagnostics.Trace.Indent();
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Unindent();
                System.Diagnostics.Trace.Flush();
            }
        }

        public void ResetSelection()
        {
            DataGrid_Openings.SelectedItems.Clear();
        }

        /// <summary>
        /// Selects the grid rows whose ImportedUniqueId appears in guidList, then scrolls to the
        /// first selected row.
        /// </summary>
        public void ChangeSelection(IList<string> guidList)
        {
            DataGrid_Openings.SelectedItems.Clear();
            var found = 0;
            foreach (DataItem item in DataGrid_Openings.Items)
                if (guidList.Contains(item.ImportedUniqueId))
                {
                    DataGrid_Openings.SelectedItems.Add(item);
                    // found is compared before it is incremented, so the loop stops at the
                    // guidList.Count-th match. With two ids, the first match compares 0 with 1 and
                    // the second compares 1 with 1 and breaks. An empty list gives -1, which never
                    // matches, and nothing is selected.
                    if (found++ == guidList.Count - 1)
                        break;
                }

            var spectritems = DataGrid_Openings.SelectedItems.OfType<object>().ToList();
            // Layout is updated before ScrollIntoView so the rows of the new selection have
            // positions to scroll to.
            DataGrid_Openings.UpdateLayout();
            if (spectritems.Count > 0)
                DataGrid_Openings.ScrollIntoView(spectritems.First());
        }

        /// <summary>
        /// Rebuilds SelectedLevels from the list box, but only when at least one level is selected;
        /// clearing the selection keeps the previous set. The grid does not change here; the next
        /// RefreshDb_Click filters by the new set.
        /// </summary>
        private void ListBox_Levels_SelectionChanged(object sender, EventArgs e)
        {
            ListBox listBox = (sender as ListBox);
            if (listBox.SelectedItems.Count > 0)
            {
                SelectedLevels.Clear();
                foreach (var item in listBox.SelectedItems)
                    SelectedLevels.Add(item as string);
            }
        }

        public void SetInfoText(string infoText)
        {
            TextBox_InfoText.Text = infoText;
            TextBox_InfoText.Refresh();
        }

        private void DataGrid_Openings_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }

        private void DataGrid_Openings_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
        }

        /// <summary>
        /// Loads the current file like RefreshDb_Click but as a full sync, then enables the row
        /// commands. Unlike Button_syncWithDB_Click, it asks for neither a file nor a password and
        /// does not rebuild the level list.
        /// </summary>
        public void SyncWithDB()
        {
            try
            {
                using (SQLiteConnection cn = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
                {
                    using (SQLiteCommand cmd = new SQLiteCommand())
                    {
                        cmd.Connection = cn;
                        cn.Open();
                        SQLiteHelper sql = new SQLiteHelper(cmd);

                        string query = "SELECT * FROM CAx_Openings";

                        Dictionary<string, object> opglist = sql.Select(query).AsEnumerable().ToDictionary(row => row.Field<string>(1), row => (object)row);

                       
                        this.SyncWithDB(opglist, refreshOnly: false);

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
                System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                System.Diagnostics.Trace.Indent();
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Unindent();
                System.Diagnostics.Trace.Flush();
            }
        }

        /// <summary>
        /// Shows a caller-supplied list instead of database rows, with no check-box or level
        /// filtering, and then applies the same sort as SyncWithDB.
        /// </summary>
        public void ReadProjectData(List<DataItem> openingsList)
        {
            m_openingsList = openingsList;
            DataGrid_Openings.Items.Clear();

            foreach (DataItem item in openingsList)
                DataGrid_Openings.Items.Add(item);

            // Clearing each column's SortDirection removes header arrows left from a user sort.
            // Rows are then ordered by Level descending and, within a level, by RowType ascending.
            DataGrid_Openings.Items.SortDescriptions.Clear();
            foreach (DataGridColumn col in DataGrid_Openings.Columns)
                col.SortDirection = null;

            DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("Level", ListSortDirection.Descending));
            DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("RowType", ListSortDirection.Ascending));

        }

        /// <summary>
        /// Builds one new DataItem per database row. Each row passes three filters in order:
        /// load-bearing status against the two structural check boxes, then level (only when
        /// refreshOnly is true), then row type against the four comparison check boxes.
        /// </summary>
        public void SyncWithDB(Dictionary<string, object> openingsDict, bool refreshOnly = false)
        {
            // The grid is cleared before the try, and again when reading fails; the error is shown
            // in the info text.
            DataGrid_Openings.Items.Clear();
            try
            {
                foreach (KeyValuePair<string, object> kvp in openingsDict)
                {
                    DataRow row = kvp.Value as DataRow;

                    DataItem item = new DataItem();
                    // DataDict keeps every column of the row by name, so values not copied into
                    // properties below stay available on the item.
                    item.DataDict = row.Table.Columns.Cast<DataColumn>().ToDictionary(col => col.ColumnName, col => row[col]);

                    var resultObj = row["Par_Ebene_B"];
                    if (resultObj != DBNull.Value)
                        item.LevelName_B = resultObj.ToString();

                    resultObj = row["Par_Basis_Bauteil_Tragend"];
                    if (resultObj != DBNull.Value)
                        item.Basis_Bauteil_Tragend = (bool)resultObj;

                    // On a full sync every row's level is added, including rows that the
                    // structural filters below then skip.
                    if (!refreshOnly)
                        SelectedLevels.Add(item.LevelName_B);

                    // Load-bearing rows show only with ItemInStructural checked, and the others
                    // only with ItemNotInStructural checked; with both unchecked the grid stays
                    // empty.
                    if (!ItemInStructural && item.Basis_Bauteil_Tragend)
                        continue;

                    if (!ItemNotInStructural && !item.Basis_Bauteil_Tragend)
                        continue;

                    if (refreshOnly && !SelectedLevels.Contains(item.LevelName_B))
                        continue; // element of unselected level

                    // ID_Number must be stored as an integer, because unboxing to long fails
                    // otherwise and the catch empties the grid.
                    resultObj = row["ID_Number"];
                    if (resultObj != DBNull.Value)
                        item.ID_Number = (long)resultObj;

                    resultObj = row["ExportedUniqueId"];
                    if (resultObj != DBNull.Value)
                        item.ExportedUniqueId = resultObj.ToString();

                    resultObj = row["ImportedUniqueId"];
                    if (resultObj != DBNull.Value)
                        item.ImportedUniqueId = resultObj.ToString();

                    resultObj = row["FamilyName"];
                    if (resultObj != DBNull.Value)
                        item.FamilyName = resultObj.ToString();

                    resultObj = row["Par_Ebene_H"];
                    if (resultObj != DBNull.Value)
                        item.Level = (double)resultObj;

                    resultObj = row["Par_Ebene_O"];
                    if (resultObj != DBNull.Value)
                        item.LevelName_O = resultObj.ToString();

                    // Three decimals with a point separator whatever the culture, so a converted
                    // value of 0.3048 is shown as 0.305.
                    NumberFormatInfo numberFormat = new NumberFormatInfo { NumberDecimalSeparator = ".", NumberDecimalDigits = 3 };

                    resultObj = row["Par_Trassenhöhe"];
                    if (resultObj != DBNull.Value)
                        item.Height = Util.FootToMeter((double)resultObj).ToString("F", numberFormat);

                    resultObj = row["Par_Trassenbreite"];
                    if (resultObj != DBNull.Value)
                        item.Width = Util.FootToMeter((double)resultObj).ToString("F", numberFormat);

                    resultObj = row["Par_Tiefe"];
                    if (resultObj != DBNull.Value)
                        item.Depth = Util.FootToMeter((double)resultObj).ToString("F", numberFormat);

                    // Par_Tiefe_Obj, Par_Breite_Obj and Par_Deckenhöhe are read after the Trassen
                    // and Tiefe columns and overwrite Height, Width and Depth when present. Each
                    // of these columns must exist in the table, since the row indexer throws on a
                    // missing column and the catch clears the grid.
                    resultObj = row["Par_Tiefe_Obj"];
                    if (resultObj != DBNull.Value)
                        item.Height = Util.FootToMeter((double)resultObj).ToString("F", numberFormat);

                    resultObj = row["Par_Breite_Obj"];
                    if (resultObj != DBNull.Value)
                        item.Width = Util.FootToMeter((double)resultObj).ToString("F", numberFormat);

                    resultObj = row["Par_Deckenhöhe"];
                    if (resultObj != DBNull.Value)
                        item.Depth = Util.FootToMeter((double)resultObj).ToString("F", numberFormat);

                    resultObj = row["Par_Gewerk"];
                    if (resultObj != DBNull.Value)
                        item.Gewerk = resultObj.ToString();
             
                    resultObj = row["LocationPoint"];
                    if (resultObj != DBNull.Value)
                        item.LocationPoint = resultObj.ToString();


                    resultObj = row["LastWrite"];
                    if (resultObj != DBNull.Value)
                        item.LastWrite = (DateTime)resultObj;

                    resultObj = row["LastRead"];
                    if (resultObj != DBNull.Value)
                        item.LastRead = (DateTime)resultObj;

                    // A true Deleted flag marks the row Removed whatever its timestamps.
                    resultObj = row["Deleted"];
                    if (resultObj != DBNull.Value)
                    {
                        item.Deleted = (bool)resultObj;

                        if (item.Deleted)
                            item.RowType = DataRowType.Removed;
                    }

                    // A row written after its last read is classified here. Deleted gives Removed,
                    // an ImportedUniqueId equal to Guid.Empty as a string gives New, and anything
                    // else gives Updated. Rows not written since their last read keep the RowType
                    // that DataItem starts with.
                    if (item.LastRead < item.LastWrite)
                    {
                        if (item.Deleted)
                            item.RowType = DataRowType.Removed;
                        else if (item.ImportedUniqueId.Equals(Guid.Empty.ToString()))
                            item.RowType = DataRowType.New;
                        else
                            item.RowType = DataRowType.Updated;
                    }


                    // Each row type is added only when its check box is ticked: Updated with
                    // ElementNotEqualDB, OK with ElementEqualDB, New with ElementNotInDB and
                    // Removed with DbItemNotInProject.
                    if (item.RowType == DataRowType.Updated && ElementNotEqualDB)
                        DataGrid_Openings.Items.Add(item);

                    if (item.RowType == DataRowType.OK && ElementEqualDB)
                        DataGrid_Openings.Items.Add(item);

                    if (item.RowType == DataRowType.New && ElementNotInDB)
                        DataGrid_Openings.Items.Add(item);

                    if (item.RowType == DataRowType.Removed && DbItemNotInProject)
                        DataGrid_Openings.Items.Add(item);
                    
                }

                DataGrid_Openings.Items.SortDescriptions.Clear();
                foreach (DataGridColumn col in DataGrid_Openings.Columns)
                    col.SortDirection = null;

                DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("Level", ListSortDirection.Descending));
                DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("RowType", ListSortDirection.Ascending));
                // Reports how many rows passed all filters.
                SetInfoText($"{DataGrid_Openings.Items.Count} Öffnungen gelistet.");

            }
            catch (Exception ex)
            {
                // Rows added before the failure are removed so no partial list remains; the
                // message goes to the info text as well as to the trace.
                DataGrid_Openings.Items.Clear();
                SetInfoText(ex.Message);
                System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                System.Diagnostics.Trace.Indent();
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Unindent();
                System.Diagnostics.Trace.Flush();
            }


        }
    }
}
