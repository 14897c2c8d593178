/*
 * Keeps a polled view of a license service on one host. A one-shot threading timer fires three
 * seconds after each refresh ends, posts a status request over HTTP, stores the master license
 * serial number, its status and the connectivity, and raises ServerLinkNotification with the
 * per-product list. Activate, ImportAndActivate, Export and LicenseUpdate each build a
 * communicator on the local license file, run its operation, send the resulting license data to
 * the service in a license-changed request and refresh immediately. Service calls serialise on one
 * shared lock, while each shared field has its own lock so UI and timer threads can read it.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Timers;
using FenroNor.PlantToolsCommon;
using FenroNor.Swp;
using log4net;
using System.IO;
using RALDERIO.LicenseManager.Resources;
using System.Threading;
using Timer = System.Threading.Timer;

namespace RALDERIO.LicenseManager
{
    /// <summary>
    /// Carries the product list from one refresh; LicensesList is null when the request failed or
    /// did not return 200, so handlers must check for null.
    /// </summary>
    public class ServerLinkEventArgs : EventArgs
    {
        private readonly List<NetworkLicenseProductInfo> m_licensesList;

        public ServerLinkEventArgs(List<NetworkLicenseProductInfo> licensesList)
        {
            m_licensesList = licensesList;
        }

        public List<NetworkLicenseProductInfo> LicensesList
        {
            get
            {
                return m_licensesList;
            }
        }
    }

    internal class ServerLink
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(ServerLink));

        //settings lock
        private readonly object m_connSettingsLocker = new object();

        /// <summary>
        /// Serialises every HTTP request and communicator operation; because Monitor locks are
        /// reentrant, the operations can call SendLicenseChangeNotification and Refresh while
        /// already holding it.
        /// </summary>
        private readonly object m_singleOperationLocker = new object();

        //close lock
        private readonly object m_closedLocker = new object();

        //connectivity status lock
        private readonly object m_connectivityStatusLocker = new object();

        //license status lock
        private readonly object m_networkLicenseStatusLocker = new object();
        private readonly object m_networkLicenseSNLocker = new object();
        private readonly object m_automaticLicenseCheckDoneLocker = new object();
        private readonly object m_checkLicenseAutomaticallyLocker = new object();
        /// <summary>
        /// Host of the polled service; GetLicenseServerUri combines it with ServerPort.
        /// </summary>
        private readonly string m_serverAddress;
        private const int ServerPort = 19801;
        /// <summary>
        /// Passed unchanged to every communicator; this class never sends requests to it itself.
        /// </summary>
        private readonly string m_ralderioServerAddress;
        private ConnectionSettings m_connSettings;
        /// <summary>
        /// Used as a one-shot timer: every Change call sets the period to Timeout.Infinite, and
        /// RefreshInternal re-arms it when it finishes.
        /// </summary>
        private readonly Timer m_refreshTimer;
        private const int RefreshTimerInterval = 3000;
        private bool m_closed;
        private ServerConnectivityStatus m_connectivityStatus;
        private MasterNwLicenseStatus m_networkLicenseStatus;
        private string m_networkLicenseSN;
        private string m_serviceHostName;
        private bool m_automaticLicenseCheckDone;
        private bool m_checkLicenseAutomatically;

        /// <summary>
        /// The first poll runs three seconds after construction on a thread-pool thread; until it
        /// completes, ConnectivityStatus holds the enum's default value.
        /// </summary>
        public ServerLink(string serverIp, string ralderioServerAddress, ConnectionSettings connectionSettings)
        {
            Log.Debug("[ServerLink] - ip: " + serverIp);

            m_serverAddress = serverIp;
            m_ralderioServerAddress = ralderioServerAddress;
            ConnectionSettings = connectionSettings;
            // A timer created without a due time does not fire until Change arms it on the next
            // line.
            m_refreshTimer = new Timer(OnRefreshTimer);

            m_refreshTimer.Change(RefreshTimerInterval, Timeout.Infinite);
        }

        /// <summary>
        /// Raised on whichever thread ran the refresh: a timer thread, the background renewal
        /// thread, or the caller of an operation. Handlers that touch controls therefore need to
        /// marshal to the UI thread.
        /// </summary>
        public event EventHandler<ServerLinkEventArgs> ServerLinkNotification;

        public ServerConnectivityStatus ConnectivityStatus
        {
            get
            {
                lock (m_connectivityStatusLocker)
                {
                    return m_connectivityStatus;
                }
            }
            set
            {
                lock (m_connectivityStatusLocker)
                {
                    m_connectivityStatus = value;
                }
            }
        }

        public MasterNwLicenseStatus NetworkLicenseStatus
        {
            get
            {
                lock (m_networkLicenseStatusLocker)
                {
                    return m_networkLicenseStatus;
                }
            }
            set
            {
                lock (m_networkLicenseStatusLocker)
                {
                    m_networkLicenseStatus = value;
                }
            }
        }

        public string NetworkLicenseSerialNumber
        {
            get
            {
                lock (m_networkLicenseSNLocker)
                {
                    return m_networkLicenseSN;
                }
            }
            set
            {
                lock (m_networkLicenseSNLocker)
                {
                    m_networkLicenseSN = value;
                }
            }
        }

        public string ServerAddress
        {
            get
            {
                return m_serverAddress;
            }
        }

        /// <summary>
        /// Fetched on first read and cached. If the request fails or does not return 200, the field
        /// stays empty, this read returns null or empty, and every later read repeats the request
        /// synchronously on the caller's thread.
        /// </summary>
        public string ServiceHostName
        {
            get
            {
                if (string.IsNullOrEmpty(m_serviceHostName))
                {
                    CheckServiceHostName();
                }

                return m_serviceHostName;
            }
        }

        /// <summary>
        /// The getter is private and hands out the result of Clone rather than the stored instance,
        /// so the renewal thread works on its own copy; null stays null.
        /// </summary>
        public ConnectionSettings ConnectionSettings
        {
            private get
            {
                lock (m_connSettingsLocker)
                {
                    return m_connSettings != null ? m_connSettings.Clone() : null;
                }
            }
            set
            {
                lock (m_connSettingsLocker)
                {
                    m_connSettings = value;
                }
            }
        }

        /// <summary>
        /// When true, the next timer tick starts one background renewal; later ticks skip it
        /// because AutomaticLicenseCheckDone remains true.
        /// </summary>
        public bool CheckLicenseAutomatically
        {
            get
            {
                lock (m_checkLicenseAutomaticallyLocker)
                {
                    return m_checkLicenseAutomatically;
                }
            }
            set
            {
                lock (m_checkLicenseAutomaticallyLocker)
                {
                    m_checkLicenseAutomatically = value;
                }
            }
        }

        #region Closed

        /// <summary>
        /// Read at the start of RefreshInternal, so a refresh that begins after Close returns
        /// without polling or re-arming the timer.
        /// </summary>
        private bool Closed
        {
            get
            {
                lock (m_closedLocker)
                {
                    return m_closed;
                }
            }
            set
            {
                lock (m_closedLocker)
                {
                    m_closed = value;
                }
            }
        }

        #endregion

        #region AutomaticLicenseCheckDone

        private bool AutomaticLicenseCheckDone
        {
            get
            {
                lock (m_automaticLicenseCheckDoneLocker)
                {
                    return m_automaticLicenseCheckDone;
                }
            }
            set
            {
                lock (m_automaticLicenseCheckDoneLocker)
                {
                    m_automaticLicenseCheckDone = value;
                }
            }
        }

        #endregion

        /// <summary>
        /// A refresh already running may still re-arm the timer; the tick that follows then returns
        /// early from RefreshInternal and does not re-arm it.
        /// </summary>
        internal void Close()
        {
            m_refreshTimer.Change(Timeout.Infinite, Timeout.Infinite);

            Closed = true;
        }

        /// <summary>
        /// Renews the existing license file. Like the other operations, it refuses to run unless
        /// the last poll located the service and throws the unreachable message instead.
        /// </summary>
        internal void LicenseUpdate(ConnectionSettings connectionSettings)
        {
            if (ConnectivityStatus != ServerConnectivityStatus.ServerLocated)
            {
                throw new Exception(Resources.Resources.LicensesServiceUnreachable);
            }

            lock (m_singleOperationLocker)
            {
                string networkLicensePath = GetNetworkLicenseFileName();

                MasterNetworkLicensePTSCommunicator communicator = new MasterNetworkLicensePTSCommunicator(
                    m_ralderioServerAddress, networkLicensePath, connectionSettings);

                // The resulting LicenseData is sent to the polled service in a license-changed
                // request; a failure there throws out of this method before Refresh runs.
                communicator.LicenseCheck();

                SendLicenseChangeNotification(communicator.LicenseData);

                // Cancels the pending tick and polls at once so listeners see the new state
                // without waiting up to three seconds.
                Refresh();
            }
        }

        internal string ImportAndActivate(string importPath, ConnectionSettings connectionSettings)
        {
            if (ConnectivityStatus != ServerConnectivityStatus.ServerLocated)
            {
                throw new Exception(Resources.Resources.LicensesServiceUnreachable);
            }

            lock (m_singleOperationLocker)
            {
                string networkLicensePath = GetNetworkLicenseFileName();

                MasterNetworkLicensePTSCommunicator communicator = new MasterNetworkLicensePTSCommunicator(
                    m_ralderioServerAddress, networkLicensePath, connectionSettings);

                communicator.ImportAndActivate(importPath);

                // The serial number is read before notifying, so it is returned to the caller only
                // after both the notification and the refresh succeed.
                string sn = communicator.SerialNumber;

                SendLicenseChangeNotification(communicator.LicenseData);

                Refresh();

                return sn;
            }
        }

        internal void Export(string exportPath, ConnectionSettings connectionSettings)
        {
            if (ConnectivityStatus != ServerConnectivityStatus.ServerLocated)
            {
                throw new Exception(Resources.Resources.LicensesServiceUnreachable);
            }

            lock (m_singleOperationLocker)
            {
                string networkLicensePath = GetNetworkLicenseFileName();

                MasterNetworkLicensePTSCommunicator communicator = new MasterNetworkLicensePTSCommunicator(
                    m_ralderioServerAddress, networkLicensePath, connectionSettings);

                communicator.Export(exportPath);

                SendLicenseChangeNotification(communicator.LicenseData);

                Refresh();
            }
        }

        internal void Activate(string serialNumber, ConnectionSettings connectionSettings)
        {
            if (ConnectivityStatus != ServerConnectivityStatus.ServerLocated)
            {
                throw new Exception(Resources.Resources.LicensesServiceUnreachable);
            }

            lock (m_singleOperationLocker)
            {
                string networkLicensePath = GetNetworkLicenseFileName();

                MasterNetworkLicensePTSCommunicator communicator = new MasterNetworkLicensePTSCommunicator(
                    m_ralderioServerAddress, networkLicensePath, connectionSettings);

                communicator.Activate(serialNumber);

                SendLicenseChangeNotification(communicator.LicenseData);

                Refresh();
            }
        }

        /// <summary>
        /// Stops the pending tick before polling synchronously on the caller's thread;
        /// RefreshInternal re-arms the timer when it finishes, so the three-second interval
        /// restarts from now.
        /// </summary>
        private void Refresh()
        {
            m_refreshTimer.Change(Timeout.Infinite, Timeout.Infinite);

            RefreshInternal();
        }

        /// <summary>
        /// Polls the service once, updates the serial number, status and connectivity, raises the
        /// notification and re-arms the timer. Any failure marks the service unreachable and sends
        /// a null list instead of throwing, so the timer thread never sees an exception.
        /// </summary>
        private void RefreshInternal()
        {
            if (Closed)
            {
                return;
            }

            ServerLinkEventArgs linkArgs;

            lock (m_singleOperationLocker)
            {
                try
                {
                    GetProductsLicensesStatusPLSRequest request = new GetProductsLicensesStatusPLSRequest();
                    // Sends a RequestVersion header with the value "1" alongside the status
                    // request.
                    Dictionary<string, string> customHeaderItems = new Dictionary<string, string>
                                                                    {
                                                                        {
                                                                            "RequestVersion",
                                                                            1.ToString()
                                                                            }
                                                                        };
                    HttpWebRequest hwr = HttpRequestHelper.PrepareHttpRequest(GetLicenseServerUri(), request,
                                                                               customHeaderItems);

                    // HttpWebRequest throws WebException for error status codes, so those reach
                    // the catch block; the else branch below only sees other non-error codes such
                    // as 204.
                    using (HttpWebResponse response = (HttpWebResponse)hwr.GetResponse())
                    {
                        int code = (int)response.StatusCode;

                        if (code == 200)
                        {
                            string buffer;
                            using (StreamReader sr = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                            {
                                buffer = sr.ReadToEnd();
                            }

                            GetProductsLicensesStatusPLSResponse responseClass = new GetProductsLicensesStatusPLSResponse(buffer);
                            // The serial number and status are stored before connectivity, so
                            // ServerLocated is set only once the reply has parsed; a parse
                            // exception goes to the catch and marks the service unreachable.
                            NetworkLicenseSerialNumber = responseClass.MasterNetworkLicese;
                            NetworkLicenseStatus = responseClass.MasterNetworkLiceseStatus;

                            linkArgs = new ServerLinkEventArgs(responseClass.ProductsLicensesInfo);
                            ConnectivityStatus = ServerConnectivityStatus.ServerLocated;
                        }
                        else
                        {
                            ConnectivityStatus = ServerConnectivityStatus.ServerUnreachable;

                            linkArgs = new ServerLinkEventArgs(null);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Log.Error("[RefreshInternal] - exception", ex);

                    ConnectivityStatus = ServerConnectivityStatus.ServerUnreachable;

                    linkArgs = new ServerLinkEventArgs(null);
                }
            }

            // With no subscribers the refresh still updates the properties but nothing is raised.
            if (ServerLinkNotification != null)
            {
                ServerLinkNotification(this, linkArgs);
            }

            // Re-armed only after the poll and the handlers finish, so polls never overlap and the
            // interval is measured from the end of each poll.
            m_refreshTimer.Change(RefreshTimerInterval, Timeout.Infinite);
        }

        /// <summary>
        /// Requests the service's host name and caches it in m_serviceHostName. Every error is
        /// logged and swallowed, leaving the cached value unchanged.
        /// </summary>
        private void CheckServiceHostName()
        {
            try
            {
                lock (m_singleOperationLocker)
                {
                    GetServiceHostNamePLSRequest request = new GetServiceHostNamePLSRequest();
                    HttpWebRequest hwr = HttpRequestHelper.PrepareHttpRequest(GetLicenseServerUri(), request, null);

                    using (HttpWebResponse response = (HttpWebResponse)hwr.GetResponse())
                    {
                        int code = (int)response.StatusCode;

                        if (code == 200)
                        {
                            string buffer;
                            using (StreamReader sr = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                            {
                                buffer = sr.ReadToEnd();
                            }

                            GetServiceHostNamePLSResponse responseClass = new GetServiceHostNamePLSResponse(buffer);
                            m_serviceHostName = responseClass.HostName;

                            Log.Info("[CheckServiceHostName] - service host name: " + m_serviceHostName);
                        }
                        else
                        {
                            Log.Debug("[CheckServiceHostName] - error: " + response.StatusCode);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("[CheckServiceHostName] - exception", ex);
            }
        }

        /// <summary>
        /// Tells the service that the license data changed. A non-200 success code becomes an
        /// exception with the internal-error text plus the status description. A WebException is
        /// rethrown with the unreachable text for ConnectFailure and the internal-error text
        /// otherwise, keeping the original as the inner exception.
        /// </summary>
        private void SendLicenseChangeNotification(MasterNetworkLicenseData licenseData)
        {
            try
            {
                lock (m_singleOperationLocker)
                {
                    LicenseChangedNotificationPLSRequest request = new LicenseChangedNotificationPLSRequest(licenseData);
                    HttpWebRequest hwr = HttpRequestHelper.PrepareHttpRequest(GetLicenseServerUri(), request, null);

                    using (HttpWebResponse response = (HttpWebResponse)hwr.GetResponse())
                    {
                        int code = (int)response.StatusCode;

                        if (code != 200)
                        {
                            Log.Debug("[SendLicenseChangeNotification] - error: " + response.StatusCode
                                + " " + response.StatusDescription);

                            string message = Resources.Resources.Msg_NwLicenseServerInternalError;
                            if (!string.IsNullOrEmpty(response.StatusDescription))
                            {
                                message += "\n" + response.StatusDescription;
                            }

                            // This is a plain Exception rather than a WebException, so it passes
                            // the catch below unchanged.
                            throw new Exception(message);
                        }
                    }
                }
            }
            catch (WebException ex)
            {
                Log.Error("[LicenseUpdate] - web exception", ex);

                if (ex.Status == WebExceptionStatus.ConnectFailure)
                {
                    throw new Exception(Resources.Resources.LicensesServiceUnreachable, ex);
                }
                throw new Exception(Resources.Resources.Msg_NwLicenseServerInternalError, ex);
            }
        }

        /// <summary>
        /// With CommonDocuments at C:\Users\Public\Documents this gives
        /// C:\Users\Public\Documents\RALDERIO\ObdeVex\license.lic; Path.Combine accepts the
        /// trailing separator in the folder part.
        /// </summary>
        private static string GetNetworkLicenseFileName()
        {
            string path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments),
                @"RALDERIO\ObdeVex\");

            string path1 = Path.Combine(path, "license.lic");

            return path1;
        }

        private string GetLicenseServerUri()
        {
            return String.Format("http://{0}:{1}/NetworkLicense/", m_serverAddress, ServerPort);
        }

        /// <summary>
        /// Renews on a background thread so the timer thread is not held by a slow vendor call.
        /// Skipped when the service is unreachable or no license file exists; a renewal is
        /// attempted only when the file's status is Activated.
        /// </summary>
        private void AutomaticLicenseCheck(ConnectionSettings connectionSettings)
        {
            // Uses the connectivity from the poll that OnRefreshTimer ran just before calling
            // here.
            if (ConnectivityStatus != ServerConnectivityStatus.ServerLocated)
            {
                return;
            }

            Thread trd = new Thread(() =>
                {
                    MasterNetworkLicensePTSCommunicator communicator = null;

                    try
                    {
                        Log.Debug( "[AutomaticLicenseCheck] - enter");

                        // The lock covers only locating the file and building the communicator;
                        // LicenseCheck runs outside it, so polls and operations can proceed during
                        // a renewal.
                        lock (m_singleOperationLocker)
                        {
                            string networkLicensePath = GetNetworkLicenseFileName();

                            if (!File.Exists(networkLicensePath))
                            {
                                // Returning here still runs the finally block, but communicator is
                                // null, so no notification or refresh follows.
                                return;
                            }

                            communicator = new MasterNetworkLicensePTSCommunicator(
                                m_ralderioServerAddress, networkLicensePath, connectionSettings);
                        }

                        if (communicator.Status == MasterNwLicenseStatus.Activated)
                        {
                            communicator.LicenseCheck();
                        }
                    }
                    catch (Exception ex)
                    {
                        Log.Error("[AutomaticLicenseCheck] - exception", ex);
                    }
                    finally
                    {
                        try
                        {
                            // The notification is sent even when LicenseCheck threw, as long as
                            // the communicator was built, so the service gets the file's current
                            // data and a fresh poll follows.
                            if (communicator != null)
                            {
                                lock (m_singleOperationLocker)
                                {
                                    SendLicenseChangeNotification(communicator.LicenseData);
                                    Refresh();
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            Log.Error("[AutomaticLicenseCheck] - finally exception", ex);
                        }

                        Log.Debug( "[AutomaticLicenseCheck] - leave");
                    }
                });

            // A failed Start is only logged; AutomaticLicenseCheckDone is already true, so no
            // retry happens.
            try
            {
                trd.Start();
            }
            catch (Exception ex)
            {
                Log.Error("[AutomaticLicenseCheck] - exception", ex);
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread each time the one-shot timer fires.
        /// </summary>
        private void OnRefreshTimer(object sender)
        {
            RefreshInternal();

            if (CheckLicenseAutomatically && !AutomaticLicenseCheckDone)
            {
                // The flag is set before the renewal thread starts; RefreshInternal has already
                // re-armed the timer, and setting it first keeps the next tick from starting a
                // second renewal.
                AutomaticLicenseCheckDone = true;

                // The private getter supplies a cloned snapshot, so later assignments to
                // ConnectionSettings do not affect the running renewal.
                AutomaticLicenseCheck(ConnectionSettings);
            }
        }
    }
}
