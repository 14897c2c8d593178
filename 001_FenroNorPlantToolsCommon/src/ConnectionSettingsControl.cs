/*
 * Keeps a WinForms panel and a ConnectionSettings object in step in both directions.
 * UpdateControls copies the object's proxy type, server, port and credential values into the
 * controls, and the event handlers write the user's changes back into the same object. Check boxes
 * and radio buttons write back on every CheckedChanged, while text boxes write back only when
 * focus leaves them. A shared flag, set while UpdateControls runs, makes the CheckedChanged
 * handlers ignore the events that UpdateControls itself raises by setting Checked.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace FenroNor.PlantToolsCommon
{
    [Guid("4BBD5EE6-4D84-4de9-AC84-CB64359D1BC5")]
    [ComVisible(true)]
    public partial class ConnectionSettingsControl : UserControl
    {
        #region Class Data Members
        
        /// <summary>
        /// Settings object being edited; the handlers assign its properties directly, so changes
        /// land on whatever instance the caller passed in.
        /// </summary>
        private ConnectionSettings m_connSettings;
        /// <summary>
        /// True only while UpdateControls is running; the CheckedChanged handlers return early when
        /// it is set, so programmatic Checked assignments are not written back into m_connSettings.
        /// The Leave handlers do not check it.
        /// </summary>
        private bool m_insideUpdateControls = false;

        #endregion
        
        #region Constructors
        
        public ConnectionSettingsControl()
        {
            // The controls must exist before UpdateControls touches them; m_connSettings is still
            // null here, so every control starts disabled and empty.
            InitializeComponent();
            UpdateControls();
            // Replaces the designer's fixed texts with resource strings after the controls are
            // built.
            LocalizeControl();
        }

        #endregion
        
        #region Class Properties

        public ConnectionSettings ConnectionSettings
        {
            get { return m_connSettings; }
            // Every assignment refreshes all controls; assigning null disables and clears them.
            set 
            {
                m_connSettings = value;
                UpdateControls();
            }
        }

        #endregion

        #region Class Event Handlers
        
        private void OnIEProxySettingsRadioBtn_CheckedChanged(object sender, EventArgs e)
        {
            if(m_insideUpdateControls == true)
            {
                // Recursive call return.
                return;
            }

            // Acts only when this button becomes checked, so the uncheck event raised while
            // switching to the other radio button does not overwrite the type.
            if (m_ieProxySettingsRadioBtn.Checked == true)
            {
                m_connSettings.ProxySettingsType = ProxySettingsType.IE;
            }
        }

        private void OnCustomProxyRadioBtn_CheckedChanged(object sender, EventArgs e)
        {
            if(m_insideUpdateControls == true)
            {
                // Recursive call return.
                return;
            }
            if (m_customProxyRadioBtn.Checked == true)
            {
                m_connSettings.ProxySettingsType = ProxySettingsType.Custom;
            }
            // Runs on both check and uncheck, so leaving the custom option disables the server and
            // port boxes again.
            m_serverNameTextBox.Enabled = m_customProxyRadioBtn.Checked;
            m_portTextBox.Enabled = m_customProxyRadioBtn.Checked;
        }

        private void OnUseProxyServerCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            if(m_insideUpdateControls == true)
            {
                // Recursive call return.
                return;
            }

            // Derives the type from the checkbox plus the current radio choice. Example: if the
            // type was None, UpdateControls left both radios unchecked, so ticking the box takes
            // the else branch and sets IE; UpdateControls then checks the IE radio and enables
            // both groups.
            if (m_useProxyServerCheckBox.Checked == true)
            {
                if (m_customProxyRadioBtn.Checked == true)
                {
                    m_connSettings.ProxySettingsType = ProxySettingsType.Custom;
                }
                else
                {
                    m_connSettings.ProxySettingsType = ProxySettingsType.IE;
                }
            }
            else
            {
                // Only the type is cleared; the server, port and credential values stay in the
                // object and reappear when the box is ticked again.
                m_connSettings.ProxySettingsType = ProxySettingsType.None;
            }

            UpdateControls();
        }

        private void OnWindowsCredentialsRadioBtn_CheckedChanged(object sender, EventArgs e)
        {
            if(m_insideUpdateControls == true)
            {
                // Recursive call return.
                return;
            }

            // Switching radios raises events on both buttons; this inverse and the custom
            // handler's direct value always agree, so the order they fire in does not matter.
            m_connSettings.UseSpecificCredentials = !m_windowsCredentialsRadioBtn.Checked;
        }

        private void OnCustomCredentialsRadioBtn_CheckedChanged(object sender, EventArgs e)
        {
            if(m_insideUpdateControls == true)
            {
                // Recursive call return.
                return;
            }

            m_connSettings.UseSpecificCredentials = m_customCredentialsRadioBtn.Checked;
            // Username and password boxes follow the stored flag, so they are enabled only while
            // custom credentials are selected.
            m_userTextBox.Enabled = m_connSettings.UseSpecificCredentials;
            m_passwordTextBox.Enabled = m_connSettings.UseSpecificCredentials;
        }

        private void OnPasswordTextBox_Leave(object sender, EventArgs e)
        {
            // Stored exactly as typed, including an empty string.
            m_connSettings.Password = m_passwordTextBox.Text;
        }

        private void OnPortTextBox_Leave(object sender, EventArgs e)
        {
            int port = 0;
            // On a parse failure TryParse sets port to 0, so text such as "abc" is stored as port
            // 0 and is shown as "0" on the next UpdateControls.
            int.TryParse(m_portTextBox.Text, out port);
            m_connSettings.ProxyServerPort = port;
        }

        private void OnServerNameTextBox_Leave(object sender, EventArgs e)
        {
            m_connSettings.ProxyServerName = m_serverNameTextBox.Text;
        }

        private void OnUserTextBox_Leave(object sender, EventArgs e)
        {
            m_connSettings.UserName = m_userTextBox.Text;
        }

        #endregion

        /// <summary>
        /// Only the checkbox, radio buttons and user/password labels are localized; the server name
        /// and port labels keep their designer text.
        /// </summary>
        void LocalizeControl()
        {
            m_useProxyServerCheckBox.Text = Resources.PlantToolsCommon.UseProxyServer; 
            m_ieProxySettingsRadioBtn.Text = Resources.PlantToolsCommon.UseProxySettingsFromIE;
            m_customProxyRadioBtn.Text = Resources.PlantToolsCommon.UseFollowingProxy;
            m_windowsCredentialsRadioBtn.Text = Resources.PlantToolsCommon.UseWindowsCredentials; 
            m_customCredentialsRadioBtn.Text = Resources.PlantToolsCommon.UseFollowingCredentials;
            m_userLabel.Text = Resources.PlantToolsCommon.User;
            m_passwordLabel.Text = Resources.PlantToolsCommon.Password;
        }

        void UpdateControls()
        {
            try
            {
                // Set before any Checked assignment below, because each one can raise a
                // CheckedChanged event that would otherwise write back into the settings
                // mid-refresh.
                m_insideUpdateControls = true;

                if (m_connSettings != null)
                {
                    // Proxy controls.
                    m_useProxyServerCheckBox.Enabled = true;
                    // Any type other than None means a proxy is in use; the checkbox state then
                    // decides which branch fills the rest.
                    m_useProxyServerCheckBox.Checked = m_connSettings.ProxySettingsType != ProxySettingsType.None;

                    if (m_useProxyServerCheckBox.Checked == true)
                    {
                        m_ieProxySettingsRadioBtn.Enabled = m_customProxyRadioBtn.Enabled = true;
                        // Exactly one of these two lines yields true when the type is IE or
                        // Custom.
                        m_ieProxySettingsRadioBtn.Checked = m_connSettings.ProxySettingsType == ProxySettingsType.IE;
                        m_customProxyRadioBtn.Checked = m_connSettings.ProxySettingsType == ProxySettingsType.Custom;

                        m_serverNameTextBox.Text = m_connSettings.ProxyServerName;
                        m_serverNameTextBox.Enabled = m_customProxyRadioBtn.Checked;

                        m_portTextBox.Text = m_connSettings.ProxyServerPort.ToString();
                        m_portTextBox.Enabled = m_customProxyRadioBtn.Checked;

                        // Credentials controls.
                        m_windowsCredentialsRadioBtn.Enabled = m_customCredentialsRadioBtn.Enabled = true;
                        m_windowsCredentialsRadioBtn.Checked = !m_connSettings.UseSpecificCredentials;
                        m_customCredentialsRadioBtn.Checked = m_connSettings.UseSpecificCredentials;

                        // Enabled follows the credentials choice, while the text is loaded whether
                        // or not the box is enabled.
                        m_userTextBox.Enabled = m_connSettings.UseSpecificCredentials;
                        m_userTextBox.Text = m_connSettings.UserName;

                        m_passwordTextBox.Enabled = m_connSettings.UseSpecificCredentials;
                        m_passwordTextBox.Text = m_connSettings.Password;
                    }
                    else
                    {
                        // Proxy controls.
                        m_ieProxySettingsRadioBtn.Enabled = m_ieProxySettingsRadioBtn.Checked = false;
                        m_customProxyRadioBtn.Enabled = m_customProxyRadioBtn.Checked = false;

                        // Values are still loaded into the disabled boxes so the user sees the
                        // stored server, port and credentials once the proxy is turned back on.
                        m_serverNameTextBox.Enabled = false;
                        m_serverNameTextBox.Text = m_connSettings.ProxyServerName;
                    
                        m_portTextBox.Enabled = false;
                        m_portTextBox.Text = m_connSettings.ProxyServerPort.ToString();
                        
                        // Credentials controls.
                        m_windowsCredentialsRadioBtn.Enabled = m_windowsCredentialsRadioBtn.Checked = false;
                        m_customCredentialsRadioBtn.Enabled = m_customCredentialsRadioBtn.Checked = false;

                        m_userTextBox.Enabled = false;
                        m_userTextBox.Text = m_connSettings.UserName;

                        m_passwordTextBox.Enabled = false;
                        m_passwordTextBox.Text = m_connSettings.Password;
                    }
                }
                else
                {
                    // Proxy controls.
                    m_useProxyServerCheckBox.Enabled = m_useProxyServerCheckBox.Checked = false;
                    
                    // Without a settings object nothing can be edited, so every choice is
                    // unchecked and disabled and every text box is emptied rather than filled.
                    m_ieProxySettingsRadioBtn.Enabled = m_ieProxySettingsRadioBtn.Checked = false;
                    m_customProxyRadioBtn.Enabled = m_customProxyRadioBtn.Checked = false;

                    m_serverNameTextBox.Enabled = false;
                    m_serverNameTextBox.Clear();
                    
                    m_portTextBox.Enabled = false;
                    m_portTextBox.Clear();
            
                    // Credentials controls.
                    m_windowsCredentialsRadioBtn.Enabled = m_windowsCredentialsRadioBtn.Checked = false;
                    m_customCredentialsRadioBtn.Enabled = m_customCredentialsRadioBtn.Checked = false;

                    m_userTextBox.Enabled = false;
                    m_userTextBox.Clear();

                    m_passwordTextBox.Enabled = false;
                    m_passwordTextBox.Clear();
                }
            }
            finally
            {
                // Cleared in finally so that an exception thrown while reading the settings does
                // not leave the handlers permanently ignoring events.
                m_insideUpdateControls = false;
            }
        }
    }
}
