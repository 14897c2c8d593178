/*
 * Holds one granted license seat: the client endpoint, application, license ID, version, user and
 * machine, all fixed when the object is built, plus a last-confirmation time that can change.
 * ConfirmLicense resets that time. Expired turns true once more than LicenseExpireTimeout
 * milliseconds pass since construction or the latest confirmation, so a holder must keep
 * confirming to stay unexpired.
 */
using System;
using System.Net;
using log4net;

namespace RALDERIO.LicenseServer
{
    internal class ClientLicense
    {
        private readonly IPEndPoint m_clientEndPoint;
        private readonly string m_applicationName;
        private readonly string m_licenseID;
        private readonly string m_appVersion;
        private readonly string m_user;
        private readonly string m_machineName;
        private readonly DateTime m_creationTime;

        /// <summary>
        /// Holds DateTime.Now ticks (100 ns units). Only the constructor and ConfirmLicense write
        /// it.
        /// </summary>
        private long m_lastConfirmTime;
        /// <summary>
        /// In milliseconds, because Expired compares it with TotalMilliseconds, so a seat lasts 10
        /// seconds without confirmation.
        /// </summary>
        private const int LicenseExpireTimeout = 10000;

        private static readonly ILog Log = LogManager.GetLogger(typeof(ClientLicense));

        public ClientLicense(IPEndPoint clientEndPoint, string applicationName, string licenseID, string appVersion, string user, string machineName)
        {
            // This line calls members on clientEndPoint and licenseID, so a null for either throws
            // before any field is set.
            Log.Debug("[ClientLicense] - IP: " + clientEndPoint.Address.ToString() + "; appName: " + applicationName + "; licId: " + licenseID.ToString() + "; appVersion: " + appVersion);
            m_clientEndPoint = clientEndPoint;
            m_applicationName = applicationName;
            m_licenseID = licenseID;
            m_appVersion = appVersion;
            m_user = user;
            m_machineName = machineName;
            m_lastConfirmTime = DateTime.Now.Ticks;
            m_creationTime = DateTime.Now;
        }

        /// <summary>
        /// Secures license from being revoked.
        /// </summary>
        public void ConfirmLicense()
        {
            m_lastConfirmTime = DateTime.Now.Ticks;
        }

        /// <summary>
        /// Returns only the license ID. LicenseDispatcher.GetLicense sends this string back to the
        /// client as its response.
        /// </summary>
        public override string ToString()
        {
            return m_licenseID;
        }

        public IPEndPoint ClientEndPoint
        {
            get { return m_clientEndPoint; }
        }
        public string ApplicationName
        {
            get { return m_applicationName; }
        }
        public string License
        {
            get{ return m_licenseID; }
        }
        public bool Expired
        {
            // Example: confirmed at t and read at t + 10.5 s gives 10500 ms > 10000, so true. At
            // exactly 10000 ms it is still false.
            get { return TimeSpan.FromTicks(DateTime.Now.Ticks - m_lastConfirmTime).TotalMilliseconds > LicenseExpireTimeout; }
        }
        public DateTime CreationTime
        {
            get{ return m_creationTime; }
        }
        public string Version
        {
            get{ return m_appVersion; }
        }
        public string UserName
        {
            get { return m_user; }
        }
        public string MachineName
        {
            get { return m_machineName; }
        }
    }
}
