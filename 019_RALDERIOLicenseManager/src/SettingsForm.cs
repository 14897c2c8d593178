/*
 * Lets the user edit a Settings object in a dialog: language, network licenses server address,
 * automatic update check and server connection settings. The constructor builds the controls,
 * replaces their texts with resource strings and hands the connection control a clone of the
 * stored connection settings. OnLoad then copies the other values into the controls. OK writes
 * changed values back into the same Settings instance, validates the connection settings and
 * saves, while Cancel only sets the result and closes.
 */
using System;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon;
using FenroNor.PlantToolsCommon.Resources;
using RALDERIO.LicenseManager.Resources;
using PlantToolsCommon = FenroNor.PlantToolsCommon.Resources.PlantToolsCommon;

namespace RALDERIO.LicenseManager
{
    public partial class SettingsForm : Form
    {
        #region private fields

        /// <summary>
        /// Passed in by the caller and changed in place by OnOk, so the caller's object holds the
        /// edits afterwards.
        /// </summary>
        private Settings m_settings;
		#endregion

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="settings">the settings to edit</param>
        public SettingsForm(Settings settings)
        {
            m_settings = settings;
            // Must run before Localize and before m_connSettingsControl is used, because it
            // creates those controls.
            InitializeComponent();
            Localize();
            // The clone keeps edits on the connection tab out of the stored settings until OK
            // validates and assigns them.
            m_connSettingsControl.ConnectionSettings = m_settings.ConnectionSettings.Clone();
		}

        /// <summary>
        /// Overwrites the designer's fixed English texts with resource strings.
        /// </summary>
        private void Localize()
        {
            Text = PlantToolsCommon.SettingsTitle;
            m_languageLbl.Text = PlantToolsCommon.Language;
            m_englishRadioBtn.Text = PlantToolsCommon.Language_English;
            m_germanRadioBtn.Text = PlantToolsCommon.Language_German;
            m_serverAddressLbl.Text = Resources.Resources.NwLicensesServerAddress;
            m_othersLbl.Text = PlantToolsCommon.Others; 
            m_automaticUpdateChkBox.Text = PlantToolsCommon.AutomaticUpdateCheck;
            m_generalTabPage.Text = PlantToolsCommon.General;
            m_connTabPage.Text = PlantToolsCommon.RALDERIOServerConnection;
            m_okBtn.Text = PlantToolsCommon.OK;
            m_cancelBtn.Text = PlantToolsCommon.Cancel;
        }         

        private FenroNor.PlantToolsCommon.Language GetSelectedLanguage()
        {
            // Anything other than German being checked yields English, including the case where
            // neither button is checked.
            return (m_germanRadioBtn.Checked == true) ? FenroNor.PlantToolsCommon.Language.German : FenroNor.PlantToolsCommon.Language.English;
        }

        private void OnLoad(object sender, EventArgs e)
        {
            // If the stored language is neither English nor German, both buttons stay unchecked and OK then
            // picks English.
            m_englishRadioBtn.Checked = (m_settings.Language == FenroNor.PlantToolsCommon.Language.English);
            m_germanRadioBtn.Checked = (m_settings.Language == FenroNor.PlantToolsCommon.Language.German);
            m_serverAddressTxtBox.Text = m_settings.ServerAddress;
            m_automaticUpdateChkBox.Checked = m_settings.AutomaticUpdateCheck;
        }

        private void OnCancel(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void OnOk(object sender, EventArgs e)
        {
            // Records whether any value was written into m_settings, so Save is skipped when
            // nothing changed.
            bool newSettings = false;
            if (GetSelectedLanguage() != m_settings.Language)
            {
                m_settings.Language = GetSelectedLanguage();
                newSettings = true;
            }
            if (m_settings.ServerAddress != m_serverAddressTxtBox.Text)
            {
                m_settings.ServerAddress = m_serverAddressTxtBox.Text;
                newSettings = true;
            }
            if (m_settings.AutomaticUpdateCheck != m_automaticUpdateChkBox.Checked)
            {
                m_settings.AutomaticUpdateCheck = m_automaticUpdateChkBox.Checked;
                newSettings = true;
            }
            try
            {
                // On a ValidationException the message is shown and the method returns before
                // DialogResult is set, so the dialog stays open for correction.
                m_connSettingsControl.ConnectionSettings.Validate();
                m_settings.ConnectionSettings = m_connSettingsControl.ConnectionSettings;
                // Valid connection settings always count as a change, so Save runs on every OK
                // that passes validation.
                newSettings = true;
            }
            catch(ValidationException ex)
            {
                MessageHelper.ShowError(ex.Message);
                return;
            }
            if (newSettings)
            {
                try
                {
                    m_settings.Save();
                }
                catch (SettingsException ex)
                {
                    // A failed save is reported, but the dialog still closes with DialogResult.OK.
                    MessageHelper.ShowError(ex);
                }
            }
            DialogResult = System.Windows.Forms.DialogResult.OK;
            Close();       
        }        
    }
}
