/*
 * Extends the WinForms TreeView with checkbox images held in its own state image list (unchecked,
 * checked, mixed) and passes a node's check state down to its descendants and up through its
 * ancestors. A left click in the checkbox area runs OnNodeMouseClick, as does any AfterCheck
 * raised outside a propagation. It updates the clicked node, then calls SetTristateTreeCildrenLine
 * and then SetTristateTreeParentLine. Host code chooses which nodes take part through the four
 * delegate properties. Through ProgFlowState, whose values every instance shares, handlers can
 * tell whether a change comes from a click in this view. m_bPreventCheckEvent stays raised for the
 * whole propagation, so the Checked assignments it makes do not start it again.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Collections.Generic;


namespace FenroNor.PlantToolsCommon
{
    /**
    <summary>
    CheckBoxes with 3 states, checkbox correspond to treeview node isTreeMember test condition.
    One checkbox is hidden for none treeview node isTreeMember test condition.
    </summary>
    */
	public class TriStateTreeView : TreeView
	{
		#region DLLIMPORT CONST'S

		/// <summary>
		/// Win32 item state bits: the state image index sits in bits 12 to 15 of the item state,
		/// which is the range TVIS_STATEIMAGEMASK selects.
		/// </summary>
		private const int TVIF_STATE = 0x8;
		private const int TVIS_STATEIMAGEMASK = 0xF000;
		private const int TV_FIRST = 0x1100;
		/// <summary>
		/// TV_FIRST + 62 and + 63 are the wide-character get-item and set-item messages, which
		/// matches CharSet.Auto marshalling lpszText as Unicode.
		/// </summary>
		private const int TVM_GETITEM = TV_FIRST + 62;
		private const int TVM_SETITEM = TV_FIRST + 63;

		#endregion

		#region STRUCT DEFINITION

		/// <summary>
		/// Passed by ref to SendMessage, so the fields must stay in the native TVITEM order; only
		/// mask, hItem, state and stateMask are filled here.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto, Pack = 8)]
		private struct TVITEM
		{
			public Int32 mask;
			public IntPtr hItem;
			public Int32 state;
			public Int32 stateMask;
			[MarshalAs(UnmanagedType.LPTStr)]
			public String lpszText;
			public Int32 cchTextMax;
			public Int32 iImage;
			public Int32 iSelectedImage;
			public Int32 cChildren;
			public IntPtr lParam;
		};

		#endregion

		#region WINDLL

		[DllImport("user32.dll", CharSet = CharSet.Auto)]
		private static extern IntPtr SendMessage(
			IntPtr hWnd, Int32 Msg, IntPtr wParam, ref TVITEM lParam);

		#endregion

		#region CLASS GLOBAL VARIABLES DECLARATION

		/// <summary>
		/// Holds the three images built in the constructor: index 0 unchecked, 1 checked, 2 mixed;
		/// every StateImageIndex value set in this class refers to these.
		/// </summary>
		private ImageList m_ilStateImages = null;
		private Boolean m_bUseTriState = false;
		/// <summary>
		/// Kept apart from base.CheckBoxes because Refresh turns the base flag off while this one,
		/// and so the CheckBoxes getter, stays true.
		/// </summary>
		private Boolean m_bCheckBoxesVisible = false;
		/// <summary>
		/// True while OnNodeMouseClick propagates, so the AfterCheck events raised by its own
		/// Checked assignments are not replayed as new clicks.
		/// </summary>
		private Boolean m_bPreventCheckEvent = false;


		// to manage multiple treeview synchronisation
		public class ProgFlowState
		{
			/// <summary>
			/// These fields are static, so every ProgFlowState, and thus every TriStateTreeView's
			/// PFlowState, reads and writes the same three values; handlers of one view can see a
			/// click in progress in another.
			/// </summary>
			private static Boolean m_byMouseClick = false;
			private static Boolean m_fromThisView = false;
			/// <summary>
			/// OnNodeMouseClick sets this to 2 before the descendant pass and to 1 before the
			/// ancestor pass, then back to 0.
			/// </summary>
			private static Int32 m_treeFlowDirection = 0; // 0 from : event <---> handling code

			public Boolean ByMouseClick
			{
				get { return m_byMouseClick; }
				set { m_byMouseClick = value; }
			}

			public Boolean FromThisView
			{
				get { return m_fromThisView; }
				set { m_fromThisView = value; }
			}

			public Int32 TreeFlowDirection
			{
				get { return m_treeFlowDirection; }
				set { m_treeFlowDirection = value; }
			}
		} 

		public delegate bool IsTreeMember_dg(TreeNode node); 
		public delegate void SetTreeMember_dg(TreeNode node); 
		public delegate bool TreeMemberHasCheckBox_dg(TreeNode node);
		public delegate Int32 CheckListViewItems_dg(TreeNode node);
		
		IsTreeMember_dg m_isTreeMember = null; 
		SetTreeMember_dg m_setTreeMember = null;
		TreeMemberHasCheckBox_dg m_treeMemberHasCheckBox = null;
		CheckListViewItems_dg m_checkListViewItems = null;

		private ProgFlowState m_progFlowState = new ProgFlowState();

		#endregion

		#region CONSTRUCTOR

		/// <summary>
		/// Each image is drawn into a 16x16 bitmap at offset (2,2) in the current visual style; the
		/// loop index fixes the image's place in the list, so the add order defines 0, 1 and 2. The
		/// loop leaves m_bUseTriState true, so CheckBoxesTriState starts true.
		/// </summary>
		public TriStateTreeView()
		{
            //creates a new ImageList instance that we'll use to store
            //checkbox images
            m_ilStateImages = new ImageList();

            CheckBoxState checkboxState = CheckBoxState.UncheckedNormal;
            Bitmap bmp;
            Graphics g;

            // Creates dynamically and stores checkboxes images
            for (int i = 0; i <= 2; i++)
            {
                bmp = new Bitmap(16, 16);
                g = Graphics.FromImage(bmp);
                switch (i)
                {
                    case 0:
                        checkboxState = CheckBoxState.UncheckedNormal;
                        break;
                    case 1:
                        checkboxState = CheckBoxState.CheckedNormal;
                        break;
                    case 2:
                        checkboxState = CheckBoxState.MixedNormal;
                        break;
                }
                CheckBoxRenderer.DrawCheckBox(g, new Point(2, 2), checkboxState);
                g.Save();
                g.Dispose();
                m_ilStateImages.Images.Add(bmp);

                m_bUseTriState = true;
            }
		}

		#endregion

		#region PUBLIC PROPERTIES

		[Category("Appearance"),
		Description("Sets tree view to display checkboxes or not."),
		DefaultValue(false)]
		public new Boolean CheckBoxes
		{
			get { return m_bCheckBoxesVisible; }
			// The custom images are attached only while checkboxes are shown; setting false clears
			// StateImageList so no state image is drawn.
			set
			{
				m_bCheckBoxesVisible = value;
				base.CheckBoxes = m_bCheckBoxesVisible;
				StateImageList = m_bCheckBoxesVisible ? m_ilStateImages : null;
			}
		}

		/// <summary>
		/// Hides the StateImageList property since we want to show our own
		/// </summary>
		[Browsable(false)]
		public new ImageList StateImageList
		{
			get
			{
				return base.StateImageList;
			}
			set
			{
				base.StateImageList = value;
			}
		}

		[Category("Appearance"),
		Description("Sets tree view to use tri-state checkboxes or not."),
		DefaultValue(true)]
		public Boolean CheckBoxesTriState
		{
			get { return m_bUseTriState; }
			set { m_bUseTriState = value; }
		}

		public Boolean PreventCheckEvent
		{
			get { return m_bPreventCheckEvent; }
			set { m_bPreventCheckEvent = value; }
		}


		public ProgFlowState PFlowState 
		{ 
			get { return m_progFlowState; }
		}

		public IsTreeMember_dg IsTreeMember
		{
			get { return m_isTreeMember; }
			set { m_isTreeMember = value; }
		}

		public SetTreeMember_dg SetTreeMember
		{
			get { return m_setTreeMember; }
			set { m_setTreeMember = value; }
		}

		public TreeMemberHasCheckBox_dg TreeMemberHasCheckBox
		{
			get { return m_treeMemberHasCheckBox; }
			set { m_treeMemberHasCheckBox = value; }
		}

		public CheckListViewItems_dg CheckListViewItems
		{
			get { return m_checkListViewItems; }
			set { m_checkListViewItems = value; }
		}

		#endregion

		#region PUBLIC METHODS

		/// <summary>
		/// Runs on every layout pass. With checkboxes on, it turns only the base flag off, then
		/// walks every node depth-first with an explicit stack. Nodes with no image yet
		/// (StateImageIndex -1) get 1 or 0 from Checked, and nodes already showing 2 keep it.
		/// </summary>
		public override void Refresh()
		{
			base.Refresh();

			if (!CheckBoxes)
			{
				return;
			}

			// Trick!
			base.CheckBoxes = false;

			Stack<TreeNode> nodesStack = new Stack<TreeNode>(Nodes.Count);
			foreach (TreeNode node in Nodes)
			{
				nodesStack.Push(node);
			}

			while(nodesStack.Count > 0)
			{
				TreeNode node = nodesStack.Pop();
				// Update the node's state image to represent
				// whether it's checked
				if (node.StateImageIndex == -1)
				{
					node.StateImageIndex = node.Checked ? 1 : 0;
				}

				// Iterates through the node's child nodes.
				for (int i = 0; i < node.Nodes.Count; i++)
				{
					nodesStack.Push(node.Nodes[i]);
				}
			}
		}

		public void SetTristateTreeCildrenLine(TreeNode tnBuffer, Boolean setTreeMember = true)
		{
			Stack<TreeNode> nodesStack = new Stack<TreeNode>(tnBuffer.Nodes.Count);

			// Stack current children
			nodesStack.Push(tnBuffer);

			// tnBuffer itself is pushed first, so its own assignment changes nothing, and every
			// member descendant copies its Checked value.
			do
			{
				TreeNode tnCurrent = nodesStack.Pop();

				// IsTreeMember must be assigned before any propagation. A non-member keeps its
				// state, but its children are still visited.
				if(IsTreeMember(tnCurrent))
				{
					tnCurrent.Checked = tnBuffer.Checked;

					// The callback runs only during a left click (ByMouseClick), not for passes
					// started from AfterCheck.
					if(m_setTreeMember != null && m_progFlowState.ByMouseClick)
					{
						m_setTreeMember(tnCurrent);
					}
				}

				// Stack child nodes
				for(int i=0; i < tnCurrent.Nodes.Count; i++)
				{
					nodesStack.Push(tnCurrent.Nodes[i]);
				}
			}while(nodesStack.Count > 0);
		}

		public void SetTristateTreeParentLine(TreeNode tnBuffer, Boolean setTreeMember = true)
		{
			Boolean bnCheckState = false;
			Int32 iCheckItem;
			// A callback result of 3 counts as mixed, both for the start node when it is a root
			// and for each sibling below.
			Int32 iCheckItemChildren = (m_checkListViewItems != null) ? m_checkListViewItems(tnBuffer) : 0;

			// In case we are the root node set its checkbox value (checked/unchecked) and return.
			if(tnBuffer.Parent == null)
			{
				if(iCheckItemChildren == 3)
				{
					tnBuffer.StateImageIndex = CheckBoxesTriState ? 2 : 1;
				}
				return;
			}

			// track on up ...
			while(tnBuffer.Parent != null)
			{
				// visit siblings
				foreach(TreeNode tnSibling in tnBuffer.Parent.Nodes)
				{
					// The siblings include tnBuffer itself. A member sibling marks the level mixed
					// when its Checked differs from tnBuffer's, when it already shows image 2, or
					// when the callback returns 3.
					iCheckItem = (m_checkListViewItems != null) ? m_checkListViewItems(tnSibling) : 0;

					if (m_isTreeMember != null && this.IsTreeMember(tnSibling))
					{
						if(tnSibling.Checked != tnBuffer.Checked 
							|| tnSibling.StateImageIndex == 2 
							|| iCheckItem == 3)
						{
							if(iCheckItem == 3)
							{
								tnSibling.StateImageIndex = CheckBoxesTriState ? 2 : 1;
							}
							bnCheckState = true;
						}
					}
				}

				// update parent check state
				Int32 iChecked = (Int32)Convert.ToUInt32(tnBuffer.Checked);
				// bnCheckState is not cleared between levels, so once one level is mixed every
				// ancestor above it is also checked and shown mixed. Example: parent P has member
				// children A (checked) and B (unchecked) after A is clicked; B differs, so
				// P.Checked becomes true and P shows 2. With both checked, P shows 1.
				tnBuffer.Parent.Checked = (bnCheckState || iChecked > 0);

				// update tri-state information
				Int32 iStateIndex = 
					bnCheckState 
					? (CheckBoxesTriState ? 2 : 1)
					: iChecked;

				// With CheckBoxesTriState false, the mixed case falls back to image 1, the checked
				// image.
				tnBuffer.Parent.StateImageIndex = iStateIndex; 

				// if 3 states target tree member
				if(m_setTreeMember != null & setTreeMember)
				{
					// Called for each ancestor on the way to the root when setTreeMember is true.
					m_setTreeMember(tnBuffer.Parent);
				}

				// parent/aunt becomes new current node
				tnBuffer = tnBuffer.Parent;
			}
		}

		/// <summary>
		/// Writes state 0 under TVIS_STATEIMAGEMASK, which clears the node's state image index so
		/// no checkbox image is drawn for it.
		/// </summary>
		public void HideCheckBox(TreeNode node) //hides a node's checkbox image
		{
			TVITEM tvi = new TVITEM();

			tvi.hItem = node.Handle;
			tvi.mask = TVIF_STATE;
			tvi.stateMask = TVIS_STATEIMAGEMASK;
			tvi.state = 0;

			SendMessage(this.Handle, TVM_SETITEM, IntPtr.Zero ,ref tvi);
		}

		/// <summary>
		/// Returns the raw masked state word, so the image index sits in bits 12 to 15 and is read
		/// by shifting right by 12.
		/// </summary>
		public Int32 GetCheckBoxState(TreeNode node)
		{
			TVITEM tvi = new TVITEM();

			tvi.hItem = node.Handle;
			tvi.mask = TVIF_STATE;
			tvi.stateMask = TVIS_STATEIMAGEMASK;
			SendMessage(this.Handle, TVM_GETITEM, IntPtr.Zero ,ref tvi);
			return tvi.state;
		}

		#endregion

		#region PRIVATE METHODS


		protected override void OnLayout(LayoutEventArgs levent)
		{
			base.OnLayout(levent);
			this.Refresh();
		}

		/// <summary>
		/// Only direct children of the expanded node get a default image; deeper nodes get one when
		/// their own parent expands or on Refresh.
		/// </summary>
		protected override void OnAfterExpand(TreeViewEventArgs e)
		{
			base.OnAfterExpand(e);

			// if checkboxes are turned on
			if (CheckBoxes)
			{
				// walk through the node's child nodes
				foreach (TreeNode tnSubNode in e.Node.Nodes)
				{
					// if the child node isn't "tri-state'ized"
					if (tnSubNode.StateImageIndex == -1)
					{
						// show the child node's state
						tnSubNode.StateImageIndex = tnSubNode.Checked ? 1 : 0;
					}
				}
			}
		}

		protected override void OnBeforeCheck(TreeViewCancelEventArgs e)
		{
			base.OnBeforeCheck(e);
		}

		protected override void OnAfterCheck(TreeViewEventArgs e)
		{
			base.OnAfterCheck(e);

			// Outside a propagation, any Checked change, including one made by code, is replayed
			// as a synthetic click with MouseButtons.None at (0,0); that button value skips the
			// hit test and the toggle in OnNodeMouseClick.
			if(!m_bPreventCheckEvent)
			{
				// Donne le moyen de savoir si l'evenement (click) est emit 
				// au moins d'origine
				this.OnNodeMouseClick(new TreeNodeMouseClickEventArgs(e.Node, MouseButtons.None, 0, 0, 0));
			}
		}

		protected override void OnNodeMouseClick(TreeNodeMouseClickEventArgs e)
		{
			base.OnNodeMouseClick(e);

			#region PREVENT SOME 

			// checks that the click is actually on the CheckBox
			Int32 iCheckBoxMask = (this.ImageList == null) ? 0 : 18;

			// A real click counts only if X lies between Left-(mask+16) and Left-mask, the 16
			// pixels left of the label, moved 18 further left when an ImageList adds an icon.
			// Example: with Bounds.Left 40 and no ImageList, X from 24 to 40 is accepted.
			if ((e.X > e.Node.Bounds.Left - iCheckBoxMask
			 || e.X < e.Node.Bounds.Left - (iCheckBoxMask + 16))
			 && e.Button != MouseButtons.None)
			{
				return;
			}

			// hide checkbox if tree membership is false
			if (m_treeMemberHasCheckBox != null && !m_treeMemberHasCheckBox(e.Node))
			{
				// Nodes the host marks as having no checkbox lose the image and skip propagation;
				// this returns before m_bPreventCheckEvent is raised.
				this.HideCheckBox(e.Node);
				return;
			}

			#endregion

			#region MARK CONTEXT

			// Donne le moyen de savoir si l'evenement (click) est emit 
			// au moins d'origine
			if (!m_bPreventCheckEvent)
			{
				m_bPreventCheckEvent = true;
			}

			#endregion

			TreeNode tnBuffer = e.Node;

			// os prevision!!! c'est pour ne pas geler l'appli en cas de crash ...
			try
			{
				#region PROCESS

				// extent any check state on children
				if(e.Button == MouseButtons.Left)
				{
					this.PFlowState.ByMouseClick = true;
					this.PFlowState.FromThisView = true;
					// The toggle raises AfterCheck, which does nothing here because
					// m_bPreventCheckEvent is already true.
					tnBuffer.Checked = !tnBuffer.Checked;
					tnBuffer.StateImageIndex = (tnBuffer.Checked) ? 1 : 0;
				}
				else
				{
					// Synthetic and non-left clicks keep Checked as it is and only force image 1
					// on a checked node; an unchecked node keeps its current image, including 2.
					tnBuffer.StateImageIndex = (tnBuffer.Checked) ? 1 : tnBuffer.StateImageIndex;
				}

				this.PFlowState.TreeFlowDirection = 2; // Up
				// ByMouseClick is false for synthetic clicks, so neither pass calls
				// m_setTreeMember then.
				this.SetTristateTreeCildrenLine(tnBuffer, this.PFlowState.ByMouseClick);

				// apply possibles restrictions on parents
				tnBuffer = e.Node;
				this.PFlowState.TreeFlowDirection = 1; // Down
				this.SetTristateTreeParentLine(tnBuffer, this.PFlowState.ByMouseClick);

				#endregion
			}
			catch(Exception){}
			// -- finally trick done --
			finally
			{
				// Once the try block is entered, exceptions from both passes are swallowed. This
				// block then clears the shared flow state and sets m_bPreventCheckEvent to false,
				// whatever it held on entry, including a value set through PreventCheckEvent.
				this.PFlowState.ByMouseClick = false;
				this.PFlowState.FromThisView = false;
				this.PFlowState.TreeFlowDirection = 0;
				m_bPreventCheckEvent = false;
			}
		}

		#endregion
	}

}
