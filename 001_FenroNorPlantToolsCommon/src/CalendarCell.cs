using System;
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
	/// <summary>
	/// Text cell that holds a DateTime value and is edited through CalendarEditingControl.
	/// </summary>
	public class CalendarCell : DataGridViewTextBoxCell
	{
		public CalendarCell()
			: base()
		{
			// Use the short date format.
			this.Style.Format = "d";
		}

		public override void InitializeEditingControl(int rowIndex, object initialFormattedValue, DataGridViewCellStyle dataGridViewCellStyle)
		{
			base.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle);
			// The cast yields null when the grid's current editing control is some other type, and
			// the value is then left alone.
			CalendarEditingControl ctl = DataGridView.EditingControl as CalendarEditingControl;
			// Set the value of the editing control to the current cell value.
			if (ctl != null && Value != null && !Value.Equals(DBNull.Value))
			{
				// DBNull and null are skipped above, so a new or empty cell keeps the picker's own
				// current value.
				ctl.Value = (DateTime)Value;
			}
		}

		public override System.Type EditType
		{
			get
			{
				// Return the type of the editing contol that CalendarCell uses.
				return typeof(CalendarEditingControl);
			}
		}

		public override System.Type ValueType
		{
			get
			{
				// Return the type of the value that CalendarCell contains.
				return typeof(System.DateTime);
			}
		}

		/// <summary>
		/// Rows added through the grid's new-row line start with the current date and time.
		/// </summary>
		public override object DefaultNewRowValue
		{
			get
			{
				// Use the current date and time as the default value.
				return System.DateTime.Now;
			}
		}
	}
}
