/*
 * User control with a button that shows or hides a table of filter operators and example
 * expressions. The constructor fills the texts from resources, measures its minimum width, then
 * hides the table and loads two arrow images into the button, so it starts collapsed. Setting
 * FilterType reloads the texts, switching only the second operator group between its Net and PnP
 * variants. Clicking the button flips the table's visibility and updates the button image and
 * caption to match.
 */
using System;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon.Resources;
using System.Drawing;

namespace FenroNor.PlantToolsCommon
{
   public partial class FilterExamplesControl : UserControl
   {
      #region Private members

      private FilterType m_filterType;

      #endregion

      #region Constructor

      public FilterExamplesControl()
      {
         InitializeComponent();
         Localize();

         // Measured before the table is hidden, so the minimum width includes the expanded table's
         // columns.
         this.MinimumSize = new Size(this.PreferredSize.Width, 0);
         
         m_filterExamplesTableLayoutPanel.Visible = false;

         m_showHideBtn.ImageList = new ImageList();
         // Order matters: UpdateShowHideBtn picks index 0 while the table is hidden and index 1
         // while it is shown.
         m_showHideBtn.ImageList.Images.Add(Resources.PlantToolsCommon.ShowArrowsImage); //index 0
         m_showHideBtn.ImageList.Images.Add(Resources.PlantToolsCommon.HideArrowsImage); //index 1
         m_showHideBtn.ImageList.TransparentColor = Color.White;
         m_showHideBtn.ImageAlign = ContentAlignment.MiddleLeft;

         m_showHideBtn.ImageList.ImageSize = new Size(18, 9);
         // Sets image 0 and the show caption now that the table is hidden, replacing the caption
         // Localize chose while the table was still visible.
         UpdateShowHideBtn();
      }

      #endregion
      #region Public properties

      public FilterType FilterType 
      {
         get { return m_filterType; }
         set 
         {
            // Texts are reloaded only when the type actually changes.
            if (m_filterType != value)
            {
               m_filterType = value;
               Localize();
            }
         }
      }

      #endregion

      #region Private methods
      /// <summary>
      /// Update the texts.
      /// </summary>
      private void Localize()
      {
         m_showHideBtn.Text = m_filterExamplesTableLayoutPanel.Visible ? 
                              Resources.PlantToolsCommon.Filter_HideFilterExamplesBtn :
                              Resources.PlantToolsCommon.Filter_ShowFilterExamplesBtn;

         m_operators1Lbl.Text = Resources.PlantToolsCommon.Filter_Operators1;
         m_operatorsDescription1Lbl.Text = Resources.PlantToolsCommon.Filter_Operators1Description;
         m_examples1Lbl.Text = Resources.PlantToolsCommon.Filter_Examples1;
         m_helpLbl.Text= Resources.PlantToolsCommon.Filter_Help;


         // Only the second operator group depends on the filter type; any value other than Net
         // gets the PnP texts.
         if (m_filterType == FilterType.Net)
         {
            m_operators2Lbl.Text = Resources.PlantToolsCommon.Filter_Operators2_Net;
            m_operatorsDescription2Lbl.Text = Resources.PlantToolsCommon.Filter_Operators2Description_Net;
            m_examples2Lbl.Text = Resources.PlantToolsCommon.Filter_Examples2_Net;
         }
         else
         {
            m_operators2Lbl.Text = Resources.PlantToolsCommon.Filter_Operators2_PnP;
            m_operatorsDescription2Lbl.Text = Resources.PlantToolsCommon.Filter_Operators2Description_PnP;
            m_examples2Lbl.Text = Resources.PlantToolsCommon.Filter_Examples2_PnP;
         }
      }

      private void UpdateShowHideBtn() 
      {
         m_showHideBtn.ImageIndex = m_filterExamplesTableLayoutPanel.Visible ? 1 : 0;
         m_showHideBtn.Text = m_filterExamplesTableLayoutPanel.Visible ?
                               Resources.PlantToolsCommon.Filter_HideFilterExamplesBtn :
                               Resources.PlantToolsCommon.Filter_ShowFilterExamplesBtn;
      }
      #endregion

      #region Events Handlers

      /// <summary>
      /// Show hide filter button click event handler
      /// </summary>
      /// <param name="sender">The sender object</param>
      /// <param name="e">The event arguments</param>
      private void OnShowHideBtn_Click(object sender, EventArgs e)
      {
         // Toggle first, then refresh the button so its image and caption follow the new state.
         m_filterExamplesTableLayoutPanel.Visible = !m_filterExamplesTableLayoutPanel.Visible;
         UpdateShowHideBtn();
      }
      

      #endregion

   }
}
