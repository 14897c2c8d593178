/*
 * Shows a Revit project's openings in a grid with a level filter and compares them with the
 * CAx_Openings table of a SQLite .db3 file. Work that must run inside Revit is not done here: a
 * button handler builds an ExchangeRequest with the selected grid rows, and MakeRequest passes it
 * to the RequestHandler and raises the ExternalEvent. The constructor and ReadParameterData fill
 * Levels, the level list box and the grid. SyncWithDB gives each row a RowType from the database
 * comparison and filters rows with the six check boxes and SelectedLevels. State is shared with
 * App through App.ThisApp.FileName, App.OpeningsList and App.CancelExport.
 */
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SQLite;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using VelvaTro_Utils;
using OpeningsTransfer.Resources;

using Util = VelvaTro_Utils.Util;

namespace OpeningsTransfer
{
    // the resource class, not DalroMex's namespace VelvaTro
    using VelvaTro = OpeningsTransfer.Resources.VelvaTro;
  /// <summary>
  /// Interaction logic for OTWriteModlessForm.xaml
  /// </summary>
  public partial class OTWriteModlessForm : Window
  {
    #region Private Felder
    private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(OTWriteModlessForm));

    #endregion

    #region Private Eigenschaften
    private static string AddInPath { get; } = typeof(App).Assembly.Location;
    private static string AddinDirectory { get; } = Path.GetDirectoryName(AddInPath);

    /// <summary>
    /// Maps an elevation (DataItem.Level) to the level names found at that elevation, so one
    /// elevation can carry several names. Sorting the keys in descending order sets the order of
    /// the level list box. Nothing in this class clears it, so names only accumulate. SyncWithDB
    /// also adds database-only levels to it.
    /// </summary>
    private Dictionary<double, HashSet<String>> Levels { get; } = new Dictionary<double, HashSet<String>>();

    /// <summary>
    /// Names of the levels currently selected in the list box. ListBox_Levels_SelectionChanged
    /// rebuilds it. SyncWithDB uses it to filter rows, and ReadParameterData uses it to restore the
    /// selection after refilling the list.
    /// </summary>
    public HashSet<String> SelectedLevels { get; } = new HashSet<String>();

    /// <summary>
    /// Receives each ExchangeRequest through its Request member before m_ExEvent is raised.
    /// </summary>
    private RequestHandler m_Handler;
    /// <summary>
    /// Raising this event makes Revit call the handler later from its own API context.
    /// </summary>
    private ExternalEvent m_ExEvent;
    /// <summary>
    /// Level name to elevation for the whole project. SyncWithDB looks up database levels that are
    /// not in Levels here; a name missing from this dictionary throws.
    /// </summary>
    private Dictionary<string, double> m_projectLevels;
    #endregion

    #region Eigenschaften
    /// <summary>
    /// The project rows last passed to ReadProjectData. SyncWithDB walks this list instead of the
    /// grid, so rows hidden by an earlier sync can come back.
    /// </summary>
    private List<DataItem> OpeningsList { get; set; }

    public bool WriteOpenings { get; set; }

    public bool SetPassword { get; set; }

    public ProgressBar WriteProgressBar => this.ProgressBar_writeOpenings;

    /// <summary>
    /// Column names that SyncWithDB compares between a database row and a project row: the three
    /// level parameters from the initializer, plus the geometry names that the constructor appends.
    /// </summary>
    private List<String> DataColumsKeys { get; set; } = new List<string>
    {
      nameof(DbParamName.Par_Ebene_B),
      nameof(DbParamName.Par_Ebene_H),
      nameof(DbParamName.Par_Ebene_O)
    };

    #endregion

    /// <summary>
    /// The UI is built in a fixed order: culture, XAML, texts, level list, grid rows and then grid
    /// columns. Most command buttons stay disabled until a database has been synced or
    /// ReadParameterData runs.
    /// </summary>
    public OTWriteModlessForm(UIApplication uiapp, ExternalEvent exEvent, RequestHandler handler, List<DataItem> openingsList,
                          Dictionary<string, double> projectLevels)
    {
      // The UI culture is set before InitializeComponent and Localize so that the resource strings
      // in VelvaTro resolve in the language chosen in Data.Language.
      System.Threading.Thread.CurrentThread.CurrentUICulture = Data.Language;

      InitializeComponent();

      Localize();

      // The field initializer has already run, so the geometry names are appended after the three
      // level names.
      DataColumsKeys.AddRange(App.DbParamNamesGeoDict.Values);

      m_Handler = handler;
      m_ExEvent = exEvent;
      m_projectLevels = projectLevels;

      this.m_textBox_DbInfo.Text = VelvaTro.DbFilename + ": ";

      // These buttons need database data or a selection, so they are enabled later by
      // ReadParameterData, the two sync handlers or SyncWithDB().
      Button_refreshDb.IsEnabled = false;
      Button_writeToDatabase.IsEnabled = false;

      Button_selectAll.IsEnabled = false;
      Button_deselectAll.IsEnabled = false;

      // The comment tab is enabled only while exactly one grid row is selected (see
      // DataGrid_Openings_SelectionChanged).
      TabItem_CommentParameter.IsEnabled = false;

      m_listBox_Levels.Items.Clear();

      // Every elevation gets a key, but a name is stored only when LevelName_B is non-null. An
      // elevation whose items all lack a name therefore adds no entry to the list box.
      foreach (var item in openingsList)
      {
        // alle verschiedenen Vorkommen der Ebenen sammeln
        if (!Levels.ContainsKey(item.Level))
        {
          Levels.Add(item.Level, new HashSet<string>());
        }

        if (item.LevelName_B != null)
        {
          Levels[item.Level].Add(item.LevelName_B);
        }
      }

      // Sort followed by Reverse gives descending elevations: keys 0.0, 6.0 and 3.0 become 6.0,
      // 3.0, 0.0, so the highest level is listed first.
      var sorted_keys = Levels.Keys.ToList();

      // The list must be sorted before building the view collection
      sorted_keys.Sort();
      sorted_keys.Reverse();

      // The handler is attached before the list is filled. Each SelectedItems.Add below then
      // raises SelectionChanged, so SelectedLevels ends up holding every listed name.
      m_listBox_Levels.SelectionChanged += ListBox_Levels_SelectionChanged;

      foreach (var key in sorted_keys)
      {
        foreach (var level in Levels[key])
        {
          // Items.Add returns the new index, and GetItemAt fetches the same string so it can be
          // selected. A name found at two elevations is listed twice.
          var index = m_listBox_Levels.Items.Add(level);
          m_listBox_Levels.SelectedItems.Add(m_listBox_Levels.Items.GetItemAt(index));
        }
      }

      // Grid rows are added before the columns exist. The columns bind to DataItem properties by
      // name, so they show these rows once they are added.
      ReadProjectData(openingsList);

      DataTable dt = new DataTable();
      // Only column headers are shown, so rows have no header cell.
      DataGrid_Openings.HeadersVisibility = DataGridHeadersVisibility.Column;

      DataGridTextColumn id_numberColumn;
      DataGridCheckBoxColumn lbTraggCollumn;

      // Each column binds one DataItem property. Bindings use default mode, so a text column
      // writes edits back to the bound property.
      id_numberColumn = new DataGridTextColumn
      {
        CanUserResize = false,
        CanUserReorder = false,
        Header = "ID Nr",
        Width = 40,
        Binding = new Binding("ID_Number"),
      };
      DataGrid_Openings.Columns.Add(id_numberColumn);

      id_numberColumn = new DataGridTextColumn
      {
        CanUserResize = true,
        CanUserReorder = false,
        Width = 220,
        Header = VelvaTro.FamilyName,
        Binding = new Binding("FamilyName"),
      };
      DataGrid_Openings.Columns.Add(id_numberColumn);

      // Shows Basis_Bauteil_Tragend, the flag that the two structural check boxes filter on in
      // SyncWithDB.
      lbTraggCollumn = new DataGridCheckBoxColumn
      {
        CanUserResize = false,
        CanUserReorder = false,
        Header = VelvaTro.loadBearing,
        Width = 50,
        Binding = new Binding("Basis_Bauteil_Tragend"),
      };
      DataGrid_Openings.Columns.Add(lbTraggCollumn);

      id_numberColumn = new DataGridTextColumn
      {
        CanUserResize = true,
        CanUserReorder = false,
        Header = VelvaTro.level,
        Width = 80,
        Binding = new Binding("LevelName_B"),
      };
      DataGrid_Openings.Columns.Add(id_numberColumn);
      id_numberColumn = new DataGridTextColumn
      {
        CanUserResize = false,
        CanUserReorder = false,
        Width = 120,
        Header = VelvaTro.heightWidth,
        Binding = new Binding("Height"),
      };
      DataGrid_Openings.Columns.Add(id_numberColumn);

      id_numberColumn = new DataGridTextColumn
      {
        CanUserResize = true,
        CanUserReorder = false,
        Width = 60,
        Header = VelvaTro.length,
        Binding = new Binding("Width"),
      };
      DataGrid_Openings.Columns.Add(id_numberColumn);

      id_numberColumn = new DataGridTextColumn
      {
        CanUserResize = true,
        CanUserReorder = false,
        Width = 60,
        Header = VelvaTro.thickness,
        Binding = new Binding("Depth"),
      };
      DataGrid_Openings.Columns.Add(id_numberColumn);

      id_numberColumn = new DataGridTextColumn
      {
        CanUserResize = true,
        CanUserReorder = false,
        Width = 60,
        Header = VelvaTro.section,
        Binding = new Binding("Gewerk"),
      };
      DataGrid_Openings.Columns.Add(id_numberColumn);

      var dataView = new DataView(dt);
    }
    /// <summary>
    /// These six flags read the filter check boxes for SyncWithDB. IsChecked.Value throws
    /// InvalidOperationException if a box is ever in the null (indeterminate) state.
    /// </summary>
    public bool ElementNotInDB { get => CheckBox_notInDb.IsChecked.Value; }
    public bool ElementModifiedIntern { get => CheckBox_ModifiedIntern.IsChecked.Value; }
    public bool ElementEqualDB { get => CheckBox_match.IsChecked.Value; }
    public bool DbItemNotInProject { get => CheckBox_notInProject.IsChecked.Value; }
    public bool ItemInStructural { get => CheckBox_inStructural.IsChecked.Value; }
    public bool ItemNotInStructural { get => CheckBox_notInStructural.IsChecked.Value; }
    /// <summary>
    /// Must run after InitializeComponent, because it writes into the XAML controls.
    /// </summary>
    internal void Localize()
    {
      try
      {
        this.Title = VelvaTro.RibbonTabName + " - Export";

        this.CheckBox_notInDb.Content = VelvaTro.notInDb;
        this.CheckBox_ModifiedIntern.Content = VelvaTro.ElementModifiedIntern;
        this.CheckBox_match.Content = VelvaTro.match;
        this.CheckBox_notInProject.Content = VelvaTro.notInProject;
        this.CheckBox_inStructural.Content = VelvaTro.inStructural;
        this.CheckBox_notInStructural.Content = VelvaTro.notInStructural;

        // Toolbar buttons
        this.TextBlock_writeToDatabase.Text = VelvaTro.writeToDatabase;
        this.TextBlock_syncWithDB.Text = VelvaTro.syncWithDB;
        this.TextBlock_syncWithNewDb.Text = VelvaTro.syncWithNewDb;
        this.TextBlock_refreshDb.Text = VelvaTro.refreshDb;
        this.TextBlock_highliteElements.Text = VelvaTro.highliteElements;
        this.TextBlock_selectAll.Text = VelvaTro.selectAll;
        this.TextBlock_deselectAll.Text = VelvaTro.deselectAll;
        this.TextBlock_exit.Text = VelvaTro.exit;
        this.TextBlock_cancelExport.Text = VelvaTro.CancelExport;
      }
      catch (Exception ex)
      {
        // A failing resource lookup is only logged. Controls not yet reached keep their XAML text
        // and the window still opens.
        log.Error("Error: ", ex);
      }
    }

		#region "Control Event Handler"
		#region Ereignisbehandlung Fenstersteurung
		/// <summary>
		/// Restores full opacity whenever the window regains focus. This undoes the 0.85 set in
		/// ModelessForm_Deactivate.
		/// </summary>
		private void ModelessForm_Activated(object sender, EventArgs e) {
			try {
			} finally {
				this.Opacity = 1;
			}
		}

		/// <summary>
		/// Makes the modeless window slightly see-through while focus is elsewhere, such as in the
		/// Revit view.
		/// </summary>
		private void ModelessForm_Deactivate(object sender, EventArgs e) {
			try {
				this.Opacity = 0.85;
			} catch (Exception ex) {
				log.Error("Error: ", ex);
			}
		}

    /// <summary>
    /// Rebuilds the level list and the grid from fresh project data. Unlike the constructor, it
    /// restores the previous SelectedLevels instead of selecting everything, and it enables the
    /// command buttons.
    /// </summary>
    public void ReadParameterData(List<DataItem> openingsList)
    {
      // Clearing drops the selection, but ListBox_Levels_SelectionChanged ignores an empty
      // selection, so SelectedLevels survives this step.
      m_listBox_Levels.Items.Clear();

      foreach (var item in openingsList)
      {
        // alle verschiedenen Vorkommen der Ebenen sammeln
        if (!Levels.ContainsKey(item.Level))
        {
          Levels.Add(item.Level, new HashSet<string>());
        }

        if (item.LevelName_B != null)
        {
          Levels[item.Level].Add(item.LevelName_B);
        }
      }

      // As in the constructor, this list is sorted descending, and every name per elevation
      // is added.
      var sorted_keys = Levels.Keys.ToList();

      // The list must be sorted before building the view collection
      sorted_keys.Sort();
      sorted_keys.Reverse();

      // Detached while filling. Otherwise the first re-selected name would make the handler clear
      // SelectedLevels and keep only that name, and every later name would fail the Contains
      // check.
      m_listBox_Levels.SelectionChanged -= ListBox_Levels_SelectionChanged;

      foreach (var key in sorted_keys)
      {
        foreach (var level in Levels[key])
        {
          var index = m_listBox_Levels.Items.Add(level);
          var item = m_listBox_Levels.Items.GetItemAt(index);
          if (SelectedLevels.Contains(item.ToString()))
          {
            m_listBox_Levels.SelectedItems.Add(item);
          }
        }
      }

      m_listBox_Levels.SelectionChanged += ListBox_Levels_SelectionChanged;

      // From here on the form is treated as having data, so the database and selection buttons
      // become usable.
      Button_refreshDb.IsEnabled = true;
      Button_writeToDatabase.IsEnabled = true;

      Button_selectAll.IsEnabled = true;
      Button_deselectAll.IsEnabled = true;

      Button_highliteElements.IsEnabled = true;

      // Refills the grid and re-applies the Level/RowType sort order.
      ReadProjectData(openingsList);
    }
    #endregion



    #region Button-Ereignisbehandlung
    /// <summary>
    /// Lets the user pick an existing .db3 file and confirm the password dialog, then queues a
    /// SyncWithDB request for Revit. The chosen path becomes App.ThisApp.FileName, which later
    /// syncs and writes use.
    /// </summary>
    private void Button_syncWithDB_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        var selectFileWnd = new Window
        {
          Left = 0,
          Top = 0,
          Width = 0,
          Height = 0,
          WindowStyle = WindowStyle.None,
          ResizeMode = ResizeMode.NoResize,
          WindowStartupLocation = WindowStartupLocation.CenterScreen
        };

        selectFileWnd.Show();
        selectFileWnd.Close();

        var dlg = new Microsoft.Win32.OpenFileDialog();

        dlg.DefaultExt = ".db3";
        dlg.Filter = "sqlite database (.db3)|*.db3";

        // The dialog starts in the folder of the last database if there is one, else in the
        // project's folder. With neither set, the handler shows a message and stops, so the
        // project must be stored first.
        if (App.ThisApp.FileName != null)
        {
          dlg.InitialDirectory = Path.GetDirectoryName(App.ThisApp.FileName);
        }
        else if (App.ThisApp.ProjectFileName != null)
        {
          dlg.InitialDirectory = Path.GetDirectoryName(App.ThisApp.ProjectFileName);
        }
        else
        {
          MessageBox.Show(VelvaTro.projectNotStoredMsg, VelvaTro.projectNotStoredTitle);
          return;
        }

        dlg.CheckPathExists = true;

        bool? result = dlg.ShowDialog();

        // ShowDialog returns bool?, and only true (a file was chosen) goes on. Cancelling leaves
        // FileName unchanged.
        if (result == true)
        {
          App.ThisApp.FileName = dlg.FileName;

          m_textBox_DbInfo.Text = VelvaTro.DbFilename + ": " + App.ThisApp.FileName;

          // Opened with SetPassword false. Only an explicit false result ends the handler here.
          var pwDlg = new PasswordDialog()
          {
            WriteOpenings = true,
            SetPassword = false,
          };
          result = pwDlg.ShowDialog();
          if (result == false)
          {
            return;
          }

          // Only the currently selected grid rows go with the request. The comparison itself runs
          // later, when Revit processes the external event.
          var exrq = new ExchangeRequest
          {
            ReqId = RequestId.SyncWithDB,
            SelListe = GetSelectionList()
          };

          MakeRequest(exrq);

          // The buttons are enabled right after the request is queued, not after Revit has
          // finished it.
          Button_refreshDb.IsEnabled = true;
          Button_writeToDatabase.IsEnabled = true;

          Button_selectAll.IsEnabled = true;
          Button_deselectAll.IsEnabled = true;

          Button_highliteElements.IsEnabled = true;
        }
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }

    /// <summary>
    /// Creates or replaces a database at the chosen path from the OpeningsTransfer.sql script, then
    /// reads its CAx_Openings table back and syncs the grid with it directly, without going through
    /// Revit.
    /// </summary>
    private void Button_syncWithNewDb_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        var dlg = new Microsoft.Win32.SaveFileDialog();

        dlg.DefaultExt = ".db3";
        dlg.Filter = "sqlite database (.db3)|*.db3";

        if (App.ThisApp.FileName != null)
          dlg.InitialDirectory = Path.GetDirectoryName(App.ThisApp.FileName);

        if (dlg.ShowDialog().Value == true)
        {
          App.ThisApp.FileName = dlg.FileName;

          try
          {
            // An existing file is first copied to a _backup file in the same folder and then
            // deleted: p.db3 is copied to p_backup.db3. Any older backup of that name is
            // overwritten.
            if (File.Exists(App.ThisApp.FileName))
            {
              var bckupFileName = Path.GetDirectoryName(App.ThisApp.FileName);
              bckupFileName = Path.Combine(bckupFileName, Path.GetFileNameWithoutExtension(App.ThisApp.FileName));
              bckupFileName += "_backup" + Path.GetExtension(App.ThisApp.FileName);
              File.Copy(App.ThisApp.FileName, bckupFileName, true);
              File.Delete(App.ThisApp.FileName);
            }

            // Both using blocks dispose the command and the connection, even when the script
            // fails.
            using (var con = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
            {
              using (var cmd = new SQLiteCommand())
              {
                cmd.Connection = con;

                con.Open();

                // The whole schema script from the add-in directory is run as one command text.
                var sql = File.ReadAllText(Path.Combine(App.AddinDirectory, "OpeningsTransfer.sql"));
                cmd.CommandText = sql;
                cmd.ExecuteNonQuery();
              }
            }

          }
          catch (Exception ex)
          {
            // A failed backup or schema creation is only logged. The code still goes on to read
            // the table, and if that fails the outer catch logs it.
            log.Error(ex.ToString());
          }
          m_textBox_DbInfo.Text = VelvaTro.DbFilename + ": " + App.ThisApp.FileName;

          using (var con = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
          {
            using (var cmd = new SQLiteCommand())
            {
              cmd.Connection = con;

              con.Open();

              var helper = new SQLiteHelper(cmd);

              var sql = string.Format("SELECT * FROM CAx_Openings");

              // Keys are column 1 of each row, which SyncWithDB looks up by ExportedUniqueId. Two
              // rows with the same value make ToDictionary throw ArgumentException.
              var openingsDict = helper.Select(sql).AsEnumerable().ToDictionary(
                                    row => row.Field<string>(1),
                                    row => (object) row);

              // This path calls the comparison directly and skips the FromUser column check that
              // SyncWithDB() makes.
              SyncWithDB(openingsDict);

              Button_refreshDb.IsEnabled = true;
              Button_writeToDatabase.IsEnabled = true;

              Button_selectAll.IsEnabled = true;
              Button_deselectAll.IsEnabled = true;

              Button_highliteElements.IsEnabled = true;
            }
          }
        }
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }

    /// <summary>
    /// Asks Revit to reread data values for the selected rows. An empty selection is still sent.
    /// </summary>
    public void RefreshDb_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        var exrq = new ExchangeRequest
        {
          ReqId = RequestId.GetDataValues,
          SelListe = GetSelectionList()
        };

        MakeRequest(exrq);
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }

    /// <summary>
    /// Asks Revit to highlight the selected rows' elements. Nothing is sent when no row is
    /// selected; a message is shown instead.
    /// </summary>
    private void Button_highliteElements_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        var exrq = new ExchangeRequest
        {
          ReqId = RequestId.HighlightExportedElements,
          SelListe = GetSelectionList()
        };

        // With exactly one row selected the comment tab is enabled too, matching the rule in
        // DataGrid_Openings_SelectionChanged.
        if (exrq.SelListe.Any())
        {
          if (exrq.SelListe.Count == 1)
            TabItem_CommentParameter.IsEnabled = true;

          MakeRequest(exrq);
        }
        else
        {
          System.Windows.Forms.MessageBox.Show(VelvaTro.selectElementInList,
                                           VelvaTro.noElementSelected);

        }
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }

    private void Button_selectAll_Click(object sender, RoutedEventArgs e)
    {
      this.DataGrid_Openings.SelectAll();
    }

    private void Button_deselectAll_Click(object sender, RoutedEventArgs e)
    {
      this.DataGrid_Openings.UnselectAll();
    }

    private void Button_exit_Click(object sender, RoutedEventArgs e)
    {
      this.Close();
    }

    /// <summary>
    /// Sets the shared App.CancelExport flag for the running export to check. The button stays
    /// disabled until the next export resets it.
    /// </summary>
    private void Button_cancelExport_Click(object sender, RoutedEventArgs e)
    {
      App.CancelExport = true;
      Button_cancelExport.IsEnabled = false;
    }

    /// <summary>
    /// Exports the selected rows to the database after the password dialog, this time opened with
    /// SetPassword true.
    /// </summary>
    private void Button_writeToDatabase_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        var pwDlg = new PasswordDialog()
        {
          WriteOpenings = true,
          SetPassword = true,
        };
        if (pwDlg.ShowDialog() == false)
        {
          return;
        }

        var exrq = new ExchangeRequest
        {
          ReqId = RequestId.ExportElementsToDatabase,
          SelListe = GetSelectionList()
        };

        // The flag is reset and the cancel button enabled before the selection check, so this also
        // happens when no row is selected and nothing is sent.
        App.CancelExport = false;
        Button_cancelExport.IsEnabled = true;

        if (exrq.SelListe.Any())
        {
          MakeRequest(exrq);
        }
        else
        {
          System.Windows.Forms.MessageBox.Show(VelvaTro.selectElementInList,
                                           VelvaTro.noElementSelected);
        }
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }

    /// <summary>
    /// Copies the six comment and link text boxes into every selected row, then sends the rows with
    /// ModifyWriteElements. The handler below does the same but sends WriteComments.
    /// </summary>
    private void Button_WriteToElement_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        foreach (DataItem item in DataGrid_Openings.SelectedItems)
        {
          // The indexer adds a missing key or overwrites an existing one. With several rows
          // selected, all of them get the same texts.
          item.DataDict[DbParamName.Par_Architekt_WWW_Verweis.ToString()] = TextBox_ArchWebsite.Text;
          item.DataDict[DbParamName.Par_Architekt_Kommentar.ToString()] = TextBox_ArchComment.Text;
          item.DataDict[DbParamName.Par_Tragwerk_WWW_Verweis.ToString()] = TextBox_StructWebsite.Text;
          item.DataDict[DbParamName.Par_Tragwerk_Kommentar.ToString()] = TextBox_StructComment.Text;
          item.DataDict[DbParamName.Par_Gebäudetechnik_WWW_Verweis.ToString()] = TextBox_SysWebsite.Text;
          item.DataDict[DbParamName.Par_Gebäudetechnik_Kommentar.ToString()] = TextBox_SysComment.Text;
        }

        // A separate list is built, so the request keeps these rows even if the selection changes
        // before Revit handles it.
        var selectedItems = DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList();

        var exrq = new ExchangeRequest
        {
          SelListe = selectedItems,
          ReqId = RequestId.ModifyWriteElements
        };

        MakeRequest(exrq);
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }

    /// <summary>
    /// Same copy as Button_WriteToElement_Click. The values go into DataDict, while the text boxes
    /// are filled from ParaDict, so reselecting a row shows ParaDict values.
    /// </summary>
    private void Button_writeComments_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        foreach (DataItem item in DataGrid_Openings.SelectedItems)
        {
          item.DataDict[DbParamName.Par_Architekt_WWW_Verweis.ToString()] = TextBox_ArchWebsite.Text;
          item.DataDict[DbParamName.Par_Architekt_Kommentar.ToString()] = TextBox_ArchComment.Text;
          item.DataDict[DbParamName.Par_Tragwerk_WWW_Verweis.ToString()] = TextBox_StructWebsite.Text;
          item.DataDict[DbParamName.Par_Tragwerk_Kommentar.ToString()] = TextBox_StructComment.Text;
          item.DataDict[DbParamName.Par_Gebäudetechnik_WWW_Verweis.ToString()] = TextBox_SysWebsite.Text;
          item.DataDict[DbParamName.Par_Gebäudetechnik_Kommentar.ToString()] = TextBox_SysComment.Text;
        }

        var selectedItems = DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList();

        var exrq = new ExchangeRequest
        {
          SelListe = selectedItems,
          ReqId = RequestId.WriteComments
        };

        MakeRequest(exrq);
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }

    private void Button_InsertExtMod_Click(object sender, RoutedEventArgs e)
    {
    }

    /// <summary>
    /// The comment fields are only editable when exactly one row is selected: its values are loaded
    /// and the tab enabled. With zero or several rows the tab is disabled and the first tab shown.
    /// </summary>
    private void DataGrid_Openings_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      var grid = sender as DataGrid;

      if (grid.SelectedItems.Count == 1)
      {
        var itm = grid.SelectedItem as DataItem;
        // A missing key gives an empty box. A value that is not a string becomes null through as,
        // which the TextBox shows as empty.
        TextBox_ArchWebsite.Text = itm.ParaDict.ContainsKey(DbParamName.Par_Architekt_WWW_Verweis.ToString()) ? itm.ParaDict[DbParamName.Par_Architekt_WWW_Verweis.ToString()] as string : string.Empty;
        TextBox_ArchComment.Text = itm.ParaDict.ContainsKey(DbParamName.Par_Architekt_Kommentar.ToString()) ? itm.ParaDict[DbParamName.Par_Architekt_Kommentar.ToString()] as string : string.Empty;
        TextBox_StructWebsite.Text = itm.ParaDict.ContainsKey(DbParamName.Par_Tragwerk_WWW_Verweis.ToString()) ? itm.ParaDict[DbParamName.Par_Tragwerk_WWW_Verweis.ToString()] as string : string.Empty;
        TextBox_StructComment.Text = itm.ParaDict.ContainsKey(DbParamName.Par_Tragwerk_Kommentar.ToString()) ? itm.ParaDict[DbParamName.Par_Tragwerk_Kommentar.ToString()] as string : string.Empty;
        TextBox_SysWebsite.Text = itm.ParaDict.ContainsKey(DbParamName.Par_Gebäudetechnik_WWW_Verweis.ToString()) ? itm.ParaDict[DbParamName.Par_Gebäudetechnik_WWW_Verweis.ToString()] as string : string.Empty;
        TextBox_SysComment.Text = itm.ParaDict.ContainsKey(DbParamName.Par_Gebäudetechnik_Kommentar.ToString()) ? itm.ParaDict[DbParamName.Par_Gebäudetechnik_Kommentar.ToString()] as string : string.Empty;

        TabItem_CommentParameter.IsEnabled = true;
      }
      else
      {
        TabItem_CommentParameter.IsEnabled = false;
        // The tab switch is queued on the dispatcher, so it runs after the current selection
        // change has finished.
        Dispatcher.BeginInvoke(new Action(() => TabControl_Config.SelectedIndex = 0));
      }
    }
    #endregion

    /// <summary>
    /// Colours the progress bar's animated indicator red when the bar loads.
    /// </summary>
    public void ProgressBar_Loaded(object sender, RoutedEventArgs e)
		{
      if (!(sender is ProgressBar progressBar)) return;
			// ApplyTemplate makes sure the template's parts exist before FindName. FindName
			// returns null when the template has no element named Animation, and the cast then
			// leads to a NullReferenceException.
			progressBar.ApplyTemplate();
			((Panel)(progressBar.Template.FindName("Animation", progressBar))).Background = Brushes.Red;
		}

		#endregion Ereignisbehandlung

		#region private Methoden

    /// <summary>
    /// Replaces the grid rows with the given list and keeps the list in OpeningsList for the next
    /// SyncWithDB run. Rows are added to Items directly, which WPF allows only while ItemsSource is
    /// unset.
    /// </summary>
    public void ReadProjectData(List<DataItem> openingsList)
    {
      OpeningsList = openingsList;

      // Rows are added unfiltered here; only SyncWithDB applies the level and check box filters.
      DataGrid_Openings.Items.Clear();
      foreach (var item in OpeningsList)
      {
        DataGrid_Openings.Items.Add(item);
      }

      // first remove all sory to prevent exception
      DataGrid_Openings.Items.SortDescriptions.Clear();
      foreach (var column in DataGrid_Openings.Columns)
      {
        column.SortDirection = null;
      }
      // Highest elevation first, then by RowType in ascending enum order within one elevation. For
      // example, rows at Level 3.0 come before rows at 0.0.
      DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription(nameof(DataItem.Level), ListSortDirection.Descending));
      DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription(OpeningMemberName.RowType.ToString(), ListSortDirection.Ascending));
    }
    /// <summary>
    /// Empties the grid selection, and with it the comment tab, and returns to the first tab.
    /// </summary>
    public void ResetSelection()
    {
      DataGrid_Openings.SelectedItems.Clear();
      TabItem_CommentParameter.IsEnabled = false;
      Dispatcher.BeginInvoke(new Action(() => TabControl_Config.SelectedIndex = 0));
    }
    /// <summary>
    /// Selects the rows whose ExportedUniqueId is in guidList and scrolls to the first of them.
    /// Items is enumerated in the grid's current sort order.
    /// </summary>
    public void ChangeSelection(IList<string> guidList)
    {
      TabItem_CommentParameter.IsEnabled = false;

      DataGrid_Openings.SelectedItems.Clear();
      int iGuid = 0;
			foreach (DataItem item in DataGrid_Openings.Items) {
        if (guidList.Contains(item.ExportedUniqueId))
        {
          DataGrid_Openings.SelectedItems.Add(item);
          // Stops after as many matches as guidList has entries. With two IDs, the first match
          // gives iGuid++ = 0 ≠ 1, and the second gives 1 == 1 and breaks. An empty list never
          // matches, so the loop runs to the end.
          if (iGuid++ == guidList.Count - 1) break;
        }
      }
      var elements = DataGrid_Openings.SelectedItems.OfType<object>().ToList();
      // The layout is updated before scrolling, so the grid has measured its rows before
      // ScrollIntoView runs.
      DataGrid_Openings.UpdateLayout();
      if (elements.Any())
        DataGrid_Openings.ScrollIntoView(elements.First());
    }
    /// <summary>
    /// Reads every CAx_Openings row from App.ThisApp.FileName, adds the FromUser column if the
    /// table lacks it, and then runs the comparison. Any failure is logged, and the buttons stay as
    /// they were.
    /// </summary>
    public void SyncWithDB()
    {
      try
      {
        using (var con = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
        {
          using (var cmd = new SQLiteCommand())
          {
            cmd.Connection = con;

            con.Open();

            var helper = new SQLiteHelper(cmd);

            var sql = string.Format("SELECT * FROM CAx_Openings");

            var dt = helper.Select(sql);

            var openingsDict = dt.AsEnumerable().ToDictionary(
                                  row => row.Field<string>(1),
                                  row => (object)row);

            // The check uses the table as read before the ALTER, so the rows passed on below have
            // no FromUser column in this run.
            if (!dt.Columns.Contains("FromUser"))
            {
              cmd.CommandText = "ALTER TABLE CAx_Openings ADD FromUser INT NULL";
              cmd.ExecuteNonQuery();
            }

            SyncWithDB(openingsDict);

            Button_refreshDb.IsEnabled = true;
            Button_writeToDatabase.IsEnabled = true;

            Button_selectAll.IsEnabled = true;
            Button_deselectAll.IsEnabled = true;

            Button_highliteElements.IsEnabled = true;
          }
        }
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }

    /// <summary>
    /// Rebuilds the grid and App.OpeningsList by comparing OpeningsList with the database rows.
    /// Rows found in both are Updated or Unchanged, project-only rows are New, and database-only
    /// rows are Removed. openingsDict is changed in place: every matched or filtered ID is taken
    /// out, so only database-only rows remain for the last step.
    /// </summary>
    public void SyncWithDB(Dictionary<string, object> openingsDict)
    {
      // Both collections start empty, so a sync never merges with the previous result.
      DataGrid_Openings.Items.Clear();
      App.OpeningsList.Clear();

      try
      {
				foreach (DataItem item in OpeningsList) {
					// Openings on levels that are not selected, and openings that the structural check
					// boxes filter out before any comparison, are also removed from openingsDict.
					// Otherwise they would be listed as removed from the project further down.
					if (!SelectedLevels.Contains(item.LevelName_B)
					    || (!ItemInStructural && item.Basis_Bauteil_Tragend)
					    || (!ItemNotInStructural && !item.Basis_Bauteil_Tragend))
          {
            openingsDict.Remove(item.ExportedUniqueId);
            continue;
          }

          if (openingsDict.ContainsKey(item.ExportedUniqueId))
          {
            // The matched database row is kept as the item's DataDict, copied as column name to
            // cell value, including DBNull cells.
            var dbRow = openingsDict[item.ExportedUniqueId] as DataRow;

            item.DataDict = dbRow.Table.Columns.Cast<DataColumn>()
                                        .ToDictionary(c => c.ColumnName,
                                                      c => dbRow[c]);

            // ID_Number, ImportedUniqueId and LastRead come from the database and are written to
            // both the property and ParaDict.
            item.ID_Number = (long)(dbRow[OpeningMemberName.ID_Number.ToString()] ?? 0L);

            item.ParaDict[OpeningMemberName.ImportedUniqueId.ToString()] = item.ImportedUniqueId = dbRow[OpeningMemberName.ImportedUniqueId.ToString()] as string;

            item.ParaDict[OpeningMemberName.LastRead.ToString()] = item.LastRead = (DateTime)(dbRow[OpeningMemberName.LastRead.ToString()] ?? DateTime.MinValue);

            var isModifiedIntern = false;

            var dbRowKeys = dbRow.Table.Columns.Cast<DataColumn>()
                                               .Select(c => c.ColumnName).ToHashSet();

            // Reset for each sync, so a row only stays Updated if a difference is found this time.
            item.RowType = DataRowType.Unchanged;

            // Only names that exist both as a database column and as a ParaDict key are compared.
            // The database value's runtime type picks the comparison.
            foreach (var paraName in DataColumsKeys)
            {
              if (dbRowKeys.Contains(paraName) && item.ParaDict.ContainsKey(paraName))
              {
                // Each compared double is written to the trace as ID, type, column and database
                // value.
                var type = dbRow[paraName].GetType();
                if (type == typeof(double))
                {
                  double dbValue = (double)(dbRow[paraName] ?? 0d);
                  double paraValue = (double)(item.ParaDict[paraName] ?? 0d);
                  Trace.WriteLine(string.Format("{0} - {1} - [{2}] - {3}", dbRow[OpeningMemberName.ID_Number.ToString()], type.ToString(), paraName, dbValue));
                  Trace.Flush();
                  // Any one differing column marks the row Updated. The else-if keeps a later
                  // equal column from resetting that state.
                  if (!paraValue.IsEqual(dbValue))
                  {
                    item.RowType = DataRowType.Updated;
                    isModifiedIntern = true;
                  }
                  else if (item.RowType != DataRowType.Updated && item.RowType != DataRowType.UpdatedExt)
                  {
                    item.RowType = DataRowType.Unchanged;
                  }
                }
                else if (type == typeof(string))
                {
                  var dbValue = dbRow[paraName] as string;
                  var paraValue = item.ParaDict[paraName] as string;
                  // dbValue is non-null here because its type is string. A null project value
                  // makes Equals false, so the row becomes Updated.
                  if (!dbValue.Equals(paraValue))
                  {
                    item.RowType = DataRowType.Updated;
                    isModifiedIntern = true;
                  }
                  else if (item.RowType != DataRowType.Updated)
                  {
                    item.RowType = DataRowType.Unchanged;
                  }
                }
                else if (type == typeof(DBNull) && item.ParaDict.ContainsKey(paraName))
                {
                  // An empty database cell paired with a non-null project value counts as a
                  // change. When both are empty, RowType is left as it is.
                  var dbValue = dbRow[paraName];
                  if (item.ParaDict[paraName] != null)
                  {
                    if (dbValue == DBNull.Value)
                    {
                      item.RowType = DataRowType.Updated;
                      isModifiedIntern = true;
                    }
                    else if (item.RowType != DataRowType.Updated && item.RowType != DataRowType.UpdatedExt)
                    {
                      item.RowType = DataRowType.Unchanged;
                    }
                  }
                }
              }
              }

            // A matched row is shown only if the check box for its result (changed, or equal) is
            // ticked. Either way, it is registered below.
            if (isModifiedIntern)
            {
              if (ElementModifiedIntern)
                DataGrid_Openings.Items.Add(item);
            }
            else
            {
              if (ElementEqualDB)
                DataGrid_Openings.Items.Add(item);
            }

            // The first item with a given ID wins; later duplicates are not registered again.
            if (item.ExportedUniqueId != Guid.Empty.ToString() && !App.OpeningsList.ContainsKey(item.ExportedUniqueId))
            {
              App.OpeningsList.Add(item.ExportedUniqueId, item);
            }

            // Removing the matched ID keeps this row out of the Removed pass below.
            openingsDict.Remove(item.ExportedUniqueId);
          }
          else if (ElementNotInDB)
          {
            item.RowType = DataRowType.New;
            DataGrid_Openings.Items.Add(item);
          }
        }

        // Every entry left in openingsDict is a database row without a project item. These rows
        // are built into Removed items only when DbItemNotInProject is ticked.
        if (DbItemNotInProject)
        {
          // alle verbliebenen Eintrage der Datenbank sind nicht im Revit-Projekt vorhanden
          foreach (var keyvaluePair in openingsDict)
          {
            // Removed rows get fresh empty dictionaries and carry Deleted = true, both as a
            // property and in ParaDict.
            var item = new DataItem(new Dictionary<string, object>(), new Dictionary<string, object> ())
            {
              RowType = DataRowType.Removed,
            };
            item.ParaDict[OpeningMemberName.Deleted.ToString()] = item.Deleted = true;

            var dr = keyvaluePair.Value as DataRow;

            bool exist = false;
            foreach (var p in Levels.Values)
            {
              if (p.Contains(dr["Par_Ebene_B"].ToString()))
              {
                exist = true;
                break;
              }
            }
            // A database level that is unknown to the project listing is added to Levels and
            // selected, so its removed openings are displayed. m_projectLevels supplies its
            // elevation. A name missing there throws KeyNotFoundException; the outer catch then
            // empties the grid and shows the message in the info text.
            if (!exist)
            {
              double height = m_projectLevels[dr["Par_Ebene_B"].ToString()];
              if (!Levels.ContainsKey(height))
              {
                Levels.Add(height, new HashSet<string>());
              }
              Levels[height].Add(dr["Par_Ebene_B"].ToString());
              SelectedLevels.Add(dr["Par_Ebene_B"].ToString());
            }
            // For a level the project already lists, the row is shown only if the user has that
            // level selected. Levels added just above are always selected.
            if (SelectedLevels.Contains(dr["Par_Ebene_B"].ToString()))
            {
              item.ID_Number = (long)(dr["ID_Number"] ?? 0L);
              item.FamilyName = dr["FamilyName"].ToString();
              item.LevelName_B = dr["Par_Ebene_B"].ToString();
              item.Level = (double)(dr["Par_Ebene_H"] ?? 0d);
              item.ExportedUniqueId = dr["ExportedUniqueId"].ToString();
              item.ImportedUniqueId = dr["ImportedUniqueId"].ToString();
              item.LastRead = (DateTime)dr["LastRead"];
              item.LastWrite = (DateTime)dr["LastWrite"];

              item.Gewerk = dr["Par_Gewerk"].ToString();
              item.LocationPoint = dr["LocationPoint"].ToString();

              // Each size is formatted with "." and three decimals, so a converted 0.5 becomes
              // "0.500". The _Obj and Deckenhöhe columns are read after the Trassen columns and
              // Tiefe, so when filled they override those values.
              NumberFormatInfo nfi = new NumberFormatInfo();
              nfi.NumberDecimalSeparator = ".";
              nfi.NumberDecimalDigits = 3;
              // startwerte festlegen
              if (dr["Par_Trassenhöhe"] != DBNull.Value)
                item.Height = ((double)dr["Par_Trassenhöhe"]).FootToMeter().ToString("F", nfi);
              if (dr["Par_Trassenbreite"] != DBNull.Value)
                item.Width = ((double)dr["Par_Trassenbreite"]).FootToMeter().ToString("F", nfi);
              if (dr["Par_Tiefe"] != DBNull.Value)
                item.Depth = ((double)dr["Par_Tiefe"]).FootToMeter().ToString("F", nfi);
              // Falls ursprünglich aus Startwerten bereits eingetragen
              if (dr["Par_Tiefe_Obj"] != DBNull.Value)
                item.Height = ((double)dr["Par_Tiefe_Obj"]).FootToMeter().ToString("F", nfi);
              if (dr["Par_Breite_Obj"] != DBNull.Value)
                item.Width = ((double)dr["Par_Breite_Obj"]).FootToMeter().ToString("F", nfi);
              if (dr["Par_Deckenhöhe"] != DBNull.Value)
                item.Depth = ((double)dr["Par_Deckenhöhe"]).FootToMeter().ToString("F", nfi);
              DataGrid_Openings.Items.Add(item);
            }
          }

          // The list box is rebuilt from Levels, including levels added above, with every name
          // selected. Because the handler is attached, SelectedLevels then holds all names and the
          // user's earlier choice is lost.
          var sorted_keys = Levels.Keys.ToList();

          // The list must be sorted before building the view collection
          sorted_keys.Sort();
          sorted_keys.Reverse();

          // Clearing fires SelectionChanged with an empty selection, which the handler ignores.
          m_listBox_Levels.Items.Clear();
          foreach (var key in sorted_keys)
          {
            foreach (var level in Levels[key])
            {
              var index = m_listBox_Levels.Items.Add(level);
              m_listBox_Levels.SelectedItems.Add(m_listBox_Levels.Items.GetItemAt(index));
            }
          }
        }

        // first remove all sory to prevent exception
        DataGrid_Openings.Items.SortDescriptions.Clear();
        foreach (var column in DataGrid_Openings.Columns)
        {
          column.SortDirection = null;
        }
        DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription(nameof(DataItem.Level), ListSortDirection.Descending));
        DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription(OpeningMemberName.RowType.ToString(), ListSortDirection.Ascending));

        // Reports the number of rows now in the grid.
        SetInfoText(string.Format(VelvaTro.OpeningsListed, DataGrid_Openings.Items.Count));
      }
      catch (Exception ex)
      {
        // Any failure during the comparison leaves both the grid and App.OpeningsList empty. The
        // message goes to the info box, and the timestamp and stack trace to the trace output.
        DataGrid_Openings.Items.Clear();
        App.OpeningsList.Clear();
        SetInfoText(ex.Message);
        Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
        Trace.Indent();
        Trace.WriteLine(ex.StackTrace);
        Trace.Unindent();
        Trace.Flush();
      }
    }

    /// <summary>
    /// Returns a new list, so later selection changes do not alter a request that has already been
    /// built.
    /// </summary>
    public IList<DataItem> GetSelectionList()
    {
      return DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList();
    }

    private void DataGrid_Openings_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
    }

    /// <summary>
    /// Replaces SelectedLevels with the current list box selection. An empty selection leaves the
    /// previous set in place, so deselecting every level keeps the last filter.
    /// </summary>
    private void ListBox_Levels_SelectionChanged(object sender, EventArgs e)
    {
      var selector = sender as ListBox;

      if (selector.SelectedItems.Count > 0)
      {
        SelectedLevels.Clear();
        foreach (var item in selector.SelectedItems)
        {
          SelectedLevels.Add(item as string);
        }
      }
    }

    public void SetInfoText(string infoText)
    {
      TextBox_InfoText.Text = infoText;
      TextBox_InfoText.Refresh();
    }

    #endregion

    #region Remote Call ExternalEvent
    private static void EnableCommands(bool status)
    {
    }

    /// <summary>
    /// Hands the request to the handler and raises the external event, so Revit runs it when it
    /// next can. Without a handler nothing is sent, but DozeOff still runs.
    /// </summary>
    public void MakeRequest(ExchangeRequest request)
    {
      if (m_Handler != null)
      {
        // The request is stored on the handler before Raise, so it is already there when Revit
        // calls the handler.
        m_Handler.Request.MakeXRequest(request);
        m_ExEvent.Raise();
      }
      DozeOff();
    }

    private static void DozeOff()
    {
      EnableCommands(false);
    }

    public static void WakeUp()
    {
      EnableCommands(true);
    }

    #endregion
  }
}
