using System;
using System.Drawing;
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
	/// <summary>
	/// Represents specialization of TreeView that uses owner draw mode for tree nodes.
	/// </summary>
	public class CustomDrawTreeView: TreeView
	{
		#region Constructors

		/// <summary>
		/// Default constructor.
		/// </summary>
		public CustomDrawTreeView()
		{
			// Only the text is drawn here; lines, check boxes and icons stay with the system.
			DrawMode = TreeViewDrawMode.OwnerDrawText;
			DrawNode += CustomDrawTreeView_DrawNode;
		}
		#endregion

		#region Public methodes

		/// <summary>
		/// Recursively set an specified check state to all nodes of tree view.
		/// Can be used to show all nodes with flag <paramref name="checkState"/> is set to true.
		/// </summary>
		/// <param name="checkState">Whether all checkbox elements need to be checked or unchecked.</param>
		public void SetAllNodesCheckState(bool checkState)
		{
			foreach (TreeNode parentNode in Nodes)
			{
				SetNodesCheckState(parentNode, checkState);
			}
		}

		/// <summary>
		/// Recursively set an specified check state all node's childs of tree view.
		/// Can be used to show node's childs with flag <paramref name="checkState"/> is set to true.
		/// </summary>
		public void SetNodeCheckState(TreeNode node, bool checkState, bool upwardCheckStatePropagation)
		{
			if (node.TreeView != this)
			{
				throw new
					ArgumentException("Tree node not belonging to tree view");
			}

			// Only this node changes; its children are left as they are.
			node.Checked = checkState;

			if (upwardCheckStatePropagation)
			{
				UpdateParentNodeCheckState(node);
			}
		}
		#endregion
		#region Private methods

		/// <summary>
		/// Recursively set an specified check state to all children of give parent node.
		/// </summary>
		/// <param name="parentNode">The parent node whose children need to be updated.</param>
		/// <param name="checkState">Whether all checkbox elements need to be checked or unchecked.</param>
		private static void SetNodesCheckState(TreeNode parentNode, bool checkState)
		{
			// Setting Checked on a node raises the tree's check events for each node in turn.
			parentNode.Checked = checkState;
			foreach (TreeNode tn in parentNode.Nodes)
			{
				tn.Checked = checkState;
				SetNodesCheckState(tn, checkState);
			}
		}

		/// <summary>
		/// Recursively updates the check state of the parent node.
		/// </summary>
		/// <param name="node">The node whose parent check state need to be updated.</param>
		private static void UpdateParentNodeCheckState(TreeNode node)
		{
			if (node.Parent != null)
			{
				// checks if all nodes are checked or unchecked
				bool checkStateChange = true;
				foreach (TreeNode tn in node.Parent.Nodes)
				{
					// Compares against the changed node, so the parent follows only when every
					// sibling agrees; a mixed set leaves the parent as it was.
					if (tn.Checked != node.Checked)
					{
						checkStateChange = false;
						break;
					}
				}
				if (checkStateChange)
				{
					node.Parent.Checked = node.Checked;
					// Goes up one level at a time, stopping at the first parent whose children
					// disagree.
					UpdateParentNodeCheckState(node.Parent);
				}
			}
		}

		/// <summary>
		/// Routines for custom drawing.
		/// </summary>
		/// <param name="sender">EventHandler sender.</param>
		/// <param name="e">DrawTreeNodeEventArgs.</param>
		private void CustomDrawTreeView_DrawNode(object sender, DrawTreeNodeEventArgs e)
		{
			// hide tree nodes which are hidden
			if (!e.Node.IsVisible)
			{
				return;
			}

			// we have to draw node fully manually
			Font font = e.Node.NodeFont ?? Font;
			Color textColor = Color.Black;

			// Draw the background.
			using (SolidBrush backgroundBrush = new SolidBrush(Color.White))
			{
				// The fill starts one pixel in, keeping the focus line area at the left edge
				// unpainted.
				e.Graphics.FillRectangle(backgroundBrush,
					new Rectangle(e.Bounds.X + 1, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height));
			}

			// Draw the text.
			using (SolidBrush foreBrush = new SolidBrush(textColor))
			{
				e.Graphics.DrawString(e.Node.Text,
					font, foreBrush, e.Bounds.X, e.Bounds.Y);
			}

			// draw dotted border around node if it is selected
			if ((e.State & TreeNodeStates.Selected) != 0)
			{
				Rectangle bounds = new Rectangle(e.Bounds.X + 1, e.Bounds.Y + 1, e.Bounds.Width + 1,
					e.Bounds.Height - 1);
				ControlPaint.DrawBorder(e.Graphics, bounds, Color.Black, ButtonBorderStyle.Solid);
			}
		}
		#endregion
	}
}
