/*
 * Grid that can hide each column whose cells all hold null or empty text. Visibility is recomputed
 * whenever the hide flag is set or the data source changes, so a maintainer changing either path
 * must keep that call.
 */
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
   /// <summary>
   /// The Plant DataGridView class that can hide empty columns. 
   /// </summary>
   public class DataGridViewEx : DataGridView
   {
      bool m_hideEmptyColumns;

      #region Public properties

      /// <summary>
      /// Hide empty columns
      /// </summary>
      public bool HideEmptyColumns
      {
         get { return m_hideEmptyColumns; }
         set 
         {
            m_hideEmptyColumns = value;
            UpdateVisibleColumns();
         }
      }

      #endregion

      #region Protected methods

      /// <summary>
      /// Override the DataSourceChanged event
      /// </summary>
      protected override void OnDataSourceChanged(System.EventArgs e)
      {
         base.OnDataSourceChanged(e);
         UpdateVisibleColumns();
      }      

      #endregion

      #region Private methods

      private void UpdateVisibleColumns() 
      {
         // With no rows, columns keep their current visibility; otherwise every column would count
         // as empty and be hidden.
         if (Rows.Count == 0)
         {
            return;
         }

         foreach (DataGridViewColumn col in Columns)
         {
            // Flag off shows every column; flag on keeps a column only if at least one cell has
            // non-empty text.
            col.Visible = !m_hideEmptyColumns || !IsColumnEmpty(col.Name);
         }
      }

      private bool IsColumnEmpty(string colName)
      {
         foreach(DataGridViewRow row in Rows)
         {
            // Cells are looked up by column Name, so each column needs a distinct name.
            object val = row.Cells[colName].Value;
            if (val != null && !string.IsNullOrEmpty(val.ToString()))
            {
               return false;
            }
         }

         return true;
      }

      #endregion

   }
}
