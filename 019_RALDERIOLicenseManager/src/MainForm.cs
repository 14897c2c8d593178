/*
 * Shows the licensing service's state in a window and runs the master license operations against
 * it. Settings are loaded or defaulted, the UI culture is set from them, and a ServerLink is
 * started whose notifications arrive on a background thread. Each notification is marshalled to
 * the UI thread, stored as the current product list, and used to rebuild the product list and the
 * detail tabs of the selected product. Changing the settings closes the link and starts a new one,
 * and notifications from the closed link are ignored.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon;
using FenroNor.Swp;
using log4net;
using PlantToolsCommon = FenroNor.PlantToolsCommon.Resources.PlantToolsCommon;

namespace RALDERIO.LicenseManager
{
    /// <summary>
    /// Main window: shows what the licensing service reports (service state, master license, the
    /// products with their acquired and borrowed licenses and rental periods) and runs the master
    /// license operations through ServerLink.
    /// </summary>
    public partial class MainForm : Form
    {
        #region private fields

        private static readonly ILog Log = LogManager.GetLogger(typeof(MainForm));
        /// <summary>
        /// The same instance is handed to the settings dialog, and StartServerLink reads it again
        /// after the dialog is confirmed.
        /// </summary>
        private readonly Settings m_settings;
        /// <summary>
        /// Replaced whenever the settings change; ShowServiceStatus compares by reference against
        /// it to drop notifications from a closed link.
        /// </summary>
        private ServerLink m_serverLink;
        /// <summary>
        /// Last product list the service reported; null while the service is unreachable, which
        /// leaves the product list empty.
        /// </summary>
        private List<NetworkLicenseProductInfo> m_products;
        /// <summary>
        /// Last serial number copied into the text box, so that a poll only overwrites the box when
        /// the reported number changes.
        /// </summary>
        private string m_shownSerialNumber;
        #endregion

        /// <summary>
        /// Used by the application; the internal overload takes settings directly, as the tests do.
        /// </summary>
        public MainForm()
            : this(LoadSettings())
        {
        }

        internal MainForm(Settings settings)
        {
            m_settings = settings;
            // Set before InitializeComponent and Localize so that every resource lookup on this
            // thread uses the chosen language; any language other than German gives English.
            Thread.CurrentThread.CurrentUICulture = new CultureInfo(m_settings.Language == FenroNor.PlantToolsCommon.Language.German ? "de" : "en");
            InitializeComponent();
            // Must follow InitializeComponent because it writes into the controls created there.
            Localize();
            // Started last because notifications may arrive as soon as the link exists; until the
            // window handle exists they are dropped and the status keeps its initial text.
            StartServerLink();
        }

        /// <summary>
        /// Settings live in the user's application data folder; a missing or unreadable file gives
        /// the defaults, saved there by the settings dialog.
        /// </summary>
        private static Settings LoadSettings()
        {
            // Resolves to the RALDERIO\ObdeVex\Settings.xml file under the roaming application
            // data folder.
            string fileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RALDERIO", "ObdeVex", "Settings.xml");
            if (File.Exists(fileName))
            {
                try
                {
                    // Only a SettingsException is caught and logged before falling back to
                    // defaults; any other exception escapes to the caller.
                    return Settings.FromXmlFile(fileName);
                }
                catch (SettingsException ex)
                {
                    Log.Error("[LoadSettings] - exception", ex);
                }
            }
            // The file name is kept so that the settings dialog saves to the path that was probed.
            return new Settings { FileName = fileName };
        }

        private void Localize()
        {
            // Texts come from two resource sets, both resolved with the UI culture set in the
            // constructor.
            Text = Resources.Resources.ApplicationName;
            m_fileMenu.Text = PlantToolsCommon.File;
            m_settingsMenuItem.Text = PlantToolsCommon.SettingsText;
            m_exitMenuItem.Text = PlantToolsCommon.ExitText;
            m_licensingMenu.Text = Resources.Resources.Activation;
            m_activateMenuItem.Text = PlantToolsCommon.ActivateMenuText;
            m_importMenuItem.Text = PlantToolsCommon.ImportLicenseMenuText;
            m_exportMenuItem.Text = PlantToolsCommon.ExportLicenseMenuText;
            m_updateMenuItem.Text = Resources.Resources.UpdateLicense;
            m_statusLbl.Text = Resources.Resources.Status;
            m_serialNumberLbl.Text = Resources.Resources.NetworkSerialNumber;
            m_licenseLbl.Text = Resources.Resources.License;
            m_productColumn.Text = Resources.Resources.LicensedApp;
            m_totalColumn.Text = Resources.Resources.TotalLicenses;
            m_usedColumn.Text = Resources.Resources.UsedLicenses;
            m_borrowedColumn.Text = Resources.Resources.BorrowedLicenses;
            m_unusedColumn.Text = Resources.Resources.UnusedLicenses;
            m_acquiredTabPage.Text = Resources.Resources.AcquiredLicenses;
            m_acqUserColumn.Text = Resources.Resources.User;
            m_acqIpColumn.Text = Resources.Resources.IPAddress;
            m_acqLocationColumn.Text = Resources.Resources.Location;
            m_acqTimeColumn.Text = Resources.Resources.Acquired;
            m_borrowedTabPage.Text = Resources.Resources.BorrowedLicenses;
            m_borLicenseColumn.Text = Resources.Resources.BorrowedLicense_License;
            m_borMachineColumn.Text = Resources.Resources.BorrowedLicense_Machine;
            m_borUserColumn.Text = Resources.Resources.User;
            m_borStartColumn.Text = Resources.Resources.BorrowedLicense_StartDate;
            m_borEndColumn.Text = Resources.Resources.BorrowedLicense_EndDate;
            m_rentalTabPage.Text = Resources.Resources.RentalPeriods;
            m_rentCountColumn.Text = PlantToolsCommon.Count;
            m_rentStartColumn.Text = PlantToolsCommon.RentalStartDate;
            m_rentEndColumn.Text = PlantToolsCommon.RentalEndDate;
            // Stays until the first notification is shown.
            m_statusTxtLbl.Text = Resources.Resources.LocatingService;
        }

        /// <summary>
        /// The automatic license check follows the automatic update check setting.
        /// </summary>
        private void StartServerLink()
        {
            // The service address comes from the user settings, while the vendor server URL comes
            // from the application settings.
            m_serverLink = new ServerLink(m_settings.ServerAddress, Properties.Settings.Default.ServerURL, m_settings.ConnectionSettings);
            // Set before subscribing, as the constructor runs nothing else on the link.
            m_serverLink.CheckLicenseAutomatically = m_settings.AutomaticUpdateCheck;
            m_serverLink.ServerLinkNotification += OnServerLinkNotification;
        }

        /// <summary>
        /// Runs on the poll thread: the host name is read there (it may block), the display is
        /// updated on the UI thread.
        /// </summary>
        private void OnServerLinkNotification(object sender, ServerLinkEventArgs e)
        {
            ServerLink link = (ServerLink)sender;
            // The host name is asked for only when the service answered; with a null list the
            // status shows the unreachable text instead.
            string hostName = e.LicensesList != null ? link.ServiceHostName : null;
            try
            {
                // BeginInvoke needs a window handle, so notifications before the handle exists or
                // after disposal are dropped.
                if (IsHandleCreated && !IsDisposed)
                {
                    // BeginInvoke does not wait, so the poll thread is not held up by UI work.
                    BeginInvoke(new Action(() => ShowServiceStatus(link, e.LicensesList, hostName)));
                }
            }
            catch (InvalidOperationException)
            {
                // the window closed meanwhile
            }
        }

        private void ShowServiceStatus(ServerLink link, List<NetworkLicenseProductInfo> products, string hostName)
        {
            // A late notification from a link closed in OnSettings must not overwrite what the
            // current link reports.
            if (link != m_serverLink)
            {
                return;
            }
            m_products = products;
            // A null list means the service was not reached: the license text is cleared and
            // FillProducts empties the products list.
            if (products == null)
            {
                m_statusTxtLbl.Text = Resources.Resources.LicensesServiceUnreachable;
                m_licenseTxtLbl.Text = string.Empty;
            }
            else
            {
                // The address typed in the settings is shown when the host name is null or empty.
                m_statusTxtLbl.Text = string.IsNullOrEmpty(hostName) ? link.ServerAddress : hostName;
                m_licenseTxtLbl.Text = GetLicenseStatusText(link.NetworkLicenseSerialNumber, link.NetworkLicenseStatus);
                // The box keeps what the user typed until the service reports another number.
                if (link.NetworkLicenseSerialNumber != m_shownSerialNumber)
                {
                    m_shownSerialNumber = link.NetworkLicenseSerialNumber;
                    m_serialNumberTxtBox.Text = m_shownSerialNumber;
                }
            }
            // Runs in both branches, so an unreachable service clears the lists.
            FillProducts();
        }

        private static string GetLicenseStatusText(string serialNumber, MasterNwLicenseStatus status)
        {
            // An empty serial number wins over any status, e.g. the status text "|0" shows no
            // license present.
            if (string.IsNullOrEmpty(serialNumber))
            {
                return Resources.Resources.NoNetworkLicensePresent;
            }
            switch (status)
            {
                case MasterNwLicenseStatus.Activated:
                    return Resources.Resources.NetworkLicenseActivated;
                case MasterNwLicenseStatus.Swapped:
                    return Resources.Resources.NetworkLicenseExported;
                case MasterNwLicenseStatus.Disabled:
                    return Resources.Resources.NetworkLicenseDisabled;
                // Any status other than the three listed is shown as not activated.
                default:
                    return Resources.Resources.Msg_LicenseNotActivated;
            }
        }

        private void FillProducts()
        {
            // Selection is remembered by application name, because the items are rebuilt and the
            // old ones no longer exist.
            string selected = m_productsListView.SelectedItems.Count > 0 ? m_productsListView.SelectedItems[0].Text : null;
            // BeginUpdate suppresses redrawing while every item is removed and added again.
            m_productsListView.BeginUpdate();
            m_productsListView.Items.Clear();
            if (m_products != null)
            {
                foreach (NetworkLicenseProductInfo product in m_products)
                {
                    // Columns are name, total, acquired, borrowed and unused; the tests' product
                    // with 5 total, 2 acquired and 1 borrowed shows 5, 2, 1, 2.
                    ListViewItem item = new ListViewItem(new[] { product.ApplicationName, product.TotalLicenses.ToString(),
                        product.AcquiredLicensesCount.ToString(), product.BorrowedLicensesCount.ToString(), product.UnusedLicenses.ToString() });
                    // FillDetails reads the product back from the Tag.
                    item.Tag = product;
                    m_productsListView.Items.Add(item);
                    item.Selected = product.ApplicationName == selected;
                }
            }
            m_productsListView.EndUpdate();
            // Refreshes the detail tabs for the restored selection, or clears them when nothing is
            // selected.
            FillDetails();
        }

        private void FillDetails()
        {
            // Only the first selected item is shown in the details.
            NetworkLicenseProductInfo product = m_productsListView.SelectedItems.Count > 0 ? (NetworkLicenseProductInfo)m_productsListView.SelectedItems[0].Tag : null;
            m_acquiredListView.Items.Clear();
            m_borrowedListView.Items.Clear();
            m_rentalListView.Items.Clear();
            if (product == null)
            {
                return;
            }
            foreach (AcquiredLicense license in product.AcquiredLicenses)
            {
                // Columns are user, client address, machine name and creation time.
                m_acquiredListView.Items.Add(new ListViewItem(new[] { license.UserName, license.ClientAddress, license.MachineName, license.CreationTime }));
            }
            // Borrowed licenses and rental subsets may be null, and then their tab stays empty.
            if (product.BorrowedLicenses != null)
            {
                foreach (BorrowedLicense license in product.BorrowedLicenses)
                {
                    // Dates are formatted with the current culture's short date pattern.
                    m_borrowedListView.Items.Add(new ListViewItem(new[] { license.LicenseSN, license.MachineName, license.UserName,
                        license.StartDate.ToShortDateString(), license.EndDate.ToShortDateString() }));
                }
            }
            if (product.Subsets != null)
            {
                foreach (LicenseSubset subset in product.Subsets)
                {
                    // A missing rental start or end date leaves its cell empty.
                    m_rentalListView.Items.Add(new ListViewItem(new[] { subset.Count.ToString(),
                        subset.RentalStartDate.HasValue ? subset.RentalStartDate.Value.ToShortDateString() : string.Empty,
                        subset.RentalEndDate.HasValue ? subset.RentalEndDate.Value.ToShortDateString() : string.Empty }));
                }
            }
        }

        /// <summary>
        /// Runs one master license operation; its failure, e.g. the activation server's refusal,
        /// is shown under the operation's own failure message.
        /// </summary>
        private void RunOperation(Func<string> operation, string failedMessage)
        {
            // The operation returns its success text, so the info box is shown only when the
            // operation returned normally.
            string doneMessage;
            try
            {
                doneMessage = operation();
            }
            catch (Exception ex)
            {
                Log.Error("[RunOperation] - " + failedMessage, ex);
                MessageHelper.ShowError(failedMessage + Environment.NewLine + ex.Message);
                return;
            }
            MessageHelper.ShowInfo(this, doneMessage);
        }

        private void OnProductSelected(object sender, EventArgs e)
        {
            FillDetails();
        }

        private void OnActivate(object sender, EventArgs e)
        {
            RunOperation(() =>
            {
                // The trimmed text box value is sent, which may be a number typed by the user
                // rather than the reported one.
                m_serverLink.Activate(m_serialNumberTxtBox.Text.Trim(), m_settings.ConnectionSettings);
                return Resources.Resources.Msg_NetworkLicenseActivated;
            }, Resources.Resources.Msg_MasterNwLicenseActivationFailed);
        }

        private void OnImport(object sender, EventArgs e)
        {
            // Cancelling the file dialog runs no operation and shows no message.
            if (m_openFileDialog.ShowDialog(this) != DialogResult.OK)
            {
                return;
            }
            RunOperation(() =>
            {
                m_serverLink.ImportAndActivate(m_openFileDialog.FileName, m_settings.ConnectionSettings);
                return Resources.Resources.Msg_NetworkLicenseImportedAndActivated;
            }, Resources.Resources.Msg_MasterNwLicenseImportFailed);
        }

        private void OnExport(object sender, EventArgs e)
        {
            if (m_saveFileDialog.ShowDialog(this) != DialogResult.OK)
            {
                return;
            }
            RunOperation(() =>
            {
                m_serverLink.Export(m_saveFileDialog.FileName, m_settings.ConnectionSettings);
                // The chosen file name is formatted into the success message.
                return string.Format(Resources.Resources.Msg_NetworkLicenseExported, m_saveFileDialog.FileName);
            }, Resources.Resources.Msg_MasterNwLicenseExportFailed);
        }

        private void OnUpdateLicense(object sender, EventArgs e)
        {
            RunOperation(() =>
            {
                m_serverLink.LicenseUpdate(m_settings.ConnectionSettings);
                return Resources.Resources.Msg_NwLicenseUpdateSuccedded;
            }, Resources.Resources.Msg_MasterNwLicenseUpdateFailed);
        }

        /// <summary>
        /// After OK the service is polled anew with the new address and connection settings.
        /// </summary>
        private void OnSettings(object sender, EventArgs e)
        {
            // The dialog is disposed after closing; on Cancel the current link keeps running.
            using (SettingsForm form = new SettingsForm(m_settings))
            {
                if (form.ShowDialog(this) == DialogResult.OK)
                {
                    // The old link is closed before the new one starts polling.
                    m_serverLink.Close();
                    StartServerLink();
                }
            }
        }

        private void OnExit(object sender, EventArgs e)
        {
            Close();
        }

        private void OnFormClosed(object sender, FormClosedEventArgs e)
        {
            // Closing the link stops its polling once the window is gone.
            m_serverLink.Close();
        }
    }
}
