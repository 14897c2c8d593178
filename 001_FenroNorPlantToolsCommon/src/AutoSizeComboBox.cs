using System.Drawing;
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
	/// <summary>
	/// Represents specialized version of combobox that automatically resizes
	/// drop down according to maimum length of items.
	/// </summary>
	public class AutoSizeComboBox: ComboBox
	{
		#region Public method overrides

		/// <summary>
		/// Recalculates display names for items.
		/// </summary>
		public void RefreshItemsDisplayNames()
		{
			RefreshItems();
		}
		#endregion

		#region Protected method overrides

		/// <summary>
		/// Routines related to drop down event.
		/// </summary>
		/// <param name="e">Event parameters.</param>
		protected override void OnDropDown(System.EventArgs e)
		{
			using (Graphics g = CreateGraphics())
			{
				Font font = Font;
				// Leaves room for the scroll bar only when more items exist than fit in the
				// drop-down.
				int vertScrollBarWidth =
					(Items.Count > MaxDropDownItems) ?
					SystemInformation.VerticalScrollBarWidth : 0;

				foreach (var s in Items)
				{
					string strValue = s.ToString();
					int newWidth = (int)g.MeasureString(strValue, font).Width + vertScrollBarWidth;

					// The width only ever grows, so it keeps the widest text seen since items were
					// last changed.
					if (DropDownWidth < newWidth)
					{
						DropDownWidth = newWidth;
					}
				}
			}

			base.OnDropDown(e);
		}
		#endregion
	}
}
