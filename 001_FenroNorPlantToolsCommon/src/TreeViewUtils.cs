using System.Collections.Generic;
using System.Windows.Forms;


namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// TreeView checkbox helpers.
    /// </summary>
    public static class TreeViewUtils
    {
        /// <summary>
        /// Change the visibility of the checkboxes on the TreeView. 
        /// Since this const. modifies the handler of the control it has to be performed
        /// on the thread controlling the TreeView.
        /// </summary>
        public static void SetTreeViewCheckBoxes(System.Windows.Forms.TreeView treeView, bool showCheckBoxes)
        {
            // If teh checkboxes are as required, don't execute
            if (treeView.CheckBoxes == showCheckBoxes)
            {
                return;
            }

            // Nodes are detached and re-added because the native control does not redraw existing
            // items correctly when CheckBoxes changes in place.
            if (treeView.Nodes.Count > 0)
            {
                List<TreeNode> selectedNodes = new List<TreeNode>();
                foreach (TreeNode node in treeView.Nodes)
                {
                    selectedNodes.Add(node);
                }

                // Prefer having firstnode visible when switching back to "Results as list" mode then when switching to "Result as packages" this is fixed after refresh.
                TreeNode oldTopNode = treeView.TopNode;
                // BeginUpdate/EndUpdate stop the tree from drawing while it is emptied and
                // refilled; EndUpdate runs even if re-adding a node throws.
                try
                {
                    treeView.BeginUpdate();
                    treeView.Nodes.Clear();
                    treeView.CheckBoxes = showCheckBoxes;

                    foreach (TreeNode node in selectedNodes)
                    {
                        treeView.Nodes.Add(node);
                    }
                }
                finally
                {
                    treeView.EndUpdate();
                }

                // Restore oldtopnode
                if (oldTopNode != null)
                {
                    // Re-adding nodes resets scrolling, so the previous top node is scrolled back
                    // into view.
                    treeView.TopNode = oldTopNode;
                }
            }
        }
    }
}
