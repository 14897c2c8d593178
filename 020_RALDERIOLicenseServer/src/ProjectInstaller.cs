/*
 * Registers the license server as a Windows service that runs as LocalSystem and starts
 * automatically, using the installers built in InitializeComponent. Install writes a Description
 * value into the service's key under HKLM\System\CurrentControlSet\Services. Uninstall deletes
 * that value, and its finally block runs the base uninstall even if the deletion throws.
 */
using System.Collections;
using System.ComponentModel;
using System.Configuration.Install;
using System.ServiceProcess;
using Microsoft.Win32;

namespace RALDERIO.LicenseServer
{
    [RunInstaller(true)]
    public class ProjectInstaller : Installer
    {
        public ProjectInstaller()
        {
            InitializeComponent();
        }

        public override void Install(IDictionary stateSaver)
        {
            base.Install(stateSaver);

            // Runs after base.Install, which registers the service that this key belongs to. The
            // key is opened writable (true) so that SetValue is allowed.
            RegistryKey rk = Registry.LocalMachine.OpenSubKey("System").OpenSubKey("CurrentControlSet").OpenSubKey("Services").OpenSubKey(_serviceInstaller.ServiceName, true);
            rk.SetValue("Description", "This service hosts the network license server.");
        }

        public override void Uninstall(IDictionary savedState)
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey("System").OpenSubKey("CurrentControlSet").OpenSubKey("Services").OpenSubKey(_serviceInstaller.ServiceName, true);
                // Passing false means no exception is thrown when the value is already absent.
                rk.DeleteValue("Description", false);
            }
            finally
            {
                base.Uninstall(savedState);
            }
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this._serviceProcessInstaller = new ServiceProcessInstaller();
            this._serviceInstaller = new ServiceInstaller();
            _serviceProcessInstaller.Account = ServiceAccount.LocalSystem;
            _serviceProcessInstaller.Password = null;
            _serviceProcessInstaller.Username = null;

            _serviceInstaller.DisplayName = "RALDERIO License Server";
            _serviceInstaller.ServiceName = "CyvoRa";
            _serviceInstaller.StartType = ServiceStartMode.Automatic;

            Installers.AddRange(new Installer[]{
                                                   this._serviceProcessInstaller,
                                                   this._serviceInstaller});
        }
        #endregion

        private ServiceProcessInstaller _serviceProcessInstaller;
        /// <summary>
        /// Its ServiceName is also used to find the service's registry key in Install and
        /// Uninstall.
        /// </summary>
        private ServiceInstaller _serviceInstaller;
    }
}
