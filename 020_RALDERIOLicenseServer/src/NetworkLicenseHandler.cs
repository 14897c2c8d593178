/*
 * Owns the master license data kept in license.lic in a fixed folder under the common documents
 * directory. It loads that data, changes it, and writes it back with Save. After construction,
 * each access to the data takes one lock. The collection properties return read-only wrappers over
 * the live lists. Borrowed licenses are added, removed by serial number, and dropped by end date
 * here. LicenseChanged is raised after merges, reloads and expirations so that listeners can
 * refresh.
 */
using System;
using System.IO;
using FenroNor.Swp;

using System.Collections.Generic;
using System.Collections.ObjectModel;
using log4net;

namespace RALDERIO.LicenseServer
{
    internal class NetworkLicenseHandler
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(NetworkLicenseHandler));
        /// <summary>
        /// Replaced as a whole by MergeLicenseDataFromMonitorApp and ReloadLicenseFile. Reads take
        /// m_networkLicenseDataLocker, so each sees either the old object or the new one.
        /// </summary>
        private MasterNetworkLicenseData m_networkLicenseData;
        private readonly string m_networkLicenseFileName;
        private readonly object m_networkLicenseDataLocker = new object();

        public NetworkLicenseHandler()
        {
            string networkLicenseDir;
            try
            {
                // Creates the folder if it is missing. Any failure falls back to the common
                // application data folder, which is used directly without a subfolder.
                networkLicenseDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), 
                                           @"RALDERIO\RALDERIOLicenseManager\");
                if (!Directory.Exists(networkLicenseDir))
                {
                    Directory.CreateDirectory(networkLicenseDir);
                }
            }
            catch(Exception e)
            {
                Log.Error("[InitializeLicense] - exception: ", e);
                networkLicenseDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
            }

            m_networkLicenseFileName = Path.Combine(networkLicenseDir, "license.lic");
            if (File.Exists(m_networkLicenseFileName))
            {
                // A null result is treated the same as a missing file by the next block.
                m_networkLicenseData = MasterNetworkLicenseData.LoadFromFile(m_networkLicenseFileName);
            }

            //if no valid masterlicense file then create a dummy license file
            if (m_networkLicenseData == null)
            {
                m_networkLicenseData = new MasterNetworkLicenseData();
                if (!m_networkLicenseData.SaveToFile(m_networkLicenseFileName))
                {
                    // Throws rather than continue with fresh data that could not be written to the
                    // file.
                    throw (new Exception("Failed to create license file: " + m_networkLicenseFileName));
                }
            }
        }

        public event EventHandler<EventArgs> LicenseChanged;

        public MasterNwLicenseStatus Status
        {
            get
            {
                lock (m_networkLicenseDataLocker)
                {
                    return m_networkLicenseData.Status;
                }
            }
        }
        public ReadOnlyCollection<ProductData> NetworkLicensedProducts
        {
            get
            {
                lock (m_networkLicenseDataLocker)
                {
                    // AsReadOnly wraps the live Products list. The wrapper shows later changes to
                    // that list, but not a replacement of m_networkLicenseData, and callers walk
                    // it outside this lock.
                    return m_networkLicenseData.Products.AsReadOnly();
                }
            }
        }

        public ReadOnlyCollection<BorrowedLicense> BorrowedLicenses
        {
            get
            {
                lock (m_networkLicenseDataLocker)
                {
                    // Returns null, not an empty collection, when no borrowed list exists. The
                    // LicenseDispatcher callers check for this.
                    if (m_networkLicenseData.BorrowedLicenses != null)
                    {
                        return m_networkLicenseData.BorrowedLicenses.AsReadOnly();
                    }
                }
                return null;
            }
        }
        public string MasterSerialNumber
        {
            get
            {
                lock (m_networkLicenseDataLocker)
                {
                    return m_networkLicenseData.SerialNumber;
                }
            }
        }
        public string NetworkLicenseFileName
        {
            get
            {
                return m_networkLicenseFileName;
            }
        }

        /// <summary>
        /// Adopts licData as the new master data but keeps the server's own borrowed list, by
        /// writing that list over the one in licData first. Serials named in
        /// BorrowedLicensesToReset are then removed from the kept list, and the reset list is
        /// cleared before Save.
        /// </summary>
        internal void MergeLicenseDataFromMonitorApp(MasterNetworkLicenseData licData)
        {
            lock (m_networkLicenseDataLocker)
            {
                licData.BorrowedLicenses = m_networkLicenseData.BorrowedLicenses;
                m_networkLicenseData = licData;

                //remove borrowed licenses
                if (licData.BorrowedLicensesToReset != null)
                {
                    foreach (string sn in licData.BorrowedLicensesToReset)
                    {
                        // RemoveBorrowedLicense takes the same lock this thread already holds,
                        // which is allowed because the lock is reentrant.
                        RemoveBorrowedLicense(sn);
                    }
                    licData.BorrowedLicensesToReset = null;
                }
            }
            // Save and the event run after the lock is released. Save takes the lock again on its
            // own.
            Save();
            if (LicenseChanged != null)
            {
                LicenseChanged.Invoke(this, new EventArgs());
            }
        }

        /// <summary>
        /// Does nothing, and raises no event, when the file is missing. Otherwise all data in
        /// memory, borrowed licenses included, is replaced by the file's contents.
        /// </summary>
        internal void ReloadLicenseFile()
        {
            //reload default license file
            if (File.Exists(m_networkLicenseFileName))
            {
                lock (m_networkLicenseDataLocker)
                {
                    m_networkLicenseData = MasterNetworkLicenseData.LoadFromFile(m_networkLicenseFileName);
                }
                if (LicenseChanged != null)
                {
                    LicenseChanged.Invoke(this, new EventArgs());
                }
            }
        }

        /// <summary>
        /// Creates the list on first use. It appends without checking for an entry with the same
        /// serial and does not save; LicenseDispatcher.BorrowLicense calls Save right after.
        /// </summary>
        internal void AddBorrowedLicense(BorrowedLicense borrowedLicenseData)
        {
            lock (m_networkLicenseDataLocker)
            {
                if (m_networkLicenseData.BorrowedLicenses == null)
                {
                    m_networkLicenseData.BorrowedLicenses = new List<BorrowedLicense>();
                }
                m_networkLicenseData.BorrowedLicenses.Add(borrowedLicenseData);
            }
        }
        internal bool RemoveBorrowedLicense(string licenseSN)
        {
            lock (m_networkLicenseDataLocker)
            {
                if (m_networkLicenseData.BorrowedLicenses != null)
                {
                    foreach (BorrowedLicense borrowedLicense in m_networkLicenseData.BorrowedLicenses)
                    {
                        // Compares serials ignoring case. Only the first match is removed, and
                        // returning right after Remove stops the foreach from going on over the
                        // changed list. This method does not save.
                        if (borrowedLicense.LicenseSN.Equals(licenseSN, StringComparison.OrdinalIgnoreCase))
                        {
                            m_networkLicenseData.BorrowedLicenses.Remove(borrowedLicense);
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        internal void CheckBorrowedLicensesForExpiration()
        {
            lock (m_networkLicenseDataLocker)
            {
                if (m_networkLicenseData.BorrowedLicenses != null)
                {
                    //collect rental licenses that are ready to expire
                    List<BorrowedLicense> borrowedToRemove = new List<BorrowedLicense>();
                    // Candidates are collected first and removed in a second loop, because
                    // removing inside this foreach would break enumeration. Example: an EndDate of
                    // day D at midnight is kept through day D and removed by the first check on
                    // day D+1.
                    foreach (BorrowedLicense brl in m_networkLicenseData.BorrowedLicenses)
                    {
                        if (brl.EndDate < DateTime.Now.Date)
                        {
                            borrowedToRemove.Add(brl);
                        }
                    }

                    //remove these license
                    if (borrowedToRemove.Count > 0)
                    {
                        foreach (BorrowedLicense brl in borrowedToRemove)
                        {
                            Log.Debug("[CheckBorrowedLicensesForExpiration] - about to remove license: " + brl.LicenseSN);
                            m_networkLicenseData.BorrowedLicenses.Remove(brl);
                        }
                        // Saves and raises LicenseChanged only when something was removed. Both
                        // happen inside the lock, and Save re-enters it.
                        Save();
                        if (LicenseChanged != null)
                        {
                            LicenseChanged.Invoke(this, new EventArgs());
                        }
                    }
                }
            }
        }

        internal void Save()
        {
            lock (m_networkLicenseDataLocker)
            {
                // Writes the whole current data object, borrowed licenses included, to the file
                // the constructor chose, under the lock so that a replacement of the data cannot
                // happen mid-write.
                m_networkLicenseData.SaveToFile(m_networkLicenseFileName);
            }
        }
    }
}
