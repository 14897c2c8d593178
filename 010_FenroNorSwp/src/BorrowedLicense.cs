/*
 * Holds the data of one licence borrowed from the master network licence: application, serial
 * number, machine, user, start and end of the loan, version and version interval. Every property
 * can be read and written, and no value is checked.
 */
using System;

namespace FenroNor.Swp
{
    /// <summary>
    /// A license borrowed from the master network license; kept (XML) in MasterNetworkLicenseData.
    /// </summary>
    public class BorrowedLicense
    {
        /// <summary>
        /// Leaves every property at its default, so the strings are null and the dates
        /// DateTime.MinValue.
        /// </summary>
        public BorrowedLicense()
        {
        }

        /// <summary>
        /// Copies each argument as it is, without checking that the start date lies before the end
        /// date.
        /// </summary>
        public BorrowedLicense(string applicationName, string licenseSN, string machineName, string userName,
                               DateTime startDate, DateTime endDate, string version, VersionsInterval versionsInterval)
        {
            ApplicationName = applicationName;
            LicenseSN = licenseSN;
            MachineName = machineName;
            UserName = userName;
            StartDate = startDate;
            EndDate = endDate;
            Version = version;
            VersionsInterval = versionsInterval;
        }

        public string ApplicationName { get; set; }

        public string LicenseSN { get; set; }

        public string MachineName { get; set; }

        public string UserName { get; set; }

        public DateTime StartDate { get; set; }

        public DateTime EndDate { get; set; }

        public string Version { get; set; }

        public VersionsInterval VersionsInterval { get; set; }
    }
}
