/*
 * A Revit-side window that lists openings whose stored database values disagree with the model's
 * non-geometric parameters, and sends selected rows back as a request. The constructor builds four
 * grid columns and calls SyncWithDB. SyncWithDB walks App.OpeningsList and compares each parameter
 * named in App.DbParamNamesNonGeoDict between the database row dictionary and the model
 * dictionary, adding only rows with a difference. Button_adjustComments_Click packs the selected
 * rows into an ExchangeRequest. MakeRequest hands that request to the shared RequestHandler and
 * raises the external event, so Revit runs the work later in its own API context.
 */
#region Namespaces
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Data;
using System.Diagnostics;
using Autodesk.Revit.UI;
using System.Windows.Media.Animation;
using System.Linq;
#endregion

namespace LanvaRen
{
    /// <summary>
    /// Interaktionslogik für AdjustOpeningParameters.xaml
    /// </summary>
    public partial class AdjustOpeningParameters : Window
    {
        /// <summary>
        /// Stored by the constructor. MakeRequest uses the handler and the external event as a
        /// pair: the handler holds the request, and the event asks Revit to run it.
        /// </summary>
        UIApplication m_uiapp;
        RequestHandler m_Handler;
        ExternalEvent m_ExEvent;

        public AdjustOpeningParameters(UIApplication uiapp, ExternalEvent exEvent, RequestHandler handler)
        {
            InitializeComponent();
            // Localize sets a title that the assignment below replaces, so the window ends up with
            // the parameter-matching title.
            Localize();
            m_uiapp = uiapp;
            m_Handler = handler;
            m_ExEvent = exEvent;
            this.Title = "RALDERIO Revit" + LanvaRen.Resources.VelvaTro.RibbonTabName + " - Non-Geometrische Parameter abgleichen";
            TextBox_DbInfo.Text = LanvaRen.Resources.VelvaTro.DbFilename + ": " + App.ThisApp.FileName;
            // Only column headers are shown. Each column binds to a DataItem property by name, so
            // renaming that property leaves the column empty without an exception.
            DataGrid_Openings.HeadersVisibility = DataGridHeadersVisibility.Column;

            // ID Number
            DataGridTextColumn newColumn = new DataGridTextColumn()
            {
                CanUserResize = false,
                CanUserReorder = false,
                Header = "ID Nr",
                Width = new DataGridLength(40),
                Binding = new Binding("ID_Number")
            };
            DataGrid_Openings.Columns.Add(newColumn);

            // Name
            newColumn = new DataGridTextColumn()
            {
                CanUserResize = true,
                CanUserReorder = false,
                Width = new DataGridLength(220),
                Header = LanvaRen.Resources.VelvaTro.FamilyName,
                Binding = new Binding("FamilyName")
            };
            DataGrid_Openings.Columns.Add(newColumn);

            // Loadbearing
            DataGridCheckBoxColumn newColumnTragend = new DataGridCheckBoxColumn()
            {
                CanUserResize = false,
                CanUserReorder = false,
                Header = LanvaRen.Resources.VelvaTro.loadBearing,
                Width = new DataGridLength(50),
                Binding = new Binding("Basis_Bauteil_Tragend")
            };
            // The checkbox binds to the bool that SyncWithDB derives from the integer database
            // value, where 1 means true.
            DataGrid_Openings.Columns.Add(newColumnTragend);

            // Section 
            newColumn = new DataGridTextColumn()
            {
                CanUserResize = true,
                CanUserReorder = false,
                Width = new DataGridLength(60),
                Header = LanvaRen.Resources.VelvaTro.section,
                Binding = new Binding("Gewerk")
            };
            DataGrid_Openings.Columns.Add(newColumn);

            // Rows are filled during construction, so the window opens with the current
            // differences already listed.
            SyncWithDB();
        }

        public ProgressBar ReadProgressBar
        {
            get { return this.ProgressBar_readOpenings; }
        }

        /// <summary>
        /// IsChecked is nullable and is read through Value, so the box must hold true or false when
        /// this runs; DbItemNotInProject below has the same rule.
        /// </summary>
        public bool ElementModifiedExtern
        {
            get { return CheckBox_ModifiedExtern.IsChecked.Value; }
        }

        public bool DbItemNotInProject
        {
            get { return CheckBox_notInProject.IsChecked.Value; }
        }

        /// <summary>
        /// A failure here is only traced, so the window still opens.
        /// </summary>
        internal void Localize()
        {
            try
            {
                this.Title = "RALDERIO Revit" + LanvaRen.Resources.VelvaTro.RibbonTabName + " - Export";
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        /// <summary>
        /// Rebuilds the grid from scratch on each call. For each item it copies the key columns
        /// that are not DBNull, then checks every listed parameter column, choosing the comparison
        /// by the runtime type of the database value. A differing value is classed by comparing
        /// LastWrite with LastRead: written before it was read gives Removed, otherwise New. For
        /// example, LastWrite 10:00 and LastRead 11:00 mark the row Removed and keep the database
        /// value.
        /// </summary>
        public void SyncWithDB()
        {
            try
            {
                // Clear the DataGrid and add items
                this.DataGrid_Openings.Items.Clear();

                Dictionary<string, DataItem> resultItems = App.OpeningsList;

                foreach (KeyValuePair<string, DataItem> s in resultItems)
                {
                    DataItem dataItemPasted = new DataItem();
                    // rowAttributes is the very dictionary held by the item in App.OpeningsList,
                    // so writing the model value into it below also changes that shared item.
                    Dictionary<string, object> rowAttributes = s.Value.DataDict;
                    Dictionary<string, object> paraAttributes = s.Value.ParaDict;
                    // Both time stamps are unboxed directly, so every row dictionary must hold
                    // DateTime values under LastRead and LastWrite. A missing key or DBNull throws
                    // and ends the whole pass in the catch below.
                    DateTime last_read = (DateTime)rowAttributes["LastRead"];
                    DateTime last_write = (DateTime)rowAttributes["LastWrite"];
                    if (rowAttributes["ID_Number"] != System.DBNull.Value) dataItemPasted.ID_Number = (System.Int64)rowAttributes["ID_Number"];
                    if (rowAttributes["ExportedUniqueId"] != System.DBNull.Value) dataItemPasted.ExportedUniqueId = rowAttributes["ExportedUniqueId"].ToString();
                    if (rowAttributes["ImportedUniqueId"] != System.DBNull.Value) dataItemPasted.ImportedUniqueId = rowAttributes["ImportedUniqueId"].ToString();
                    if (rowAttributes["CategoryName"] != System.DBNull.Value) dataItemPasted.CategoryName = rowAttributes["CategoryName"].ToString();
                    if (rowAttributes["FamilyName"] != System.DBNull.Value) dataItemPasted.FamilyName = rowAttributes["FamilyName"].ToString();
                    if (rowAttributes["FamilySymbolName"] != System.DBNull.Value) dataItemPasted.FamilySymbolName = rowAttributes["FamilySymbolName"].ToString();

                    // Each Value is a column key looked up in both dictionaries; a key missing
                    // from either throws KeyNotFoundException and stops the pass.
                    foreach (KeyValuePair<string, string> paraKeyValue in App.DbParamNamesNonGeoDict)
                    {
                        // GetType on a DBNull column yields DBNull, which matches none of the type
                        // branches, so such a parameter is skipped.
                        Type rtx = rowAttributes[paraKeyValue.Value].GetType();

                        // Boolean for Tragwerk
                        if (paraKeyValue.Value == "Par_Basis_Bauteil_Tragend")
                        {
                            // Worked case: dbValue 1 and prValue 0, with LastWrite after LastRead,
                            // mark the row New, show the box unchecked and store 0 in the row
                            // dictionary.
                            var dbValue = (int)rowAttributes[paraKeyValue.Value];
                            var prValue = (int)paraAttributes[paraKeyValue.Value];
                            dataItemPasted.Basis_Bauteil_Tragend = (dbValue == 1 ? true : false);
                            // Only a differing value marks the row. An entry written before it was
                            // last read takes its value from the database; otherwise the model
                            // value is copied into the row dictionary.
                            if (dbValue == prValue) continue;
                            if (last_write < last_read)
                            {
                                dataItemPasted.RowType = DataRowType.Removed;
                                dataItemPasted.Basis_Bauteil_Tragend = (dbValue == 1 ? true : false); // take value from DB
                            }
                            else
                            {
                                dataItemPasted.RowType = DataRowType.New;
                                dataItemPasted.Basis_Bauteil_Tragend = (prValue == 1 ? true : false); // make shure that the right DB value ist written
                                rowAttributes[paraKeyValue.Value] = prValue;
                            }
                        }
                        else if (rtx == typeof(Int32))
                        {
                            // Integers compare exactly. On the Removed path the row dictionary
                            // keeps its database value; on the New path it takes the model value.
                            var dbValue = (int)rowAttributes[paraKeyValue.Value];
                            var prValue = (int)paraAttributes[paraKeyValue.Value];
                            if (dbValue == prValue) continue;
                            if (last_write < last_read)
                            {
                                dataItemPasted.RowType = DataRowType.Removed;
                            }
                            else
                            {
                                dataItemPasted.RowType = DataRowType.New;
                                rowAttributes[paraKeyValue.Value] = prValue;
                            }
                        }
                        else if (rtx == typeof(bool))
                        {
                            var dbValue = (bool)rowAttributes[paraKeyValue.Value];
                        }
                        else if (rtx == typeof(double))
                        {
                            var dbValue = (double)rowAttributes[paraKeyValue.Value];
                            var prValue = (double)paraAttributes[paraKeyValue.Value];
                            // Doubles go through Util.IsEqual instead of ==, so values it counts
                            // as equal do not list the row.
                            if (VelvaTro_Utils.Util.IsEqual(dbValue, prValue)) continue;
                            if (last_write < last_read)
                            {
                                dataItemPasted.RowType = DataRowType.Removed;
                            }
                            else
                            {
                                dataItemPasted.RowType = DataRowType.New;
                                rowAttributes[paraKeyValue.Value] = prValue;
                            }
                        }
                        else if (rtx == typeof(string))
                        {
                            var dbValue = rowAttributes[paraKeyValue.Value].ToString();
                            var prValue = paraAttributes[paraKeyValue.Value].ToString();
                            // String.Equals compares ordinally and case-sensitively, so values
                            // that differ only in letter case count as different.
                            if (dbValue.Equals(prValue)) continue;
                            if (last_write < last_read)
                            {
                                dataItemPasted.RowType = DataRowType.Removed;
                            }
                            else
                            {
                                dataItemPasted.RowType = DataRowType.New;
                                rowAttributes[paraKeyValue.Value] = prValue;
                            }
                        }
                    }
                    // Each differing parameter overwrites RowType, so the last differing
                    // parameter decides whether the row is listed as Removed or New.
                    if (dataItemPasted.RowType == DataRowType.Removed || dataItemPasted.RowType == DataRowType.New)
                    {
                        // update dictionary: only the rows where DB-changes are recognized
                        dataItemPasted.DataDict = rowAttributes;
                        // The grid holds these new DataItem objects, not the ones in
                        // App.OpeningsList; requests later read them back through SelectedItems.
                        this.DataGrid_Openings.Items.Add(dataItemPasted);
                    }
                }
                // The count reported is the number of differing rows, not the number of openings
                // read.
                this.SetInfoText(string.Format(LanvaRen.Resources.VelvaTro.OpeningsListed, this.DataGrid_Openings.Items.Count));
            }
            catch (Exception ex)
            {
                // Rows added before the failure stay in the grid, and the error message replaces
                // the count in the info box.
                this.SetInfoText(ex.Message);
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        public void SetInfoText(string infoText)
        {
            this.TextBox_InfoText.Text = infoText;
            TextBox_InfoText.Refresh();
        }

        /// <summary>
        /// With no handler, nothing is queued and no event is raised; DozeOff runs in both cases.
        /// </summary>
        public void MakeRequest(ExchangeRequest request)
        {
            if (m_Handler != null)
            {
                // The request is stored on the handler before Raise, because Raise only signals
                // Revit to call the handler when it next can.
                m_Handler.Request.MakeXRequest(request);
                m_ExEvent.Raise();
            }
            DozeOff();
        }

        private void DozeOff()
        {
        }

        public void WakeUp()
        {
        }

        #region Callbacks

        private void Button_exit_Click(object sender, RoutedEventArgs e)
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
                ExchangeRequest exchReq = new ExchangeRequest();
                // Every grid item is a DataItem added by SyncWithDB, so the cast holds; selecting
                // nothing sends an empty list.
                exchReq.SelListe = DataGrid_Openings.SelectedItems.Cast<DataItem>().ToList();
                exchReq.ReqId = RequestId.AdjustComments;

                MakeRequest(exchReq);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        private void Button_syncWithDB_Click(object sender, RoutedEventArgs e)
        {
        }

        private void Button_refreshDb_Click(object sender, RoutedEventArgs e)
        {
        }

        private void Button_refreshDataGrid_Click(object sender, RoutedEventArgs e)
        {
        }

        private void Button_highliteElements_Click(object sender, RoutedEventArgs e)
        {
        }

        private void Button_deselectAll_Click(object sender, RoutedEventArgs e)
        {
        }
        #endregion
    }
}
