/*
 * Hosts a short-format DateTimePicker as the DataGridView editor for calendar cells. The grid
 * assigns the row and grid properties, reads the value back as a short date string and styles the
 * control from the cell style. Changing the value flags the grid's current cell as dirty.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
	class CalendarEditingControl : DateTimePicker, IDataGridViewEditingControl
	{
		bool valueChanged;

		public CalendarEditingControl() : base()
		{
			// Set the format so the user can edit the date and time.
			Format = DateTimePickerFormat.Short;
		}

		#region IDataGridViewEditingControl members
		#region Properties

		public object EditingControlFormattedValue
		{
			get
			{
				// Uses the current culture's short date. The setter parses strings with
				// DateTime.Parse in the current culture and ignores other types.
				return Value.ToShortDateString();
			}
			set
			{
				if (value is String)
				{
					Value = DateTime.Parse((String)value);
				}
			}
		}

		public int EditingControlRowIndex { get; set; }

		public DataGridView EditingControlDataGridView { get; set; }

		public bool EditingControlValueChanged
		{
			get
			{
				return valueChanged;
			}
			set
			{
				valueChanged = value;
			}
		}

		public Cursor EditingPanelCursor
		{
			get
			{
				return base.Cursor;
			}
		}
		#endregion

		#region Methods
		public object GetEditingControlFormattedValue(DataGridViewDataErrorContexts context)
		{
			return EditingControlFormattedValue;
		}

		public void ApplyCellStyleToEditingControl(DataGridViewCellStyle dataGridViewCellStyle)
		{
			Font = dataGridViewCellStyle.Font;
			CalendarForeColor = dataGridViewCellStyle.ForeColor;
			CalendarMonthBackground = dataGridViewCellStyle.BackColor;
		}

		/// <summary>
		/// Arrow, Home, End and page keys stay with the picker to move within the date; other keys
		/// go to the grid whenever it wants them.
		/// </summary>
		public bool EditingControlWantsInputKey(Keys key, bool dataGridViewWantsInputKey)
		{
			switch (key & Keys.KeyCode)
			{
				case Keys.Left:
				case Keys.Up:
				case Keys.Down:
				case Keys.Right:
				case Keys.Home:
				case Keys.End:
				case Keys.PageDown:
				case Keys.PageUp:
					return true;
				default:
					return !dataGridViewWantsInputKey;
			}
		}

		public void PrepareEditingControlForEdit(bool selectAll)
		{
			// No preparation needs to be done.
		}

		public bool RepositionEditingControlOnValueChange
		{
			get
			{
				return false;
			}
		}
		#endregion

		#region EventHandlers
		protected override void OnValueChanged(EventArgs eventargs)
		{
			// Notify the DataGridView that the contents of the cell have changed.
			valueChanged = true;
			// Flags the grid's current cell dirty so the edit gets committed; this relies on the
			// grid having assigned EditingControlDataGridView.
			EditingControlDataGridView.NotifyCurrentCellDirty(true);
			base.OnValueChanged(eventargs);
		}
		#endregion
		#endregion
	}
}
