/*
 * Extends the WinForms ListView so single items can show no checkbox, by sending LVITEM structures
 * to the native list-view control. HideCheckBox clears an item's state-image bits, and
 * GetCheckBoxState reads them back. The click handler uses that reading to record, as
 * SelectedItem, the item whose checkbox area was left-clicked; a later ItemChecked event clears
 * it.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace FenroNor.PlantToolsCommon
{
    public class SeparateCheckboxListView : ListView
    {
        #region Declares

        /// <summary>
        /// LVIF_STATE marks state and stateMask as valid; LVIS_STATEIMAGEMASK selects bits 12 to
        /// 15, which hold the state-image index that draws the checkbox.
        /// </summary>
        private const Int32 LVIF_STATE = 0x0008;
        private const Int32 LVIS_STATEIMAGEMASK = 0xF000;
        private const int LVM_FIRST = 0x1000;
        private const int LVM_GETITEM = LVM_FIRST + 75;
        private const int LVM_SETITEM = LVM_FIRST + 76;

        /// <summary>
        /// Mirrors the native LVITEM layout up to lParam; field order must match because the struct
        /// goes to the control by reference.
        /// </summary>
        [StructLayout(
           LayoutKind.Sequential,
           Pack = 8,
           CharSet = CharSet.Auto)]
        struct LVITEM
        {
            public int mask;
            public int iItem;
            public int iSubItem;
            public int state;
            public int stateMask;
            [MarshalAs(UnmanagedType.LPTStr)]
            public string lpszText;
            public int cchTextMax;
            public int iImage;
            public IntPtr lParam;
        }

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        private static extern IntPtr SendMessage(
            IntPtr hWnd, Int32 Msg, IntPtr wParam, ref LVITEM lParam);

        private ImageList m_ilStateImages;
        private bool m_bCheckBoxesVisible = false;
        private ListViewItem m_selectedItem = null;

        #endregion

        #region Constructor

        public SeparateCheckboxListView()
        {
            
        }

        #endregion
        
        #region Delegates

        public delegate void AfterCheck_dg(TreeNode node);

        public delegate Boolean IsListMember_dg(ListViewItem item);
        
        #endregion

        #region Properties

        [Category("Appearance"), Description("Sets tree view to display checkboxes or not."), DefaultValue(false)]
        public new bool CheckBoxes
        {
            get { return this.m_bCheckBoxesVisible; }
            set
            {
                this.m_bCheckBoxesVisible = value;
                base.CheckBoxes = this.m_bCheckBoxesVisible;
                base.StateImageList = this.m_bCheckBoxesVisible ? this.m_ilStateImages : null;
            }
        }

        [Browsable(false)]
        public new ImageList StateImageList
        {
            get { return base.StateImageList; }
            set { base.StateImageList = value; }
        }

        public ListViewItem SelectedItem
        {
            get { return m_selectedItem; }
        }
        #endregion

        #region Methods

        /// <summary>
        /// State-image index 0 removes the checkbox for this item only; the item must belong to
        /// this list, since its Index selects the native row.
        /// </summary>
        public void HideCheckBox(ListViewItem item)
        {
            LVITEM lvItem = new LVITEM();
            lvItem.iItem = item.Index;
            lvItem.mask = LVIF_STATE;
            lvItem.stateMask = LVIS_STATEIMAGEMASK;
            lvItem.state = 0;
            SendMessage(this.Handle, LVM_SETITEM, IntPtr.Zero, ref lvItem);
        }

        /// <summary>
        /// Returns masked bits, not a bool: with the standard images, unchecked reads 0x1000,
        /// checked 0x2000 and hidden 0.
        /// </summary>
        public int GetCheckBoxState(ListViewItem item)
        {
            LVITEM lvItem = new LVITEM();
            lvItem.iItem = item.Index;
            lvItem.iSubItem = 0;
            lvItem.mask = LVIF_STATE;
            lvItem.stateMask = LVIS_STATEIMAGEMASK;
            SendMessage(this.Handle, LVM_GETITEM, IntPtr.Zero, ref lvItem);

            return lvItem.state;
        }

        #endregion

        protected override void OnItemCheck(ItemCheckEventArgs e)
        {
            base.OnItemCheck(e);
        }

        protected override void OnItemChecked(ItemCheckedEventArgs e)
        {
            base.OnItemChecked(e);
            m_selectedItem = null;
        }

        /// <summary>
        /// Every click resets SelectedItem. A left click sets it again only on an item with a
        /// visible checkbox, within 16 pixels of its left edge; with Bounds.Left 0, X 10 records
        /// the item and X 40 does not.
        /// </summary>
        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            m_selectedItem = null;
            var thisItem = this.GetItemAt(e.X, e.Y);
            if (thisItem == null)
            {
                return;
            }

            if (GetCheckBoxState(thisItem) == 0)
            {
                return;
            }

            if (e.X > (thisItem.Bounds.Left + 16) || e.X < thisItem.Bounds.Left)
            {
                if (e.Button != MouseButtons.None)
                {
                    return;
                }
            }

            if (e.Button == MouseButtons.Left)
            {
                m_selectedItem = thisItem;
            }
        }
    }
}
