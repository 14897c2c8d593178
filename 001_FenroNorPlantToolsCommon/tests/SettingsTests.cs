/*
 * Checks how settings persist: XML files for BaseSettings and AppConfig, and the current-user
 * registry for values, form and grid layouts, the first-start flag and the installation language.
 * It also checks ConnectionSettings validation and the control that edits it. Each test gets a
 * temp folder path that is not created in advance. Dispose removes that folder and the test
 * application's registry key, so no run leaves state for the next.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;
using static FenroNor.PlantToolsCommon.Tests.DialogTestHelper;

namespace FenroNor.PlantToolsCommon.Tests
{
    public class SettingsTests : IDisposable
    {
        const string AppName = "PlantToolsCommonTests";
        /// <summary>
        /// Only the path is built here; a test creates the folder when it needs it, and the XML
        /// round trip below writes into a "sub" folder that does not exist yet.
        /// </summary>
        readonly string m_dir = Path.Combine(Path.GetTempPath(), "ptc-settings-" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            if (Directory.Exists(m_dir))
                Directory.Delete(m_dir, true);
            // Passing false means a missing key is not an error, since several tests never write
            // to the registry.
            Registry.CurrentUser.DeleteSubKeyTree(@"Software\FenroNor\PlantTools\" + AppName, false);
        }

        [Fact]
        public void BaseSettingsRoundTripThroughXmlKeepsPasswordEncrypted()
        {
            string file = Path.Combine(m_dir, "sub", "settings.xml");
            BaseSettings settings = new BaseSettings { Language = Language.German, AutomaticUpdateCheck = false };
            settings.ConnectionSettings.ProxySettingsType = ProxySettingsType.Custom;
            settings.ConnectionSettings.ProxyServerName = "proxy.local";
            settings.ConnectionSettings.ProxyServerPort = 8080;
            settings.ConnectionSettings.Password = "s3cret";
            settings.ToXmlFile(file);

            // The password must not appear in plain text in the file, yet it reads back unchanged
            // after loading.
            Assert.DoesNotContain("s3cret", File.ReadAllText(file));
            BaseSettings loaded = BaseSettings.FromXmlFile(file);
            // Loading records the file path, which lets Save() below write back without being
            // given a path.
            Assert.Equal(file, loaded.FileName);
            Assert.Equal(Language.German, loaded.Language);
            Assert.False(loaded.AutomaticUpdateCheck);
            Assert.Equal("proxy.local", loaded.ConnectionSettings.ProxyServerName);
            Assert.Equal(8080, loaded.ConnectionSettings.ProxyServerPort);
            Assert.Equal("s3cret", loaded.ConnectionSettings.Password);

            loaded.Language = Language.English;
            loaded.Save();
            Assert.Equal(Language.English, BaseSettings.FromXmlFile(file).Language);
        }

        [Fact]
        public void BaseSettingsLoadFailuresBecomeSettingsException()
        {
            // An empty path raises ArgumentException directly, while a missing file and the
            // unknown enum value "Klingon" are both expected as SettingsException.
            Assert.Throws<ArgumentException>(() => BaseSettings.FromXmlFile(""));
            Assert.Throws<SettingsException>(() => BaseSettings.FromXmlFile(Path.Combine(m_dir, "missing.xml")));
            Directory.CreateDirectory(m_dir);
            string broken = Path.Combine(m_dir, "broken.xml");
            File.WriteAllText(broken, "<BaseSettings><Language>Klingon</Language></BaseSettings>");
            Assert.Throws<SettingsException>(() => BaseSettings.FromXmlFile(broken));
        }

        [Fact]
        public void BaseSettingsRaisesLanguageChangedOnlyOnChange()
        {
            BaseSettings settings = new BaseSettings();
            int raised = 0;
            settings.LanguageChanged += (s, e) => raised++;
            settings.Language = Language.English;
            settings.Language = Language.German;
            // Two sets raise only once. German differs from English, so the German set must be the
            // one that raised, which means English was already the default and setting it changed
            // nothing.
            Assert.Equal(1, raised);
        }

        [Fact]
        public void AppConfigRoundTripsAndMissingFileGivesNull()
        {
            Directory.CreateDirectory(m_dir);
            string file = Path.Combine(m_dir, "app.xml");
            // ToXml reports success as a bool. Fields not set here keep their defaults after the
            // round trip, and a missing file gives null instead of an exception.
            Assert.True(new AppConfig { ServerURL = "http://localhost:8080/Activation/" }.ToXml(file));
            AppConfig loaded = AppConfig.FromXml(file);
            Assert.Equal("http://localhost:8080/Activation/", loaded.ServerURL);
            Assert.Equal(new AppConfig().HelpDeURL, loaded.HelpDeURL);
            Assert.Null(AppConfig.FromXml(Path.Combine(m_dir, "missing.xml")));
        }

        [Fact]
        public void RegistrySettingsSaveAndLoadValuesAndLayouts()
        {
            RegistrySettings.SaveSetting(AppName, "Main", "LastProject", "P1");
            Assert.Equal("P1", RegistrySettings.LoadSetting(AppName, "Main", "LastProject"));
            // A value saved under one section is not found under another; the result is null.
            Assert.Null(RegistrySettings.LoadSetting(AppName, "Other", "LastProject"));

            // Manual start position keeps the given location, and the form is shown before its
            // layout is saved.
            using (Form form = new Form { StartPosition = FormStartPosition.Manual, Location = new System.Drawing.Point(10, 20), Size = new System.Drawing.Size(300, 200) })
            using (DataGridView grid = new DataGridView())
            {
                grid.Columns.Add("A", "A");
                grid.Columns.Add("B", "B");
                grid.Columns[1].Width = 123;
                form.Controls.Add(grid);
                form.Show();
                RegistrySettings.SaveFormSettings(AppName, "Form", form);
                RegistrySettings.SaveDataGridViewSettings(AppName, "Form", "Grid", grid);
                // The size and column width are changed after saving, so the loads below must
                // bring back 300x200 and 123.
                form.Size = new System.Drawing.Size(500, 400);
                grid.Columns[1].Width = 50;

                Assert.True(RegistrySettings.LoadFormSettings(AppName, "Form", form));
                Assert.True(RegistrySettings.LoadDataGridViewSettings(AppName, "Form", "Grid", grid));
                Assert.Equal(new System.Drawing.Size(300, 200), form.Size);
                Assert.Equal(123, grid.Columns[1].Width);
                Assert.False(RegistrySettings.LoadFormSettings(AppName, "Unknown", form));
            }
        }

        [Fact]
        public void RegistrySettingsFirstStartAndInstallationLanguage()
        {
            string key = @"HKEY_CURRENT_USER\Software\FenroNor\PlantTools\" + AppName;
            // A DWord 1 is read as a first start, and the check resets it, so the second call
            // returns false. A string "1" is accepted too, and the value read back afterwards is
            // the string "0".
            Registry.SetValue(key, "FirstStart", 1, RegistryValueKind.DWord);
            Assert.True(RegistrySettings.CheckApplicationFirstStart(key));
            Assert.False(RegistrySettings.CheckApplicationFirstStart(key));
            Registry.SetValue(key, "FirstStart", "1");
            Assert.True(RegistrySettings.CheckApplicationFirstStart(key));
            Assert.Equal("0", Registry.GetValue(key, "FirstStart", null));

            Registry.SetValue(key, "InstallationLanguage", "de");
            // The stored language code maps to the enum: "de" to German and "en" to English.
            Assert.Equal(Language.German, RegistrySettings.GetInstallationLanguage(key));
            Registry.SetValue(key, "InstallationLanguage", "en");
            Assert.Equal(Language.English, RegistrySettings.GetInstallationLanguage(key));
        }

        [Fact]
        public void ConnectionSettingsValidateRules()
        {
            ConnectionSettings settings = new ConnectionSettings { ProxySettingsType = ProxySettingsType.Custom, ProxyServerPort = 8080 };
            // Validation stops at the first broken rule, so each fix exposes the next message:
            // server name, then port (70000 rejected, 8080 accepted), then user name.
            Assert.Equal(Resources.PlantToolsCommon.Msg_InvalidProxyServerName, Assert.Throws<ValidationException>(() => settings.Validate()).Message);
            settings.ProxyServerName = "proxy";
            settings.ProxyServerPort = 70000;
            Assert.Equal(Resources.PlantToolsCommon.Msg_InvalidProxyServerPort, Assert.Throws<ValidationException>(() => settings.Validate()).Message);
            settings.ProxyServerPort = 8080;
            settings.UseSpecificCredentials = true;
            Assert.Equal(Resources.PlantToolsCommon.Msg_InvalidProxyUserName, Assert.Throws<ValidationException>(() => settings.Validate()).Message);
            settings.UserName = "bob";
            settings.Validate();

            // The clone is a separate object, so changing its user name leaves the original
            // unchanged.
            ConnectionSettings clone = settings.Clone();
            clone.UserName = "eve";
            Assert.Equal("bob", settings.UserName);
            // With no proxy, the credentials rule is not applied, so specific credentials without
            // a user name still validate.
            new ConnectionSettings { ProxySettingsType = ProxySettingsType.None, UseSpecificCredentials = true }.Validate();
        }

        [Fact]
        public void ConnectionSettingsControlEditsItsSettings()
        {
            ConnectionSettings settings = new ConnectionSettings { ProxySettingsType = ProxySettingsType.None, ProxyServerPort = 3128 };
            using (Form form = new Form())
            {
                // The control edits the ConnectionSettings instance it is given, so the asserts
                // read the same object to see each UI change.
                ConnectionSettingsControl control = new ConnectionSettingsControl { ConnectionSettings = settings };
                form.Controls.Add(control);
                form.Show();
                Assert.False(Find<TextBox>(control, "m_serverNameTextBox").Enabled);
                Assert.Equal("3128", Find<TextBox>(control, "m_portTextBox").Text);

                // Ticking use-proxy is expected to select IE mode first; choosing the custom radio
                // then switches to Custom and enables the server box.
                Find<CheckBox>(control, "m_useProxyServerCheckBox").Checked = true;
                Assert.Equal(ProxySettingsType.IE, settings.ProxySettingsType);
                Find<RadioButton>(control, "m_customProxyRadioBtn").Checked = true;
                Assert.Equal(ProxySettingsType.Custom, settings.ProxySettingsType);
                TextBox server = Find<TextBox>(control, "m_serverNameTextBox");
                Assert.True(server.Enabled);
                server.Text = "proxy.local";
                // The server name reaches the settings only after focus moves on to the port box,
                // not while the text is being typed.
                server.Focus();
                Find<TextBox>(control, "m_portTextBox").Focus();
                Assert.Equal("proxy.local", settings.ProxyServerName);
                Find<RadioButton>(control, "m_customCredentialsRadioBtn").Checked = true;
                Assert.True(settings.UseSpecificCredentials);
                Assert.True(Find<TextBox>(control, "m_userTextBox").Enabled);

                // Unticking use-proxy returns the type to None and disables the proxy mode radios.
                Find<CheckBox>(control, "m_useProxyServerCheckBox").Checked = false;
                Assert.Equal(ProxySettingsType.None, settings.ProxySettingsType);
                Assert.False(Find<RadioButton>(control, "m_customProxyRadioBtn").Enabled);
            }
        }
    }
}
