using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Referenced_Element_Planer.ExtendedControls
{

    /// <summary>
    /// A vertical, scrollable list of ListCheckBox items that raises one SelectionChanged event for
    /// any change of check state.
    /// </summary>
    public class ListCheckBoxPanel : FlowLayoutPanel
    {

        #region Events (1) 

        // Sets up a SelectionChanged event.
        public event EventHandler SelectionChanged;

        #endregion Events 

        #region Constructors (1) 

        // Constructor 1, which does not assign an object.
        public ListCheckBoxPanel()
            : base()
        {

            InitializeComponent();

            // Assign some necessary attributes.
            AutoScroll = true;
            // Top-down flow without wrapping gives a single column, so AutoScroll adds a vertical
            // scroll bar once the items overflow.
            FlowDirection = FlowDirection.TopDown;
            WrapContents = false;
        }

        #endregion Constructors 

        #region Properties (2) 

        // List the items inside the list check box panel up to this point.
        public List<ListCheckBox> Items
        {
            // Builds a new list on every call. It holds only ListCheckBox children, in display
            // order, and changing the list does not change the panel.
            get
            {

                // Prepares a list that will be filled with our custom control and returned to caller.
                List<ListCheckBox> items = new List<ListCheckBox>();

                // For all control inside the control called...
                foreach (Control control in Controls)
                {

                    // If it is of the custom type of our own.
                    if (control is ListCheckBox)
                    {

                        // Add it to the list.
                        items.Add(control as ListCheckBox);

                    }

                }

                // Return the list.
                return (items);

            }

        }

        // List the selected items inside the list check box panel up to this point.
        public List<Object> SelectedItems
        {
            // Returns the linked objects of checked boxes in display order. Checked boxes whose
            // object is null are left out, so the count can be lower than the number of ticks.
            get
            {

                // Prepares a list that will be filled with the selected objects inside the panel.
                List<Object> selectedItems = new List<Object>();

                // For all control inside the control called...
                foreach (Control control in Controls)
                {

                    // If it is of the custom type of our own...
                    if (control is ListCheckBox)
                    {

                        // And if it is checked...
                        if ((control as ListCheckBox).Checked == true)
                        {

                            // And if the linked object is not null.
                            if ((control as ListCheckBox).Object != null)
                            {

                                // Add it to the list.
                                selectedItems.Add((control as ListCheckBox).Object);

                            }

                        }

                    }

                }

                // Return the list.
                return (selectedItems);

            }

        }

        #region Properties Designer Dirty (1)

        #endregion Properties Designer Dirty

        #endregion Properties 

        #region Public Methods (3) 

        // Add a ListCheckBox item to the panel.
        public void AddItem(ListCheckBox listCheckBox)
        {

            // Add the item to our flow layout panel.
            Controls.Add(listCheckBox);

            // Set the width of the check box to fit into the control.
            listCheckBox.Width = Width - 23;
            // The width leaves 23 pixels free for the vertical scroll bar, and the fixed height
            // matches the zero-margin row layout.
            listCheckBox.Height = 17;
            listCheckBox.Anchor = AnchorStyles.None;

            // Subscribe to the checked changed event of newly added check boxes.
            listCheckBox.CheckedChanged += ListCheckBox_CheckedChanged;

        }

        // A method to clear the panel.
        public void ClearAllControls()
        {
            // Handlers are detached before the boxes are removed, so this panel no longer reacts
            // to them if they are used elsewhere.
            foreach (Control ct in Controls)
            {
                if (ct is ListCheckBox)
                {
                    (ct as ListCheckBox).CheckedChanged -= ListCheckBox_CheckedChanged;
                }
            }
            // Clearing raises no CheckedChanged, so the handler is called by hand afterwards to
            // tell listeners that the selection is now empty.
            Controls.Clear();

            // Make a manual selection changed because the event handler is now obsolete.
            ListCheckBox_CheckedChanged(this, null);
        }

        public void ClearSelection()
        {

            // Each box that actually goes from checked to unchecked raises CheckedChanged, so
            // listeners get one SelectionChanged event per such box, not one in total.
            foreach(ListCheckBox listCheckBox in Controls)
            {
                listCheckBox.Checked = false;
            }
        }
        protected override void OnPaint(PaintEventArgs pe)
        {
            base.OnPaint(pe);
        }

        #endregion Public Methods 

        #region Private Methods (1) 

        // React when the selection was changed within the list panel.
        private void ListCheckBox_CheckedChanged(object sender, EventArgs e)
        {

            // Activate the SelectionChanged event.
            SelectionChanged?.Invoke(this, null);

        }

        #endregion Private Methods

        #region Code from Designer (1) 
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Only the designer container is disposed here. The child check boxes are handled by the
        /// base class.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();

        }
        #endregion
    }
}
