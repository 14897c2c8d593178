/*
 * Shows a WPF window that lists the openings held in App.OpeningsList and lets the user reconcile
 * non-geometric parameters between the project and the external database. The constructor builds
 * four bound grid columns and then calls SyncWithDB. SyncWithDB compares each opening's database
 * values with its project values and keeps only the rows whose change class matches one of three
 * filter checkboxes. Four buttons pack the selected DataItem rows into an ExchangeRequest and pass
 * it to MakeRequest. MakeRequest stores the request on the RequestHandler and raises the
 * ExternalEvent, so the work runs later, when Revit calls the handler. ReadParameterData and
 * SetInfoText are public so other code can refill the grid and report status.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Linq;
using System.ComponentModel;
using Microsoft.Win32;
using VelvaTro_Utils;

namespace OpeningsTransfer
{
    /// <summary>
    /// Interaction logic for AdjustOpeningParameters.xaml
    /// </summary>
    public partial class AdjustOpeningParameters : Window
    {
        private UIApplication m_uiapp;

        /// <summary>
        /// An external event request.
        /// </summary>
        private ExternalEvent m_ExEvent;

        /// <summary>
        /// A handler object passes to the external event request.
        /// </summary>
        private RequestHandler m_Handler;

        /// <summary>
        /// Localize runs straight after InitializeComponent. SyncWithDB runs last and reads the
        /// three filter checkboxes, so they need a value from the XAML by then; otherwise the
        /// exception is caught inside SyncWithDB and its message appears in the info text.
        /// </summary>
        public AdjustOpeningParameters(UIApplication uiapp, ExternalEvent exEvent, RequestHandler handler)
        {
            InitializeComponent();
            Localize();

            m_uiapp = uiapp;
            m_Handler = handler;
            m_ExEvent = exEvent;
            // This replaces the title that Localize has just set, so the window shows the
            // parameter-adjustment title rather than the export one.
            Title = "RALDERIO Revit" + OpeningsTransfer.Resources.VelvaTro.RibbonTabName + " - Non-Geometrische Parameter abgleichen";
            TextBox_DbInfo.Text = OpeningsTransfer.Resources.VelvaTro.DbFilename + ": " + App.ThisApp.FileName;

            // The columns bind by property name to DataItem: ID_Number, FamilyName,
            // Basis_Bauteil_Tragend and Gewerk. None can be reordered, and the ID and checkbox
            // columns cannot be resized either.
            DataGrid_Openings.HeadersVisibility = DataGridHeadersVisibility.Column;
            DataGridTextColumn col1 = new DataGridTextColumn()
            {
                CanUserResize = false,
                CanUserReorder = false,
                Header = "ID Nr",
                Width = 40.0,
                Binding = new System.Windows.Data.Binding("ID_Number"),
            };
            DataGrid_Openings.Columns.Add(col1);

            DataGridTextColumn col2 = new DataGridTextColumn()
            {
                CanUserResize = true,
                CanUserReorder = false,
                Width = 220,
                Header = OpeningsTransfer.Resources.VelvaTro.FamilyName,
                Binding = new System.Windows.Data.Binding("FamilyName"),
            };
            DataGrid_Openings.Columns.Add(col2);

            DataGridCheckBoxColumn col3 = new DataGridCheckBoxColumn()
            {
                CanUserResize = false,
                CanUserReorder = false,
                Header = OpeningsTransfer.Resources.VelvaTro.loadBearing,
                Width = 50,
                Binding = new System.Windows.Data.Binding("Basis_Bauteil_Tragend"),
            };
            DataGrid_Openings.Columns.Add(col3);

            DataGridTextColumn col4 = new DataGridTextColumn()
            {
                CanUserResize = true,
                CanUserReorder = false,
                Width = 60,
                Header = OpeningsTransfer.Resources.VelvaTro.section,
                Binding = new System.Windows.Data.Binding("Gewerk"),
            };
            DataGrid_Openings.Columns.Add(col4);

            // The grid is filled at once from the data already held in App.OpeningsList.
            SyncWithDB();
        }

        /// <summary>
        /// Gives code outside the window access to the progress bar; Button_adjustComments_Click
        /// sets its Maximum before raising a request.
        /// </summary>
        public ProgressBar ReadProgressBar
        {
            get { return ProgressBar_adjustOpenings; }
        }

        /// <summary>
        /// These are the filter flags for SyncWithDB. Each reads IsChecked.Value, which throws if
        /// the checkbox is in the indeterminate (null) state.
        /// </summary>
        public bool NewestChangeInDB { get { return CheckBox_NewestChangeInDB.IsChecked.Value; } }

        public bool NewestChangeInProject { get { return CheckBox_NewestChangeInProject.IsChecked.Value; } }

        public bool NoChange { get { return CheckBox_NoChange.IsChecked.Value; } }

        internal void Localize()
        {
            try
            {
                // If this fails, the failure is only traced and the window stays open.
                Title = "RALDERIO Revit" + OpeningsTransfer.Resources.VelvaTro.RibbonTabName + " - Export";
            }

            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        /// <summary>
        /// Rebuilds the grid from App.OpeningsList. It classifies each opening as Unchanged,
        /// Updated or UpdatedExt and keeps only the classes whose filter checkbox is ticked. An
        /// exception is traced and its message shown in the info text; the grid can be left
        /// holding the rows added before the failure.
        /// </summary>
        public void SyncWithDB()
        {
            try
            {
                // Clearing first means each call rebuilds the grid from scratch; rows are never
                // merged with earlier results.
                DataGrid_Openings.Items.Clear();
                
                Dictionary<string, DataItem> dbDict = App.OpeningsList;

                foreach (KeyValuePair<string, DataItem> kvp in dbDict)
                {
                    // A fresh DataItem is made for display, but it shares both dictionaries with
                    // the entry in App.OpeningsList, so any change made through them also reaches
                    // that list.
                    DataItem item = new DataItem { DataDict = kvp.Value.DataDict, ParaDict = kvp.Value.ParaDict };
                    Dictionary<string, object> dbDataDict = item.DataDict; // Datenbankparameter
                    Dictionary<string, object> projectDataDict = item.ParaDict; // Projektparameter

                    // Every key this loop reads from dbDataDict must be present; a missing one
                    // throws KeyNotFoundException and ends the whole sync in the catch.
                    DateTime lastRead = (DateTime)dbDataDict["LastRead"];
                    DateTime lastWrite = (DateTime)dbDataDict["LastWrite"];

                    // Hausnummer
                    if (dbDataDict["ID_Number"] != DBNull.Value)
                    {
                        item.ID_Number = (long)dbDataDict["ID_Number"];
                    }

                    // Schlüssel Export
                    if (dbDataDict["ExportedUniqueId"] != DBNull.Value)
                    {
                        item.ExportedUniqueId = dbDataDict["ExportedUniqueId"].ToString();
                    }

                    // Schlüssel Import
                    if (dbDataDict["ImportedUniqueId"] != DBNull.Value)
                    {
                        item.ImportedUniqueId = dbDataDict["ImportedUniqueId"].ToString();
                    }

                    // Kategoriename
                    if (dbDataDict["CategoryName"] != DBNull.Value)
                    {
                        item.FamilyName = dbDataDict["FamilyName"].ToString();
                    }

                    // Familie
                    if (dbDataDict["FamilyName"] != DBNull.Value)
                    {
                        item.FamilyName = dbDataDict["FamilyName"].ToString();
                    }

                    // Typ
                    if (dbDataDict["FamilySymbolName"] != DBNull.Value)
                    {
                        item.FamilyName = dbDataDict["FamilyName"].ToString();
                    }

                    // Modified decides which class a difference gets: true gives UpdatedExt, while
                    // false or DBNull gives Updated.
                    bool modified = false;
                    if (dbDataDict["Modified"] != DBNull.Value)
                    {
                        modified = (bool)dbDataDict["Modified"];
                    }

                    // Prüfung auf Änderungen
                    item.RowType = DataRowType.Unchanged;
                    // Walks the configured non-geometric parameter names, whose values are the
                    // keys used in both dictionaries. Every difference sets the same class and
                    // nothing resets it to Unchanged, so one differing parameter is enough to mark
                    // the row.
                    foreach (KeyValuePair<string, string> kvp1 in App.DbParamNamesNonGeoDict)
                    {
                        if (dbDataDict.ContainsKey(kvp1.Value)) // wenn Wert ist, dann hinzufügen
                        {
                            // The branch is chosen by the runtime type of the database value, and
                            // the project value is cast to that same type, so a project value of
                            // another type throws InvalidCastException. A DBNull database value
                            // matches no branch and is not compared.
                            Type type = dbDataDict[kvp1.Value].GetType();

                            // This parameter is checked before the generic int case because it
                            // also drives the checkbox column. Example: database 1 and project 0
                            // with Modified true give UpdatedExt and a ticked box (the database
                            // value). With Modified false they give Updated and an unticked box
                            // (the project value). Equal values show the database value.
                            if (kvp1.Value == "Par_Basis_Bauteil_Tragend")
                            {
                                int dbValue = (int)dbDataDict[kvp1.Value];
                                int prValue = (int)projectDataDict[kvp1.Value];
                                item.Basis_Bauteil_Tragend = dbValue == 1 ? true : false;
                                if (dbValue != prValue)
                                {
                                    if (modified) {
                                        item.RowType = DataRowType.UpdatedExt;
                                        item.Basis_Bauteil_Tragend = dbValue == 1 ? true : false;
                                    }
                                    else {
                                        item.RowType = DataRowType.Updated;
                                        item.Basis_Bauteil_Tragend = prValue == 1 ? true : false;
                                    }
                                }
                            }
                            else if (type == typeof(int))
                            {
                                int dbValue = (int)dbDataDict[kvp1.Value];
                                int prValue = (int)projectDataDict[kvp1.Value];
                                if (dbValue != prValue)
                                {
                                    item.RowType = modified ? DataRowType.UpdatedExt : DataRowType.Updated;
                                }
                            }
                            else if (type == typeof(bool))
                            {
                                bool dbValue = (bool)dbDataDict[kvp1.Value];
                            }
                            else if (type == typeof(double))
                            {
                                double dbValue = (double)dbDataDict[kvp1.Value];
                                double prValue = (double)projectDataDict[kvp1.Value];
                                // Doubles are compared through Util.IsEqual rather than with ==.
                                if (!Util.IsEqual(dbValue, prValue)) item.RowType = modified ? DataRowType.UpdatedExt : DataRowType.Updated;
                            }
                            else if (type == typeof(string))
                            {
                                string dbValue = dbDataDict[kvp1.Value].ToString();
                                string prValue = projectDataDict[kvp1.Value].ToString();
                                // string.Equals is ordinal and case-sensitive, so a change only in
                                // letter case still marks the row.
                                if (!dbValue.Equals(prValue)) item.RowType = modified ? DataRowType.UpdatedExt : DataRowType.Updated;
                            }
                        }
                    }
                    // The three classes exclude each other, so each opening is added at most once,
                    // and only if the matching filter flag is set.
                    if (item.RowType == DataRowType.Updated && NewestChangeInProject)
                    {
                        // Projektversion aktueller, verwende Projektversion für Sync
                        DataGrid_Openings.Items.Add(item);
                    }
                    if (item.RowType == DataRowType.UpdatedExt && NewestChangeInDB)
                    {
                        // Externe DB aktueller verwende DB-Version für Sync
                        DataGrid_Openings.Items.Add(item);
                    }
                    if (item.RowType == DataRowType.Unchanged && NoChange)
                    {
                        // Keine änderung
                        DataGrid_Openings.Items.Add(item);
                    }
                }
                // The count covers only the rows that passed the filters, not every entry in
                // App.OpeningsList.
                SetInfoText(String.Format(OpeningsTransfer.Resources.VelvaTro.OpeningsListed, DataGrid_Openings.Items.Count));
            }
            catch (Exception ex)
            {
                SetInfoText(ex.Message);
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        /// <summary>
        /// Text für des InfoTextBox setzen
        /// </summary>
        /// <param name="infoText"></param>
        public void SetInfoText(string infoText)
        {
            TextBox_InfoText.Text = infoText;
            TextBox_InfoText.Refresh();
        }
        /// <summary>
        /// Make a request to the external event.
        /// </summary>
        /// <param name="request">Type of the external event request.</param>
        public void MakeRequest(ExchangeRequest request)
        {            
            // Without a handler nothing is queued, but DozeOff still runs. The request is stored
            // on the handler before Raise, so it is in place before Revit can call the handler.
            if (m_Handler != null)
            {
                m_Handler.Request.MakeXRequest(request);
                m_ExEvent.Raise(); // raising an ExternalEvent is handled asynchronously
            }
            this.DozeOff();
        }

        private void DozeOff()
        {
        }

        public void WakeUp()
        {
        }

        private void DataGrid_Openings_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {

        }

        private void DataGrid_Openings_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }

        private void Button_adjustComments_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ExchangeRequest request = new ExchangeRequest()
                {
                    SelListe = DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList(),
                    ReqId = RequestId.AdjustComments,
                };

                // The range is one step per selected row, matching the rows sent in SelListe, and
                // it is set before the request is raised.
                ProgressBar_adjustOpenings.Maximum = GetSelectionList().Count;

                MakeRequest(request);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        private void Button_syncWithDB_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ExchangeRequest request = new ExchangeRequest
                {
                    ReqId = RequestId.SyncWithDB,
                    boolValue = false,
                    SelListe = GetSelectionList()
                };
                MakeRequest(request);

                // These buttons are enabled as soon as Raise returns, which is before the handler
                // has carried out the sync.
                Button_refreshDb.IsEnabled = true;
                Button_selectAll.IsEnabled = true;
                Button_deselectAll.IsEnabled = true;
                Button_highliteElements.IsEnabled = true;
            }
            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        private void Button_refreshDb_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // This request has the same shape as the sync request but uses GetDataValues with
                // boolValue true.
                ExchangeRequest request = new ExchangeRequest
                {
                    ReqId = RequestId.GetDataValues,
                    boolValue = true,
                    SelListe = GetSelectionList()
                };
                MakeRequest(request);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        private void Button_selectAll_Click(object sender, RoutedEventArgs e)
        {
            DataGrid_Openings.SelectAll();
        }
        private void Button_deselectAll_Click(object sender, RoutedEventArgs e)
        {
            DataGrid_Openings.UnselectAll();
        }

        private void Button_highlightElements_Click(object sender, EventArgs e)
        {
            try
            {
                // FieldIdx picks the highlight variant: ExportIdx gives HighlightExtDb, and any
                // other index gives HighlightRvtDb.
                ExchangeRequest request = new ExchangeRequest()
                {
                    ReqId = App.FieldIdx == TransferIndex.ExportIdx ? RequestId.HighlightExtDb : RequestId.HighlightRvtDb,
                    SelListe = GetSelectionList()
                };
                // An empty selection raises nothing and shows a message box instead.
                if (request.SelListe.Any())
                {
                    MakeRequest(request);
                }
                else
                {
                    System.Windows.MessageBox.Show(OpeningsTransfer.Resources.VelvaTro.selectElementInList, OpeningsTransfer.Resources.VelvaTro.noElementSelected);
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        private void Button_exit_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Liste der im DataGrid ausgewählten Elemente
        /// </summary>
        /// <returns></returns>
        public IList<DataItem> GetSelectionList()
        {
            // Returns a new list on each call, so later grid changes do not alter a request's
            // SelListe. The cast throws if a selected row is not a DataItem.
            return DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList();
        }

        /// <summary>
        /// Ausgaben von Informationen
        /// </summary>
        /// <param name="openingsList"></param>
        public void ReadParameterData(List<DataItem> openingsList)
        {
            // Replaces all rows with openingsList in its given order. The header sort arrows are
            // then cleared, because the new sort is not driven by a column. Rows are ordered by
            // Level descending, and rows with equal Level by RowType in enum order.
            DataGrid_Openings.Items.Clear();
            foreach (DataItem openingPara in openingsList)
            {
                DataGrid_Openings.Items.Add(openingPara);
            }
            DataGrid_Openings.Items.SortDescriptions.Clear();
            foreach (DataGridColumn col in DataGrid_Openings.Columns)
            {
                col.SortDirection = null;
            }
            DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("Level", ListSortDirection.Descending));
            DataGrid_Openings.Items.SortDescriptions.Add(new SortDescription("RowType", ListSortDirection.Ascending));
        }
    }
}
