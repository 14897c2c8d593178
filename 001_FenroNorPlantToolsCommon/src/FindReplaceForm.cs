using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon.Resources;

namespace FenroNor.PlantToolsCommon
{
   /// <summary>
   /// Form to find and replace text
   /// </summary>
   public partial class FindReplaceForm : Form
   {
      public event EventHandler FindNextEvent;

      public event EventHandler ReplaceEvent;

      public event EventHandler ReplaceAllEvent;

      /// <summary>
      /// One shared object backs both tabs. Each tab's controls write into it, and each tab is
      /// refilled from it when selected, so edits on one tab show up on the other.
      /// </summary>
      private readonly FindReplaceInfo m_findReplaceInfo = new FindReplaceInfo();
   
      #region PublicMethods

      /// <summary>
      /// Constructor
      /// </summary>
      public FindReplaceForm()
      {
         // Localize overwrites the designer's default texts, so it must run after
         // InitializeComponent has created the controls.
         InitializeComponent();

         Localize();

         // The search-all-fields option starts on. UpdateTabs then pushes it to both tabs. Setting
         // Checked raises CheckedChanged, which writes the same value back, so the loop settles.
         m_findReplaceInfo.SearchAllFields = true;
         UpdateTabs();
      }

      /// <summary>
      /// Object that holds the find and replace information
      /// </summary>
      public FindReplaceInfo FindInfo
      {
         // This returns the live object, so a host that handles the events reads the current
         // entries without any copy step.
         get { return m_findReplaceInfo; }
      }

      public void Localize()
      {
         Text = Resources.PlantToolsCommon.FindAndReplaceText;
         m_findTabPage.Text = Resources.PlantToolsCommon.FindText;
         m_findLbl.Text = Resources.PlantToolsCommon.FindWhatText;
         m_findOptionsLbl.Text = Resources.PlantToolsCommon.FindOptionsText;
         m_matchCaseCheckBox.Text = Resources.PlantToolsCommon.MatchCaseText;
         m_usingWildcardsCheckBox.Text = Resources.PlantToolsCommon.UsingWildcardsText;
         m_searchAllFieldsCheckBox.Text = Resources.PlantToolsCommon.SearchAllFieldsText;
         m_findNextBtn.Text = Resources.PlantToolsCommon.FindNextText;
         m_cancelBtn.Text = Resources.PlantToolsCommon.Cancel;
         m_replaceTabPage.Text = Resources.PlantToolsCommon.ReplaceText;
         m_replaceFindLbl.Text = Resources.PlantToolsCommon.FindWhatText;
         m_replaceWithLbl.Text = Resources.PlantToolsCommon.ReplaceWithText;
         m_replaceFindOptionsLbl.Text = Resources.PlantToolsCommon.FindOptionsText;
         m_replaceMatchCaseCheckBox.Text = Resources.PlantToolsCommon.MatchCaseText;
         m_replaceUsingWildcardsCheckBox.Text = Resources.PlantToolsCommon.UsingWildcardsText;
         m_replaceSearchAllFieldsCheckBox.Text = Resources.PlantToolsCommon.SearchAllFieldsText;
         m_replaceBtn.Text = Resources.PlantToolsCommon.ReplaceText;
         m_replaceAllBtn.Text = Resources.PlantToolsCommon.ReplaceAllText;
         m_replaceFindNextBtn.Text = Resources.PlantToolsCommon.FindNextText;
         m_replaceCancelBtn.Text = Resources.PlantToolsCommon.Cancel;
      }
   
      /// <summary>
      /// Opens the form on the Replace tab
      /// </summary>
      public void SelectReplaceTab()
      {
         // Selecting the tab raises Selected, which already syncs the controls. That event does
         // not fire when the tab is already selected, so the buttons and focus are set here as
         // well.
         m_tabControl.SelectedTab = m_replaceTabPage;
         AcceptButton = m_replaceFindNextBtn;
         CancelButton = m_replaceCancelBtn;
         m_replaceFindTextBox.Focus();
         // The previous search text is selected, so typing replaces it.
         m_replaceFindTextBox.SelectAll();
      }
   
      /// <summary>
      /// Opens the form on the Find tab
      /// </summary>
      public void SelectFindTab()
      {
         m_tabControl.SelectedTab = m_findTabPage;
         AcceptButton = m_findNextBtn;
         CancelButton = m_cancelBtn;
         m_findTextBox.Focus();
         m_findTextBox.SelectAll();
      }
   
      /// <summary>
      /// Hides the Replace tab
      /// </summary>
      public void HideReplaceTab()
      {
         // The Find page stays at index 0, so the index checks on tab selection still match.
         m_tabControl.TabPages.Remove(m_replaceTabPage);
      }

      #endregion PublicMethods

      /// <summary>
      /// Updates the UI controls with the find and replace information
      /// </summary>
      private void UpdateTabs()
      {
         // Find tab
         m_findTextBox.Text = m_findReplaceInfo.FindString;
         m_matchCaseCheckBox.Checked = m_findReplaceInfo.MatchCase;
         m_usingWildcardsCheckBox.Checked = m_findReplaceInfo.UsingWildcards;
         m_searchAllFieldsCheckBox.Checked = m_findReplaceInfo.SearchAllFields;
   
         // Replace tab
         m_replaceFindTextBox.Text = m_findReplaceInfo.FindString;
         m_replaceMatchCaseCheckBox.Checked = m_findReplaceInfo.MatchCase;
         m_replaceUsingWildcardsCheckBox.Checked = m_findReplaceInfo.UsingWildcards;
         m_replaceSearchAllFieldsCheckBox.Checked = m_findReplaceInfo.SearchAllFields;
      }
   
      #region Event handlers

      /// <summary>
      /// Event handler for the Cancel/Close button
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnCancelBtn_Click(object sender, EventArgs e)
      {
         // The cancel buttons also carry DialogResult.Cancel, which closes the form by itself when
         // it is shown modally. Close also covers a form shown with Show.
         Close();
      }
   
      /// <summary>
      /// Event handler for the Find Next button
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnFindNextBtn_Click(object sender, EventArgs e)
      {
         // The form never searches itself; without a subscriber, Find Next does nothing.
         if (FindNextEvent != null)
         {
            FindNextEvent(this, EventArgs.Empty);
         }
      }
   
      /// <summary>
      /// Event handler for the find search text box control
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnFindTextBox_TextChanged(object sender, EventArgs e)
      {
         // Both find text boxes share this handler, so it reads the sender rather than a fixed
         // box. The last box edited sets the search string.
         m_findReplaceInfo.FindString = ((TextBox)sender).Text;
      }
   
      /// <summary>
      /// Event handler for the selection of the various tabs
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnTabControl_Selected(object sender, TabControlEventArgs e)
      {
         // The tabs are matched by index: 0 is Find and 1 is Replace, following the order in which
         // the designer adds them. Reordering the pages breaks this mapping.
         if (e.TabPageIndex == 0)
         {
            // Find tab
            m_findTextBox.Text = m_findReplaceInfo.FindString;
            m_matchCaseCheckBox.Checked = m_findReplaceInfo.MatchCase;
            m_usingWildcardsCheckBox.Checked = m_findReplaceInfo.UsingWildcards;
            m_searchAllFieldsCheckBox.Checked = m_findReplaceInfo.SearchAllFields;
   
            // Enter and Esc must act on the buttons of the visible tab.
            AcceptButton = m_findNextBtn;
            CancelButton = m_cancelBtn;
         }
         else if (e.TabPageIndex == 1)
         {
            // Replace tab
            m_replaceFindTextBox.Text = m_findReplaceInfo.FindString;
            m_replaceMatchCaseCheckBox.Checked = m_findReplaceInfo.MatchCase;
            m_replaceUsingWildcardsCheckBox.Checked = m_findReplaceInfo.UsingWildcards;
            m_replaceSearchAllFieldsCheckBox.Checked = m_findReplaceInfo.SearchAllFields;
   
            AcceptButton = m_replaceFindNextBtn;
            CancelButton = m_replaceCancelBtn;
         }
      }
   
      /// <summary>
      /// Event handler for the find 'Match Case' check box
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnMatchCaseCheckBox_CheckedChanged(object sender, EventArgs e)
      {
         m_findReplaceInfo.MatchCase = m_matchCaseCheckBox.Checked;
      }

      /// <summary>
      /// Event handler for the find 'Using Wildcards' check box
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnUsingWildcardsCheckBox_CheckedChanged(object sender, EventArgs e)
      {
         m_findReplaceInfo.UsingWildcards = m_usingWildcardsCheckBox.Checked;
      }

      /// <summary>
      /// Event handler for the replace tab 'Match Case' check box
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnReplaceMatchCaseChkBox_CheckedChanged(object sender, EventArgs e)
      {
         // This writes the same field as the Find tab's box. That box catches up the next time its
         // tab is selected.
         m_findReplaceInfo.MatchCase = m_replaceMatchCaseCheckBox.Checked;
      }
   
      /// <summary>
      /// Event handler for the replace tab 'Using Wildcards' check box
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnReplaceUsingWildcardsCheckBox_CheckedChanged(object sender, EventArgs e)
      {
         m_findReplaceInfo.UsingWildcards = m_replaceUsingWildcardsCheckBox.Checked;
      }
   
      /// <summary>
      /// Event handler for the replace button
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnReplaceBtn_Click(object sender, EventArgs e)
      {
         if (ReplaceEvent != null)
         {
            ReplaceEvent(this, EventArgs.Empty);
         }
      }
   
      /// <summary>
      /// Event handler for the replace all button
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnReplaceAllBtn_Click(object sender, EventArgs e)
      {
         if (ReplaceAllEvent != null)
         {
            ReplaceAllEvent(this, EventArgs.Empty);
         }
      }
   
      /// <summary>
      /// Event handler for replace text box control
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnReplaceWithTextBox_TextChanged(object sender, EventArgs e)
      {
         // The replacement text has only one box, so it is not refreshed on tab changes.
         m_findReplaceInfo.ReplaceString = m_replaceWithTextBox.Text;
      }

      /// <summary>
      /// Event handler for the find 'Search All Fields' check box
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnSearchAllFieldsCheckBox_CheckedChanged(object sender, EventArgs e)
      {
         m_findReplaceInfo.SearchAllFields = m_searchAllFieldsCheckBox.Checked;
      }

      /// <summary>
      /// Event handler for the replace tab 'Search All Fields' check box
      /// </summary>
      /// <param name="sender"></param>
      /// <param name="e"></param>
      private void OnReplaceSearchAllFieldsChkBox_CheckedChanged(object sender, EventArgs e)
      {
         m_findReplaceInfo.SearchAllFields = m_replaceSearchAllFieldsCheckBox.Checked;
      }

      #endregion Event handlers
   }
}
