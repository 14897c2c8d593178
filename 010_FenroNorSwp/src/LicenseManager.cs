/*
 * Keeps a product license in two encrypted copies: a file holding the XML-serialized LicenseData
 * and a registry value holding its pipe-delimited string form. InitInternal loads both, prefers
 * the file copy, adjusts trial, rental and version state, and writes both copies back through
 * SaveLicenseInfo, as every later change does. Permission and validity properties choose between
 * three sources in a fixed order: a borrowed license recorded inside LicenseData, a network
 * license held by NetworkLicenseAcquirer, or the local license status. Activation, swap import,
 * borrowing, returning and license-info refresh talk to HTTP servers and turn the status codes
 * they get back into SwpException messages. Init, or the constructor that takes arguments, must
 * run before the other members, because nearly all of them read the shared license field.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;
using log4net.Config;
using Microsoft.Win32;
using FenroNor.PlantToolsCommon;
using FenroNor.Swp.Resources;

using ExecutionTimeLogger = FenroNor.PlantToolsCommon.ExecutionTimeLogger;

namespace FenroNor.Swp
{
    /// <summary>
    /// Exposed to COM under a fixed GUID. COM creation goes through the parameterless constructor,
    /// which leaves the object uninitialized until Init is called.
    /// </summary>
    [ComVisible(true)]
    [Guid("40757F67-7CB3-45DF-8661-F7F78E3739D5")]
    public class LicenseManager : ILicenseManager, IDisposable
    {
        /// <summary>
        /// License record that exists in two forms. XmlSerializer writes all public read/write
        /// properties to the license file, while GetAsString and FromString produce a compact '|'
        /// string for the registry copy. Any property added here reaches the file automatically,
        /// but it reaches the registry string only if it is also added to both GetAsString and
        /// FromString.
        /// </summary>
        [Serializable]
        public class LicenseData
        {
            /// <summary>
            /// Compared with the product name given to Init and InitializeLicense. A loaded copy
            /// whose name differs is discarded, so one license file cannot serve another product.
            /// </summary>
            public string ProductName
            {
                get { return this.productName; }
                set { this.productName = value; }
            }

            /// <summary>
            /// Local serial number. DoNormalActivation and SetLicense set it from the request code,
            /// and ImportLicense rejects an imported license whose value fails LicensePattern's
            /// format check.
            /// </summary>
            public string ProductSN
            {
                get { return this.productSN; }
                set { this.productSN = value; }
            }

            /// <summary>
            /// Holds the text of the RequestCode sent at the last activation. SetLicense rebuilds a
            /// RequestCode from this text when the license is imported on another machine.
            /// </summary>
            public string ProductRC
            {
                get { return this.productRC; }
                set { this.productRC = value; }
            }

            /// <summary>
            /// Holds the text of the ActivationCode the server returned. It travels with an
            /// exported license and is sent back inside a SwappedActivationServerRequest when that
            /// license is imported.
            /// </summary>
            public string ProductAC
            {
                get { return this.productAC; }
                set { this.productAC = value; }
            }

            /// <summary>
            /// InitializeLicense resets it to 0, and the obsolete TrialUsesLeft subtracts it from
            /// TrialTotalUses; nothing in this class increments it.
            /// </summary>
            public int ProductRuns
            {
                get { return this.productRuns; }
                set { this.productRuns = value; }
            }

            /// <summary>
            /// Drives most decisions in the manager. InitInternal can move Trial to TrialExpired
            /// and Active to RentalExpired, exporting sets Swapped, and a server response can set
            /// Disabled.
            /// </summary>
            public ProductStatus ProductStatus
            {
                get { return this.status; }
                set { this.status = value; }
            }

            /// <summary>
            /// The trial day count runs from this UTC moment. A value of DateTime.MinValue at
            /// startup expires the trial at once, and a value more than two hours in the future
            /// does too.
            /// </summary>
            public DateTime InstallUtcDateTime
            {
                get { return this.installed; }
                set { this.installed = value; }
            }

            /// <summary>
            /// Stamped with the current UTC time on every Init before saving. A stored value more
            /// than two hours ahead of the clock expires a running trial.
            /// </summary>
            public DateTime LastUsageUtcDateTime
            {
                get { return this.lastUsage; }
                set { this.lastUsage = value; }
            }

            /// <summary>
            /// DateTime.MinValue means no expiration date is known; DateTimeUtils.IsMinDateTime
            /// checks for that before any date text is shown.
            /// </summary>
            public DateTime ExpirationDate
            {
                get { return this.expirationDate; }
                set { this.expirationDate = value; }
            }

            /// <summary>
            /// Ensures the expiration notice appears only once per expiration date. It is reset to
            /// false whenever a server response brings a different ExpirationDate.
            /// </summary>
            public bool ExpirationDateInfoShown
            {
                get { return this.expirationDateInfoShown; }
                set { this.expirationDateInfoShown = value; }
            }

            /// <summary>
            /// Null when the server gave no rental start. The rental window is checked only when
            /// this and RentalEndDate both have values.
            /// </summary>
            public DateTime? RentalStartDate
            {
                get { return this.rentalStartDate; }
                set { this.rentalStartDate = value; }
            }

            public DateTime? RentalEndDate
            {
                get { return this.rentalEndDate; }
                set { this.rentalEndDate = value; }
            }

            /// <summary>
            /// Lower bound of the product versions this license covers. It is passed to
            /// VersionsInterval.IsVersionValid together with HighestVersion; an empty value is
            /// written as a bare token.
            /// </summary>
            public string LowestVersion
            {
                get { return this.lowestVersion; }
                set { this.lowestVersion = value; }
            }

            public string HighestVersion
            {
                get { return this.highestVersion; }
                set { this.highestVersion = value; }
            }

            public string LowestVersionDescription
            {
                get { return this.lowestVersionDescription; }
                set { this.lowestVersionDescription = value; }
            }

            public string HighestVersionDescription
            {
                get { return this.highestVersionDescription; }
                set { this.highestVersionDescription = value; }
            }

            /// <summary>
            /// Non-null means the machine is running on a license borrowed from a network server.
            /// The borrowed license then takes precedence over the network and local license in
            /// every permission property.
            /// </summary>
            public BorrowedLicenseData BorrowedLicense
            {
                get { return this.borrowedLicenseData; }
                set { this.borrowedLicenseData = value; }
            }

            /// <summary>
            /// Length of the trial in days. InitializeLicense sets it, and InitInternal subtracts
            /// the whole days elapsed since InstallUtcDateTime from it.
            /// </summary>
            public int TotalTrialDays
            {
                get { return this.totalTrialDays; }
                set { this.totalTrialDays = value; }
            }

            /// <summary>
            /// Splits the registry string into fields, so no stored value may contain '|'; a value
            /// that did would shift every field after it when FromString reads it back.
            /// </summary>
            private const char DataSeparator = '|';
            /// <summary>
            /// Separates the ten members of a borrowed license inside its single BORROWED field, so
            /// those members must not contain ','.
            /// </summary>
            private const char ListSeparator = ',';
            /// <summary>
            /// Prefix tokens that tag the optional fields from index 10 on. Because each field
            /// carries its own tag, FromString accepts them in any order and ignores any it does
            /// not know.
            /// </summary>
            private const string RentalStartToken = "RSD";
            private const string RentalEndToken = "RED";
            private const string BorrowedLicenseToken = "BORROWED";
            private const string TrialToken = "TRIAL";
            private const string LowestVersionToken = "LV";
            private const string HighestVersionToken = "HV";
            /// <summary>
            /// LVD and HVD start with LV and HV, so FromString must test these two longer tokens
            /// before the shorter ones; otherwise an LVD field would be read as a lowest version
            /// beginning with "D".
            /// </summary>
            private const string LowestVersiontDescriptionToken = "LVD";
            private const string HighestVersiontDescriptionToken = "HVD";

            /// <summary>
            /// Backing fields. XmlSerializer reads and writes the public properties, not these
            /// private fields.
            /// </summary>
            private string productName;
            private string productSN;
            private string productRC;
            private string productAC;
            private int productRuns;
            private ProductStatus status;
            private DateTime installed;
            private DateTime lastUsage;
            private DateTime expirationDate;
            private bool expirationDateInfoShown;
            private DateTime? rentalStartDate;
            private DateTime? rentalEndDate;
            string lowestVersion;
            string highestVersion;
            string lowestVersionDescription;
            string highestVersionDescription;
            BorrowedLicenseData borrowedLicenseData;
            private int totalTrialDays;

            /// <summary>
            /// Parses the registry string form. The first six fields are required and positional,
            /// fields 6 to 9 are positional but optional, and every later field is matched by its
            /// token prefix. Conversion failures throw, and LoadLicenseFromRegistry catches them
            /// and returns null.
            /// </summary>
            public static LicenseData FromString(string str)
            {
                // Starts with default values, so any optional field the string lacks stays at
                // DateTime.MinValue, false, null or 0.
                LicenseData ret = new LicenseData();
                string[] pieces = str.Split(new char[] {DataSeparator});

                // Fewer than six pieces cannot hold name, serial number, the two codes, run count
                // and status. Example: "Prod|SN|RC|AC|3" splits into five pieces and throws.
                if (pieces.Length < 6)
                {
                    throw new ArgumentException("Invalid parameter");
                }

                // Example: "Prod|SN|RC|AC|3|1" yields ProductRuns 3 and ProductStatus
                // (ProductStatus)1, with no dates, no rental, no borrowed license and zero trial
                // days.
                ret.ProductName = pieces[0];
                ret.ProductSN = pieces[1];
                ret.ProductRC = pieces[2];
                ret.ProductAC = pieces[3];
                ret.ProductRuns = Convert.ToInt32(pieces[4]);
                // The status is stored as its integer value. A number with no matching
                // ProductStatus member is still cast without error, and it then matches no case in
                // the switches below.
                ret.ProductStatus = (ProductStatus) Convert.ToInt32(pieces[5]);

                //optional
                if (pieces.Length > 6)
                    ret.InstallUtcDateTime = DateTime.Parse(pieces[6]);

                //optional
                if (pieces.Length > 7)
                    ret.LastUsageUtcDateTime = DateTime.Parse(pieces[7]);

                //optional
                if (pieces.Length > 8)
                    ret.ExpirationDate = DateTime.Parse(pieces[8]);

                //optional
                if (pieces.Length > 9)
                    ret.ExpirationDateInfoShown = bool.Parse(pieces[9]);

                //optional
                if (pieces.Length > 10)
                {
                    // GetAsString always ends with a separator, so the last piece is empty or
                    // holds leftover NUL characters from decryption padding; either way it matches
                    // no token and is skipped.
                    for (int i = 10; i < pieces.Length; i++)
                    {
                        string stringValue = pieces[i];
                        // GetAsString writes the bare token when a value is missing, for example
                        // "RSD|". Substring then leaves an empty string, and the property keeps
                        // its null default.
                        if (stringValue.StartsWith(RentalStartToken))
                        {
                            stringValue = stringValue.Substring(RentalStartToken.Length);
                            if (!string.IsNullOrEmpty(stringValue))
                                ret.RentalStartDate = DateTime.Parse(stringValue);
                        }
                        else if (stringValue.StartsWith(RentalEndToken))
                        {
                            stringValue = stringValue.Substring(RentalEndToken.Length);
                            if (!string.IsNullOrEmpty(stringValue))
                                ret.RentalEndDate = DateTime.Parse(stringValue);
                        }
                        else if (stringValue.StartsWith(BorrowedLicenseToken))
                        {
                            stringValue = stringValue.Substring(BorrowedLicenseToken.Length);
                            if (!string.IsNullOrEmpty(stringValue))
                                ret.BorrowedLicense = BorrowedLicenseDataFromString(stringValue);
                        }
                        else if (stringValue.StartsWith(TrialToken))
                        {
                            stringValue = stringValue.Substring(TrialToken.Length);
                            if (!string.IsNullOrEmpty(stringValue))
                            {
                                int trialDays;
                                // Trial days are parsed leniently, unlike the other numeric and
                                // date fields. An unreadable value leaves TotalTrialDays at 0 and
                                // does not make the whole record fail.
                                if (int.TryParse(stringValue, out trialDays))
                                    ret.TotalTrialDays = trialDays;
                            }
                        }
                        else if (stringValue.StartsWith(LowestVersiontDescriptionToken))
                        {
                            stringValue = stringValue.Substring(LowestVersiontDescriptionToken.Length);
                            if (!string.IsNullOrEmpty(stringValue))
                                ret.LowestVersionDescription = stringValue;
                        }
                        else if (stringValue.StartsWith(HighestVersiontDescriptionToken))
                        {
                            stringValue = stringValue.Substring(HighestVersiontDescriptionToken.Length);
                            if (!string.IsNullOrEmpty(stringValue))
                                ret.HighestVersionDescription = stringValue;
                        }
                        else if (stringValue.StartsWith(LowestVersionToken))
                        {
                            stringValue = stringValue.Substring(LowestVersionToken.Length);
                            if (!string.IsNullOrEmpty(stringValue))
                                ret.LowestVersion = stringValue;
                        }
                        else if (stringValue.StartsWith(HighestVersionToken))
                        {
                            stringValue = stringValue.Substring(HighestVersionToken.Length);
                            if (!string.IsNullOrEmpty(stringValue))
                                ret.HighestVersion = stringValue;
                        }
                    }
                }
                // The result is not checked against the product name; the callers in the manager
                // do that.
                return ret;
            }

            /// <summary>
            /// Builds the registry string in the exact order FromString reads it. All ten
            /// positional fields and all eight token fields are always written, each followed by
            /// '|', including the last one. Dates and the boolean use the current culture's default
            /// text, and DateTime.Parse reads them back with the current culture, so a saved string
            /// parses reliably only under the same culture settings.
            /// </summary>
            public string GetAsString()
            {
                StringBuilder sb = new StringBuilder();
                sb.Append(productName);
                sb.Append(DataSeparator);
                sb.Append(productSN);
                sb.Append(DataSeparator);
                sb.Append(productRC);
                sb.Append(DataSeparator);
                sb.Append(productAC);
                sb.Append(DataSeparator);
                sb.Append(productRuns);
                sb.Append(DataSeparator);
                // Written as its integer value to match the Convert.ToInt32 cast in FromString.
                sb.Append((int) status);
                sb.Append(DataSeparator);
                sb.Append(InstallUtcDateTime);
                sb.Append(DataSeparator);
                sb.Append(LastUsageUtcDateTime);
                sb.Append(DataSeparator);
                sb.Append(ExpirationDate);
                sb.Append(DataSeparator);
                sb.Append(ExpirationDateInfoShown);
                sb.Append(DataSeparator);
                // The token is written even when the date is null, which keeps a fixed field
                // count. A bare token reads back as null.
                sb.Append(RentalStartToken);
                if (RentalStartDate != null)
                    sb.Append(RentalStartDate.Value);
                sb.Append(DataSeparator);
                sb.Append(RentalEndToken);
                if (RentalEndDate != null)
                    sb.Append(RentalEndDate.Value);
                sb.Append(DataSeparator);
                sb.Append(BorrowedLicenseToken);
                if (BorrowedLicense != null)
                    sb.Append(BorrowedLicenseDataToString(BorrowedLicense));
                sb.Append(DataSeparator);
                sb.Append(TrialToken);
                // Always written, so zero trial days appear as "TRIAL0" and read back as 0.
                sb.Append(TotalTrialDays);
                sb.Append(DataSeparator);
                sb.Append(LowestVersionToken);
                if (!string.IsNullOrEmpty(LowestVersion))
                    sb.Append(LowestVersion);
                sb.Append(DataSeparator);
                sb.Append(HighestVersionToken);
                if (!string.IsNullOrEmpty(HighestVersion))
                    sb.Append(HighestVersion);
                sb.Append(DataSeparator);
                sb.Append(LowestVersiontDescriptionToken);
                if (!string.IsNullOrEmpty(LowestVersionDescription))
                    sb.Append(LowestVersionDescription);
                sb.Append(DataSeparator);
                sb.Append(HighestVersiontDescriptionToken);
                if (!string.IsNullOrEmpty(HighestVersionDescription))
                    sb.Append(HighestVersionDescription);
                sb.Append(DataSeparator);
                string ret = sb.ToString();
                return ret;
            }

            /// <summary>
            /// Joins the borrowed-license members with ','. A null string member appends nothing,
            /// which leaves an empty slot between two commas. The dates are written in the current
            /// culture's default format, and BorrowedLicenseDataFromString reads them with
            /// DateTime.Parse.
            /// </summary>
            private static string BorrowedLicenseDataToString(BorrowedLicenseData data)
            {
                StringBuilder sb = new StringBuilder();
                sb.Append(data.License);
                sb.Append(ListSeparator);
                sb.Append(data.MasterNetworkLicense);
                sb.Append(ListSeparator);
                sb.Append(data.StartDate);
                sb.Append(ListSeparator);
                sb.Append(data.EndDate);
                sb.Append(ListSeparator);
                sb.Append(data.NetworkLicenseServerAddress);
                sb.Append(ListSeparator);
                sb.Append(data.Version);
                sb.Append(ListSeparator);
                sb.Append(data.LowestVersion);
                sb.Append(ListSeparator);
                sb.Append(data.HighestVersion);
                sb.Append(ListSeparator);
                sb.Append(data.LowestVersionDescription);
                sb.Append(ListSeparator);
                sb.Append(data.HighestVersionDescription);
                string ret = sb.ToString();
                return ret;
            }

            /// <summary>
            /// Reverses BorrowedLicenseDataToString. The first five members are required, and the
            /// rest are read by position. Empty slots come back as empty strings instead of null,
            /// which the IsNullOrEmpty checks elsewhere treat the same way.
            /// </summary>
            private static BorrowedLicenseData BorrowedLicenseDataFromString(string str)
            {
                string[] pieces = str.Split(new char[] {ListSeparator});

                // The ArgumentException is not caught inside FromString. A malformed BORROWED
                // field therefore makes the whole registry record unreadable, and
                // LoadLicenseFromRegistry returns null for it.
                if (pieces.Length < 5)
                    throw new ArgumentException("Invalid argument");

                BorrowedLicenseData ret = new BorrowedLicenseData
                                          {
                                              License = pieces[0],
                                              MasterNetworkLicense = pieces[1],
                                              StartDate = DateTime.Parse(pieces[2]),
                                              EndDate = DateTime.Parse(pieces[3]),
                                              NetworkLicenseServerAddress = pieces[4],
                                          };

                //optional
                if (pieces.Length > 5)
                    ret.Version = pieces[5];
                if (pieces.Length > 6)
                    ret.LowestVersion = pieces[6];
                if (pieces.Length > 7)
                    ret.HighestVersion = pieces[7];
                if (pieces.Length > 8)
                    ret.LowestVersionDescription = pieces[8];
                if (pieces.Length > 9)
                    ret.HighestVersionDescription = pieces[9];

                return ret;
            }
        }

        /// <summary>
        /// Details of a license borrowed from a network server. The class is stored only as the
        /// BorrowedLicense member of LicenseData, in both the XML file and the BORROWED field of
        /// the registry string.
        /// </summary>
        public class BorrowedLicenseData
        {
            /// <summary>
            /// License that was taken from the master network license.
            /// </summary>
            public string License
            {
                get { return this.license; }
                set { this.license = value; }
            }

            /// <summary>
            /// Serial number of the master network license from which this license was taken.
            /// </summary>
            public string MasterNetworkLicense
            {
                get { return this.masterNetworkLicense; }
                set { this.masterNetworkLicense = value; }
            }

            /// <summary>
            /// Start date for borrowed license.
            /// </summary>
            public DateTime StartDate
            {
                get { return this.startDate; }
                set { this.startDate = value; }
            }

            /// <summary>
            /// End date for borrowed license. 
            /// After the end date expires, borrowed license will be automatically returned.
            /// </summary>
            public DateTime EndDate
            {
                get { return this.endDate; }
                set { this.endDate = value; }
            }

            /// <summary>
            /// Server address from which license was borrowed.
            /// </summary>
            public string NetworkLicenseServerAddress
            {
                get { return this.networkLicenseServerAddress; }
                set { this.networkLicenseServerAddress = value; }
            }

            /// <summary>
            /// Version that was used to borrow licese from master network license.
            /// </summary>
            public string Version
            {
                get { return this.version; }
                set { this.version = value; }
            }

            /// <summary>
            /// Lowest version of master network license which is valid versions range.
            /// </summary>
            public string LowestVersion
            {
                get { return this.lowestVersion; }
                set { this.lowestVersion = value; }
            }

            /// <summary>
            /// Highest version of master network license which is valid versions range.
            /// </summary>
            public string HighestVersion
            {
                get { return this.highestVersion; }
                set { this.highestVersion = value; }
            }

            /// <summary>
            /// Description for the lowest version.
            /// </summary>
            public string LowestVersionDescription
            {
                get { return this.lowestVersionDescription; }
                set { this.lowestVersionDescription = value; }
            }

            /// <summary>
            /// Description for the highest version.
            /// </summary>
            public string HighestVersionDescription
            {
                get { return this.highestVersionDescription; }
                set { this.highestVersionDescription = value; }
            }

            /// <summary>
            /// Private backing fields for the documented properties above.
            /// </summary>
            private string license;
            private string masterNetworkLicense;
            private DateTime startDate;
            private DateTime endDate;
            private string networkLicenseServerAddress;
            private string version;
            private string lowestVersion;
            private string highestVersion;
            private string lowestVersionDescription;
            private string highestVersionDescription;
        }

        /// <summary>
        /// One logger shared by all instances, named after this class.
        /// </summary>
        private static readonly log4net.ILog s_log = log4net.LogManager.GetLogger(typeof (LicenseManager));

        /// <summary>
        /// Used only by the obsolete TrialUsesLeft property.
        /// </summary>
        private const int TrialTotalUses = 100;
        /// <summary>
        /// Default HKLM key root. The product name is appended directly, which is why the root ends
        /// with a backslash.
        /// </summary>
        const string ConfigRegistryHKLM = @"HKEY_LOCAL_MACHINE\Software\FenroNor\PlantTools\";
        /// <summary>
        /// Port used in every request URL sent to a network license server: borrow, return, confirm
        /// and NetworkLicenseAcquirer.
        /// </summary>
        const int NetworkLicenseServerPort = 19801;
        /// <summary>
        /// Registry value that holds the encrypted registry copy of the license string.
        /// </summary>
        const string RegValueName = "Settings";
        /// <summary>
        /// These two registry values sit beside the license and record whether network licensing is
        /// in use and which server to contact.
        /// </summary>
        const string UseNetworkLicenseString = "UseNetworkLicense";
        const string NetworkLicenseAddressString = "NetworkLicenseServerAddress";
        /// <summary>
        /// Extension used only to build the file-dialog filter in FileDialogLicenseFilter.
        /// </summary>
        const string licenseFileExt = "lic";

        string productName;
        string productVersion;
        string dataFile;
        string regKeyPath;
        string checkLicenseInfoServerUrl;
        IConnectionSettings connSettings;
        /// <summary>
        /// The current license record shared by all members. It stays null until InitInternal loads
        /// it, and most properties dereference it without a check.
        /// </summary>
        LicenseData license;
        /// <summary>
        /// Read from the registry at Init. It is written only through the UseNetworkLicense
        /// property, so its value is saved to the registry as it changes.
        /// </summary>
        bool useNetworkLicense;
        string networkLicenseServerAddress;
        /// <summary>
        /// The network license session. It is created on demand by AcquireNetworkLicense, replaced
        /// when the server changes, and closed and cleared by ReleaseNetworkLicenseInternal.
        /// </summary>
        NetworkLicenseAcquirer networkAcquier;
        Form owner;
        /// <summary>
        /// Kept so ShowActivationForm can tell whether an activation form is still open and avoid
        /// opening a second one.
        /// </summary>
        ActivationForm actForm;
        /// <summary>
        /// Makes CheckLicense show the activation form to a trial user only on the first call for
        /// this instance.
        /// </summary>
        bool isResortedToTrialVersion;
        bool initialized;
        /// <summary>
        /// Computed only by InitInternal. It stays 0 for every status other than Trial.
        /// </summary>
        int calcTrialDaysLeft;
        /// <summary>
        /// Ensures the license-info server query runs at most once per instance.
        /// StartCheckLicenseInfo sets it, and so does a successful activation, because that
        /// response already carried the same data.
        /// </summary>
        bool checkLicenseInfoDone;
        /// <summary>
        /// Keeps the running background query referenced until one of its completion handlers
        /// clears it.
        /// </summary>
        CheckLicenseInfoOperation licenseInfoOp;
        bool hideContinueButtonOnTrialOver;
        bool hideTrialExpiredMessage;
        /// <summary>
        /// Defaults to false. CheckCurrentVersionSupported and CheckBorrowedLicenseVersionSupported
        /// set it, so it matters only for Active or borrowed licenses.
        /// </summary>
        bool supportedVersion;

        /// <summary>
        /// Raised when the acquirer reports that the held network license was lost; subscribers
        /// receive this manager as the sender.
        /// </summary>
        public event EventHandler NetworkLicenseLost;

        public LicenseManager()
        {
        }

        /// <summary>
        /// Creates and initializes the license (see <see cref="Init"/>).
        /// </summary>
        public LicenseManager(string serverUrl, string productName, string productVersion, string licenseFile,
                              IConnectionSettings connectionSettings, string hklmRegistryKeyPath = null)
        {
            // Runs the same one-time initialization as Init, so a later Init call on this instance
            // does nothing.
            Init(serverUrl, productName, productVersion, licenseFile, connectionSettings, hklmRegistryKeyPath);
        }

        public void Dispose()
        {
            // Only the network session is released. The license file and registry copies stay as
            // they were.
            ReleaseNetworkLicenseInternal();
        }

        void OnNetworkLicenseAcquirerNetworkLicenseLostEvent(object sender, EventArgs e)
        {
            s_log.Debug("[OnNwLicenseAcq_NetworkLicenseLostEvent] - enter");
            // Re-raises the acquirer's event with this manager as the sender, so subscribers never
            // see the acquirer itself.
            if (NetworkLicenseLost != null)
            {
                NetworkLicenseLost(this, EventArgs.Empty);
            }
            s_log.Debug("[OnNwLicenseAcq_NetworkLicenseLostEvent] - leave");
        }

        /// <summary>
        /// Writes the Active license to an encrypted file for moving to another machine, then marks
        /// the local copy Swapped so this machine stops treating it as active. The status changes
        /// only after the write succeeds, so a failed export leaves the license Active.
        /// </summary>
        public void ExportLicense(string file)
        {
            if (!initialized)
                throw new SwpException("Object not initialized");

            if (license.ProductStatus != ProductStatus.Active)
            {
                throw new SwpException(Resources.Swp.Msg_FailedToExportLicense);
            }

            try
            {
                // Encrypts the whole in-memory LicenseData, including serial number and codes,
                // with the export/import key, which is separate from the file and registry keys.
                CryptoHelper.SymEncrypt(file, license, SymmetricKeys.ExportImportSymKey, SymmetricKeys.ExportImportSymIV);
            }
            catch (Exception ex)
            {
                throw new SwpException(Resources.Swp.Msg_FailedToExportLicense, ex);
            }

            //mark license as swapped
            license.ProductStatus = ProductStatus.Swapped;
            // Saved to both stores straight away, so the Swapped status survives even if the
            // application closes at this point.
            SaveLicenseInfo(dataFile, regKeyPath, license, false);
            UserMessage.ShowWarning(Owner, productName, Resources.Swp.Msg_LicenseSwapped);
        }

        /// <summary>
        /// Decrypts a license exported by ExportLicense and activates it for this machine through
        /// the server. Only the imported serial number, request code and activation code are used.
        /// The current license object receives the server's results, and the imported object does
        /// not replace it.
        /// </summary>
        public void ImportLicense(string file)
        {
            if (!initialized)
                throw new SwpException("Object not initialized");

            if (!IsImportAllowed)
                throw new SwpException(Resources.Swp.Msg_FailedToImportLicense);

            // Stays null until the serial number passes the format check, so an invalid file
            // produces the message without a serial number.
            string importedSn = null;

            try
            {
                LicenseData newLicense =
                    (LicenseData) CryptoHelper.SymDecrypt(file, typeof (LicenseData), SymmetricKeys.ExportImportSymKey,
                                                          SymmetricKeys.ExportImportSymIV);

                if (!LicensePattern.IsValidSerialNumberFormat(newLicense.ProductSN))
                {
                    throw new Exception(Resources.Swp.Msg_InvalidSerialNumber);
                }

                importedSn = newLicense.ProductSN;
                // SetLicense throws SwpException on any server or network failure. The catch below
                // rewraps it and adds the serial number to the message.
                SetLicense(newLicense);
                UserMessage.ShowInfo(Owner, Resources.Swp.Activation, string.Format(Resources.Swp.Msg_ImportSuccedded, importedSn));
                //make sure we use local license for license acquisition
                UseNetworkLicense = false;
            }
            catch (Exception ex)
            {
                string formatStr = string.IsNullOrEmpty(importedSn)
                                       ? Resources.Swp.Msg_FailedToImportLicense
                                       : string.Format(Resources.Swp.Msg_FailedToImportLicenseSN, importedSn);
                string msg = formatStr;
                // The original message goes on a new line after the import-failed text, so the
                // specific reason reaches the user as well.
                msg += "\n" + ex.Message;
                throw new SwpException(msg, ex);
            }
        }

        /// <summary>
        /// Opens the activation dialog parented to Owner; the overload below can center it on the
        /// screen instead.
        /// </summary>
        public void Activate()
        {
            if (!initialized)
                throw new SwpException("License not initialized");

            ShowActivationForm();
        }

        public void Activate(bool centerScreen)
        {
            if (!initialized)
                throw new SwpException("License not initialized");

            ShowActivationForm(centerScreen);
        }

        public void CheckLicense()
        {
            CheckLicense(false);
        }

        /// <summary>
        /// Checks the license at startup or on demand, showing dialogs only when silent is false. A
        /// borrowed license is checked first, then network mode, then the local status. Afterwards
        /// a single background license-info query starts if a usable license exists.
        /// </summary>
        public void CheckLicense(bool silent)
        {
            using (ExecutionTimeLogger l = new ExecutionTimeLogger(s_log, 0, silent.ToString()))
            {
                if (!initialized)
                    throw new SwpException("Object not initialized");

                if (IsUsingBorrowedLicense)
                {
                    // First drops a borrowed license whose end date has passed, then asks the
                    // server whether it is still valid. Either step can clear BorrowedLicense,
                    // which is why IsUsingBorrowedLicense is tested again after each.
                    CheckBorrowedLicenseEndDate(silent);
                    if (IsUsingBorrowedLicense)
                    {
                        ConfirmBorrowedLicenseValidity();
                        if (!IsUsingBorrowedLicense)
                        {
                            if (!silent)
                                UserMessage.ShowError(Owner, productName, Resources.Swp.Msg_BorrowedLicenseNotValidAnymore);
                        }
                        else if (!IsBorrowedLicenseValid)
                        {
                            if (!silent)
                                UserMessage.ShowError(Owner, productName, string.Format(Resources.Swp.Msg_BorrowedLicense_VersionNotSupported, productVersion));
                        }
                    }

                    if (!IsUsingBorrowedLicense)
                    {
                        try
                        {
                            if (!silent)
                                Cursor.Current = Cursors.WaitCursor;
                            // With the borrowed license gone, the code falls back to acquiring a
                            // network license from the last server. Any failure is swallowed
                            // because the activation form follows anyway.
                            AcquireNetworkLicense(NetworkLicenseServerAddress);
                        }
                        catch (Exception)
                        {
                        }
                        finally
                        {
                            if (!silent)
                                Cursor.Current = Cursors.Default;
                        }

                        if (!silent)
                            ShowActivationForm();
                    }

                    if (!IsUsingBorrowedLicense)
                    {
                        if (!silent)
                            ShowActivationForm();
                    }
                }
                else if (UseNetworkLicense)
                {
                    try
                    {
                        if (!silent)
                            Cursor.Current = Cursors.WaitCursor;
                        // AcquireNetworkLicense sets UseNetworkLicense to true only after it
                        // succeeds. Only SwpException is handled here; any other exception type
                        // leaves CheckLicense after the cursor is restored.
                        AcquireNetworkLicense(NetworkLicenseServerAddress);
                    }
                    catch (SwpException ex)
                    {
                        s_log.Error("[CheckLicense] - exception", ex);
                        // Switching to local licensing is saved to the registry, so the next start
                        // does not try the unreachable network server again.
                        UseNetworkLicense = false;
                        if (!silent)
                        {
                            UserMessage.ShowError(Owner, productName, ex.Message, ex);
                            ShowActivationForm();
                        }
                    }
                    finally
                    {
                        if (!silent)
                            Cursor.Current = Cursors.Default;
                    }
                }
                else if (!silent)
                {
                    // Local license, and only when not silent. A Trial shows the activation form
                    // once per instance, TrialExpired shows it every time, Active reports an
                    // unsupported version, and the other statuses only warn.
                    switch (license.ProductStatus)
                    {
                        case ProductStatus.Trial:
                            if (!isResortedToTrialVersion)
                            {
                                ShowActivationForm();
                                isResortedToTrialVersion = true;
                            }
                            break;
                        case ProductStatus.TrialExpired:
                            ShowActivationForm();
                            break;
                        case ProductStatus.Active:
                            if (!supportedVersion)
                            {
                                using (NotSupportedVersionForm f = new NotSupportedVersionForm(this))
                                {
                                    f.ShowDialog();
                                }
                            }
                            break;
                        case ProductStatus.Swapped:
                            UserMessage.ShowWarning(Owner, productName, Resources.Swp.Msg_LicenseSwapped);
                            break;
                        case ProductStatus.Disabled:
                            UserMessage.ShowWarning(Owner, productName, Resources.Swp.Msg_LicenseDisabled);
                            break;
                        case ProductStatus.RentalExpired:
                            UserMessage.ShowWarning(Owner, productName, Resources.Swp.Msg_LicenseRentalExpired);
                            break;
                    }
                }

                try
                {
                    // Trial, borrowed, held network or Active licenses qualify. The query runs on
                    // its own, and only its startup errors are caught here.
                    if (HasUsableLicense() && !checkLicenseInfoDone)
                    {
                        StartCheckLicenseInfo(IsNetworkLicenseAcquired || IsUsingBorrowedLicense);
                    }
                }
                catch (Exception ex)
                {
                    s_log.Error("[CheckLicense] - error while trying to retrieve license info", ex);
                }
            }
        }

        /// <summary>
        /// Applies a background license-info response. The expiration date is always updated.
        /// Disabled status, rental dates and version range are applied only to a local license,
        /// because for network or borrowed use the serial number queried is the master license.
        /// </summary>
        private void OnCheckLicenseInfoOperationCompleted(object sender, OperationCompletedEventArgs e, bool usingNetworkOrBorrowedLicense)
        {
            try
            {
                CheckLicenseInfoServerResponse response = e.ServerResponse as CheckLicenseInfoServerResponse;
                if (response != null)
                {
                    // A changed date clears ExpirationDateInfoShown, so the user is told again
                    // about the new date.
                    if (license.ExpirationDate != response.ExpirationDate)
                    {
                        license.ExpirationDate = response.ExpirationDate;
                        license.ExpirationDateInfoShown = false;
                    }
                    if (!usingNetworkOrBorrowedLicense)
                    {
                        if (response.Disabled)
                        {
                            license.ProductStatus = ProductStatus.Disabled;
                        }
                        license.RentalStartDate = response.RentalStartDate;
                        license.RentalEndDate = response.RentalEndDate;
                        license.LowestVersion = response.LowestVersion;
                        license.HighestVersion = response.HighestVersion;
                        license.LowestVersionDescription = response.LowestVersionDescription;
                        license.HighestVersionDescription = response.HighestVersionDescription;
                    }
                    // Saved before the notice is shown; CheckLicenseExpirationDate saves again if
                    // it marks the notice shown.
                    SaveLicenseInfo(dataFile, regKeyPath, license, false);
                    CheckLicenseExpirationDate();
                }
                else
                {
                    s_log.Error("[CheckLicenseInfoAsync] - invalid response from server");
                }

                // Dropping the reference ends this instance's use of the operation.
                // checkLicenseInfoDone stays true, so the query is not repeated.
                licenseInfoOp = null;
            }
            catch (Exception ex)
            {
                s_log.Error("[CheckLicenseInfoAsync - op completed] - caught away ex", ex);
            }
        }

        /// <summary>
        /// A failed query is only logged. The license keeps its stored data, and
        /// checkLicenseInfoDone stops a retry during this instance.
        /// </summary>
        private void OnCheckLicenseInfoOperationFailed(object sender, OperationFailedEventArgs e)
        {
            try
            {
                s_log.Error("[CheckLicenseInfoAsync] - failed to get license info", e.Exception);

                licenseInfoOp = null;
            }
            catch (Exception ex)
            {
                s_log.Error("[CheckLicenseInfoAsync - op failed] - caught away ex", ex);
            }
        }

        /// <summary>
        /// Shows a notice once per expiration date when the date is 14 days away or less, or
        /// already past, and only while the license is valid. The flag is saved before the message
        /// appears.
        /// </summary>
        private void CheckLicenseExpirationDate()
        {
            if (IsLicenseValid)
            {
                if (!DateTimeUtils.IsMinDateTime(license.ExpirationDate))
                {
                    if (!license.ExpirationDateInfoShown)
                    {
                        // Measured from today's local date. Example: 10 days left gives the
                        // message formatted with 10, 1 and 0 days use their own texts, and -3
                        // gives the expired message with the date.
                        TimeSpan ts = license.ExpirationDate - DateTime.Now.Date;
                        if (ts.Days <= 14)
                        {
                            license.ExpirationDateInfoShown = true;
                            SaveLicenseInfo(dataFile, regKeyPath, license, false);
                            string message;
                            if (ts.Days == 1)
                            {
                                message = Resources.Swp.Msg_ExpirationDateUserNotification_OneDay;
                            }
                            else if (ts.Days == 0)
                            {
                                message = Resources.Swp.Msg_ExpirationDateUserNotification_Today;
                            }
                            else if (ts.Days > 0)
                            {
                                message = string.Format(Resources.Swp.Msg_ExpirationDateUserNotification, ts.Days);
                            }
                            else
                            {
                                DateTime date = license.ExpirationDate;
                                message = string.Format(Resources.Swp.Msg_ExpirationDateUserNotification_Expired, date.ToShortDateString());
                            }
                            UserMessage.ShowInfo(Owner, productName, message);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Closes a held network license; it does nothing else when none is held.
        /// </summary>
        public void ReleaseNetworkLicenseIfUsed()
        {
            if (!initialized)
                throw new SwpException("Object not initialized");
            
            ReleaseNetworkLicenseInternal();
        }

        /// <summary>
        /// Initializes the license.
        /// </summary>
        /// <param name="serverUrl">Licensing server URL.</param>
        /// <param name="productName">Name of the product</param>
        /// <param name="productVersion">Version of the product</param>
        /// <param name="licenseFile">Path to license file</param>
        /// <param name="connectionSettings">Connection settings</param>
        /// <param name="hklmRegistryKeyPath">Optional HKLM registry key path. If not set, HKEY_LOCAL_MACHINE\Software\FenroNor\PlantTools\ followed by the product name will be used. Use this parameter to override default behavior.</param>
        public void Init(string serverUrl, string productName, string productVersion, string licenseFile,
                         IConnectionSettings connectionSettings, string hklmRegistryKeyPath = null)
        {
            // Only the first call has an effect, because InitInternal returns at once once
            // initialized is set.
            InitInternal(serverUrl, productName, productVersion, licenseFile, connectionSettings, hklmRegistryKeyPath);
        }
        
        /// <summary>
        /// Enables log4net logging. Log4net must be installed for this to work.
        /// </summary>
        /// <param name="xmlConfigFile">Log4net xml configuration file</param>
        /// <returns>True on success, false otherwise</returns>
        public bool EnableLogging(string xmlConfigFile)
        {
            bool ret;
            try
            {
                XmlConfigurator.Configure(new FileInfo(xmlConfigFile));
                ret = true;
            }
            catch
            {
                ret = false;
            }
            return ret;
        }

        /// <summary>
        /// Shows the GUI for borrowing a license from network server.
        /// </summary>
        public void BorrowLicense()
        {
            if (!initialized)
                throw new SwpException("License not initialized");

            using (BorrowLicenseForm f = new BorrowLicenseForm(this))
            {
                f.ShowDialog();
            }
        }

        /// <summary>
        /// Borrows license from network server. 
        /// Borrowed license will become local license (no need to acquire license on machine startup). 
        /// Licenses will be automatically returned when borrowed license end date is reached.
        /// </summary>
        /// <param name="serverName">Server name/ip address</param>
        /// <param name="userName">Optional user name. If not set, current user is used.</param>
        /// <param name="machineName">Optional machine name. If not set, current machine name is used.</param>
        public void BorrowLicense(string serverName, string userName = null, string machineName = null)
        {
            bool Success1 = false;
            bool acquiredLicense = false;
            try
            {
                if (!initialized)
                    throw new SwpException("License not initialized");

                if (!IsBorrowLicenseAllowed)
                    throw new SwpException("Borrowing license not possible");

                // Releasing first lets the server count this machine's network seat as free before
                // it hands out a borrowed one.
                if (IsNetworkLicenseAcquired)
                {
                    ReleaseNetworkLicenseIfUsed();
                    acquiredLicense = true;
                }

                if (string.IsNullOrEmpty(userName))
                    userName = Environment.UserName;
                if (string.IsNullOrEmpty(machineName))
                    machineName = Environment.MachineName;

                try
                {
                    // The server address is saved to the registry before the request, so it is
                    // kept even if the borrow fails.
                    NetworkLicenseServerAddress = serverName;
                    BorrowLicensePLSRequest request = new BorrowLicensePLSRequest(productName, userName, machineName);
                    string plsUrl = string.Format("http://{0}:{1}/NetworkLicense/", serverName, NetworkLicenseServerPort);

                    Dictionary<string, string> clientHeaderInfo = new Dictionary<string, string>();
                    if (!string.IsNullOrEmpty(productVersion))
                    {
                        clientHeaderInfo.Add("CurrentVersion", productVersion);
                    }
                    clientHeaderInfo.Add("RequestVersion", 1.ToString());

                    HttpWebRequest httpRequest = HttpRequestHelper.PrepareHttpRequest(plsUrl, request, clientHeaderInfo);
                    // GetResponse throws WebException for 4xx and 5xx codes, so the switch sees
                    // only success-class codes, including the custom 2xx codes this server uses.
                    using (HttpWebResponse httpResponse = (HttpWebResponse) httpRequest.GetResponse())
                    {
                        s_log.Debug("[BorrowLicense] - status: " + httpResponse.StatusCode);
                        switch ((int) httpResponse.StatusCode)
                        {
                            case 200:
                                string response;
                                using (StreamReader sr = new StreamReader(httpResponse.GetResponseStream(), Encoding.UTF8))
                                {
                                    response = sr.ReadToEnd();
                                }
                                httpResponse.Close();
                                BorrowLicensePLSResponse borrowResponse = new BorrowLicensePLSResponse(response);
                                // Version records the product version used to borrow, and
                                // NetworkLicenseServerAddress records the server, so a later
                                // return or confirmation can reach the same server.
                                license.BorrowedLicense = new BorrowedLicenseData
                                                          {
                                                              License = borrowResponse.BorrowedLicense,
                                                              MasterNetworkLicense = borrowResponse.MasterNetworkLicense,
                                                              StartDate = borrowResponse.StartDate,
                                                              EndDate = borrowResponse.EndDate,
                                                              NetworkLicenseServerAddress = serverName,
                                                              LowestVersion = borrowResponse.LowestVersion,
                                                              HighestVersion = borrowResponse.HighestVersion,
                                                              LowestVersionDescription = borrowResponse.LowestVersionDescription,
                                                              HighestVersionDescription = borrowResponse.HighestVersionDescription,
                                                              Version = productVersion,
                                                          };
                                SaveLicenseInfo(dataFile, regKeyPath, license, false);
                                Success1 = true;
                                break;
                            case 231:
                                throw new SwpException(Resources.Swp.Msg_NoLicenseAvailableToBorrow);
                            case 230:
                                throw new SwpException(Resources.Swp.Msg_ProductNotLicensed);
                            case 239:
                                throw new SwpException(Resources.Swp.Msg_NoMasterNwLicense);
                            case 241:
                                throw new SwpException(Resources.Swp.Msg_ProductHasNoLicensesToBorrow);
                            case 242:
                                throw new SwpException(string.Format(Resources.Swp.Msg_ProductVersionNotLicensed, productVersion));
                            default:
                                throw new SwpException(string.Format(Resources.Swp.Msg_FailedToBorrowLicenseWithDetails, httpResponse.StatusCode));
                        }
                    }
                }
                catch (WebException wex)
                {
                    s_log.DebugFormat("[BorrowLicense] - web exception: {0}", wex.Message);
                    // Only a refused connection gets the server-unreachable message; every other
                    // web failure becomes the generic borrow failure.
                    if (wex.Status == WebExceptionStatus.ConnectFailure)
                    {
                        throw new SwpException(Resources.Swp.Msg_NwLicensesServerUnreachable, wex);
                    }
                    throw new SwpException(Resources.Swp.Msg_FailedToBorrowLicense, wex);
                }
                catch (Exception ex)
                {
                    s_log.Error("[BorrowLicense] - ex", ex);
                    throw new SwpException(Resources.Swp.Msg_FailedToBorrowLicense, ex);
                }
            }
            finally
            {
                // Success1 is set only after the borrowed license has been saved, so every earlier
                // failure path reacquires a network license that was released above.
                if (!Success1)
                {
                    if (acquiredLicense)
                    {
                        try
                        {
                            AcquireNetworkLicense(NetworkLicenseServerAddress);
                        }
                        catch (Exception){}
                    }
                }
            }
        }

        /// <summary>
        /// Tries to return borrowed license to master network license.
        /// If it fails license is returned automatically after borrowed license end date has passed.
        /// </summary>
        public void ReturnBorrowedLicense()
        {
            try
            {
                if (!initialized)
                    throw new SwpException("License not initialized");

                using (ReturnBorrowedLicenseForm f = new ReturnBorrowedLicenseForm(this))
                {
                    f.ShowDialog();
                }
                //also try to acquire - if we failed to acquire a license because license was borrowed we want
                //to resume license acquisition 
                if (!IsLicenseValid)
                {
                    try
                    {
                        AcquireNetworkLicense(NetworkLicenseServerAddress);
                    }
                    catch (Exception)
                    {
                    }
                }

                if (!IsLicenseValid)
                {
                    Activate();
                }
            }
            finally
            {
            }
        }

        /// <summary>
        /// Tries to return borrowed license to master network license without showing GUI.
        /// </summary>
        public void ReturnBorrowedLicense(string serverName)
        {
            try
            {
                if (!initialized)
                    throw new SwpException("License not initialized");

                // Checked before any network work, so calling without a borrowed license fails at
                // once.
                if (license.BorrowedLicense == null)
                    throw new SwpException("No borrowed license");

                try
                {
                    NetworkLicenseServerAddress = serverName;

                    ReturnBorrowedLicensePLSRequest request = new ReturnBorrowedLicensePLSRequest(productName, license.BorrowedLicense.License, Environment.MachineName, Environment.UserName);
                    string plsUrl = string.Format("http://{0}:{1}/NetworkLicense/", serverName, NetworkLicenseServerPort);
                    Dictionary<string, string> clientHeaderInfo = new Dictionary<string, string>();
                    if (!string.IsNullOrEmpty(productVersion))
                    {
                        clientHeaderInfo.Add("CurrentVersion", productVersion);
                    }
                    clientHeaderInfo.Add("RequestVersion", 1.ToString());

                    HttpWebRequest httpRequest = HttpRequestHelper.PrepareHttpRequest(plsUrl, request, clientHeaderInfo);
                    using (HttpWebResponse httpResponse = (HttpWebResponse) httpRequest.GetResponse())
                    {
                        s_log.Debug("[ReturnBorrowedLicense] - status: " + httpResponse.StatusCode);
                        switch ((int) httpResponse.StatusCode)
                        {
                            case 200:
                                // Cleared and saved together, so a restart does not find the
                                // returned license again.
                                license.BorrowedLicense = null;
                                SaveLicenseInfo(dataFile, regKeyPath, license, false);
                                break;
                            default:
                                throw new SwpException(string.Format(Resources.Swp.Msg_FailedToReturnBorrowedLicenseWithDetails, httpResponse.StatusCode));
                        }
                    }
                }
                catch (WebException wex)
                {
                    s_log.DebugFormat("[ReturnBorrowedLicense] - web exception: {0}", wex.Message);
                    if (wex.Status == WebExceptionStatus.ConnectFailure)
                    {
                        throw new SwpException(Resources.Swp.Msg_NwLicensesServerUnreachable, wex);
                    }
                    throw new SwpException(Resources.Swp.Msg_FailedToReturnBorrowedLicense, wex);
                }
                catch (Exception ex)
                {
                    s_log.Error("[ReturnBorrowedLicense] - ex", ex);
                    throw new SwpException(Resources.Swp.Msg_FailedToReturnBorrowedLicense, ex);
                }
            }
            finally
            {
            }
        }

        public string ProductName
        {
            get
            {
                return productName;
            }
        }

        public string ProductVersion
        {
            get
            {
                return productVersion;
            }
        }

        /// <summary>
        /// Formats the resource filter text with the license file extension in both of its slots.
        /// </summary>
        public static string FileDialogLicenseFilter
        {
            get
            {
                return string.Format(Resources.Swp.FileDialogLicenseFilter, licenseFileExt, licenseFileExt);
            }
        }

        public Form Owner
        {
            get
            {
                return owner;
            }
            set
            {
                owner = value;
            }
        }

        /// <summary>
        /// One-line license summary for display. Borrowed use shows the borrowed license, a held
        /// network license shows the master serial number, and otherwise the local status is shown.
        /// A Trial with no days left and an Active license without a serial number both give an
        /// empty string.
        /// </summary>
        public string LicenseInfo
        {
            get
            {
                string ret;
                if (IsUsingBorrowedLicense)
                {
                    ret = string.Format("{0}\r\n{1}", Resources.Swp.BorrowedLicense, license.BorrowedLicense.License);
                }
                else if (useNetworkLicense && IsNetworkLicenseAcquired)
                {
                    // The check for network mode also requires an acquired license. Network mode
                    // without a license falls through to the local status text.
                    ret = string.Format("{0} {1}", Resources.Swp.NetworkLicense, CurrentSerialNumber);
                }
                else
                {
                    string str = string.Empty;
                    switch (license.ProductStatus)
                    
                    {
                        case ProductStatus.Trial:
                            if (TrialDaysLeft > 1)
                            {
                                str = string.Format(Resources.Swp.TrialDaysLeft, TrialDaysLeft);
                            }
                            else if (TrialDaysLeft == 1)
                            {
                                str = Resources.Swp.TrialOneDayLeft;
                            }
                            break;
                        case ProductStatus.TrialExpired:
                            str = Resources.Swp.TrialPeriodExpired;
                            break;
                        case ProductStatus.Active:
                            if (!string.IsNullOrEmpty(license.ProductSN))
                                str = string.Format(Resources.Swp.SerialNumberInfo, license.ProductSN);
                            break;
                        case ProductStatus.Swapped:
                            if (!string.IsNullOrEmpty(license.ProductSN))
                                str = string.Format(Resources.Swp.SerialNumberWasExported, license.ProductSN);
                            break;
                        case ProductStatus.Disabled:
                            if (!string.IsNullOrEmpty(license.ProductSN))
                                str = string.Format(Resources.Swp.SerialNumberWasDisabled, license.ProductSN);
                            break;
                        case ProductStatus.RentalExpired:
                            str = Resources.Swp.Msg_LicenseRentalExpired;
                            break;
                    }
                    ret = str;
                }
                return ret;
            }
        }

        public bool IsTrialMode
        {
            get
            {
                bool ret = license.ProductStatus == ProductStatus.Trial;
                return ret;
            }
        }

        public bool IsTrialExpiredMode
        {
            get
            {
                bool ret = license.ProductStatus == ProductStatus.TrialExpired;
                return ret;
            }
        }

        /// <summary>
        /// Serial number used for license-info queries: the master license when borrowed, the
        /// acquirer's master license in network mode, and the local serial number otherwise. In
        /// network mode without an acquired license it is empty, and empty values make
        /// UpdateLicense and StartCheckLicenseInfo skip the query.
        /// </summary>
        public string CurrentSerialNumber
        {
            get
            {
                string ret;
                if (IsUsingBorrowedLicense)
                {
                    ret = license.BorrowedLicense.MasterNetworkLicense;
                }
                else if (useNetworkLicense)
                {
                    ret = IsNetworkLicenseAcquired ? networkAcquier.MasterLicense : string.Empty;
                }
                else
                {
                    ret = license.ProductSN;
                }
                return ret;
            }
        }

        /// <summary>
        /// Import is refused while borrowed. In network mode it is allowed only while no network
        /// license is held, and locally for every status except Active.
        /// </summary>
        public bool IsImportAllowed
        {
            get
            {
                bool ret;
                if (IsUsingBorrowedLicense)
                {
                    ret = false;
                }
                else if (useNetworkLicense)
                {
                    ret = !IsNetworkLicenseAcquired;
                }
                else
                {
                    ret = license.ProductStatus == ProductStatus.Trial ||
                          license.ProductStatus == ProductStatus.TrialExpired ||
                          license.ProductStatus == ProductStatus.Swapped ||
                          license.ProductStatus == ProductStatus.Disabled ||
                          license.ProductStatus == ProductStatus.RentalExpired;
                }
                return ret;
            }
        }

        /// <summary>
        /// Export is possible only for a local Active license whose version is supported.
        /// </summary>
        public bool IsExportAllowed
        {
            get
            {
                bool ret;
                if (IsUsingBorrowedLicense)
                {
                    ret = false;
                }
                else if (useNetworkLicense)
                {
                    ret = false;
                }
                else
                {
                    ret = license.ProductStatus == ProductStatus.Active && supportedVersion;
                }
                return ret;
            }
        }

        /// <summary>
        /// Unlike the other permission properties, this one checks license for null and throws
        /// SwpException instead of failing on a null reference.
        /// </summary>
        public bool IsActivationAllowed
        {
            get
            {
                bool ret;
                if (IsUsingBorrowedLicense)
                {
                    ret = false;
                }
                else if (useNetworkLicense)
                {
                    ret = !IsNetworkLicenseAcquired;
                }
                else if (license != null)
                {
                    ret = license.ProductStatus == ProductStatus.Swapped ||
                            license.ProductStatus == ProductStatus.Trial ||
                            license.ProductStatus == ProductStatus.TrialExpired ||
                            license.ProductStatus == ProductStatus.Disabled ||
                            license.ProductStatus == ProductStatus.RentalExpired;
                }
                else
                {
                    throw new SwpException("License not initialized");
                }
                return ret;
            }
        }

        /// <summary>
        /// A borrowed license always allows the update check, whatever the result of the version
        /// check.
        /// </summary>
        public bool IsCheckForUpdateAllowed
        {
            get
            {
                bool ret;
                if (IsUsingBorrowedLicense)
                {
                    ret = true;
                }
                else if (useNetworkLicense)
                {
                    ret = IsNetworkLicenseAcquired;
                }
                else
                {
                    ret = license.ProductStatus == ProductStatus.Active && supportedVersion;
                }
                return ret;
            }
        }

        /// <summary>
        /// A local Active license cannot borrow. Network mode can borrow even while a license is
        /// held, because BorrowLicense releases it first.
        /// </summary>
        public bool IsBorrowLicenseAllowed
        {
            get
            {
                bool ret;
                if (IsUsingBorrowedLicense)
                {
                    ret = false;
                }
                else if (useNetworkLicense)
                {
                    ret = true;
                }
                else
                {
                    ret = license.ProductStatus != ProductStatus.Active;
                }
                return ret;
            }
        }

        public bool IsReturnBorrowLicenseAllowed
        {
            get
            {
                bool ret = IsUsingBorrowedLicense;
                return ret;
            }
        }

        /// <summary>
        /// The order of the tests matters. Trial is valid before anything else is looked at, a
        /// borrowed license needs a supported version, network mode needs an acquired license, and
        /// otherwise only an Active license with a supported version counts. Example: TrialExpired
        /// with a borrowed license and a supported version is valid through the second branch.
        /// </summary>
        public bool IsLicenseValid
        {
            get
            {
                using (ExecutionTimeLogger l = new ExecutionTimeLogger(s_log, 0, license.ProductStatus.ToString()))
                {
                    bool ret;
                    if (license.ProductStatus == ProductStatus.Trial)
                    {
                        ret = true;
                    }
                    else if (IsUsingBorrowedLicense && IsBorrowedLicenseValid)
                    {
                        ret = true;
                    }
                    else if (useNetworkLicense)
                    {
                        ret = networkAcquier != null && networkAcquier.LicenseAcquired;
                    }
                    else
                    {
                        ret = license.ProductStatus == ProductStatus.Active && supportedVersion;
                    }
                    return ret;
                }
            }
        }

        public IConnectionSettings ConnectionSettings
        {
            get
            {
                return connSettings;
            }
            set
            {
                connSettings = value;
            }
        }

        /// <summary>
        /// Counts down from 100 product runs.
        /// </summary>
        [Obsolete]
        public int TrialUsesLeft
        {
            get
            {
                return TrialTotalUses - license.ProductRuns;
            }
        }

        /// <summary>
        /// Example: with TotalTrialDays 30 and an install 12 days and 5 hours ago, InitInternal
        /// stores 30 - 12 = 18.
        /// </summary>
        public int TrialDaysLeft
        {
            get
            {
                return calcTrialDaysLeft;
            }
        }

        /// <summary>
        /// Returns the date in the current culture's short format, or an empty string when no
        /// expiration date is set.
        /// </summary>
        public string ExpirationDate
        {
            get
            {
                string ret;
                if (!DateTimeUtils.IsMinDateTime(license.ExpirationDate))
                {
                    ret = license.ExpirationDate.ToShortDateString();
                }
                else
                {
                    ret = string.Empty;
                }
                return ret;
            }
        }

        public string ExpirationDateInfo
        {
            get
            {
                string ret;
                if (!DateTimeUtils.IsMinDateTime(license.ExpirationDate))
                {
                    // Today counts as a future expiration date, so the past-tense text appears
                    // only from the next day.
                    if (license.ExpirationDate >= DateTime.Now.Date)
                    {
                        ret = string.Format(Resources.Swp.FutureSubscriptionExpirationDate, license.ExpirationDate.ToShortDateString());
                    }
                    else
                    {
                        ret = string.Format(Resources.Swp.PastSubscriptionExpirationDate, license.ExpirationDate.ToShortDateString());
                    }
                }
                else
                {
                    ret = string.Empty;
                }
                return ret;
            }
        }

        /// <summary>
        /// Shown only for a local Active or RentalExpired license that has both rental dates. The
        /// fixed "dd-MMM-yyyy" pattern still takes its month abbreviations from the current
        /// culture.
        /// </summary>
        public string RentalPeriod
        {
            get
            {
                string ret;
                if (!useNetworkLicense)
                {
                    bool extendedLic = license.ProductStatus == ProductStatus.Active || license.ProductStatus == ProductStatus.RentalExpired;
                    if (extendedLic)
                    {
                        if (license.RentalStartDate != null && license.RentalEndDate != null)
                        {
                            ret = string.Format(Resources.Swp.RentalPeriod,
                                                license.RentalStartDate.Value.Date.ToString("dd-MMM-yyyy"),
                                                license.RentalEndDate.Value.Date.ToString("dd-MMM-yyyy"));
                        }
                        else
                        {
                            ret = string.Empty;
                        }
                    }
                    else
                    {
                        ret = string.Empty;
                    }
                }
                else
                {
                    ret = string.Empty;
                }
                return ret;
            }
        }

        /// <summary>
        /// Returns null, not an empty string, when no borrowed license is in use.
        /// </summary>
        public string BorrowPeriod
        {
            get
            {
                string ret;
                if (IsUsingBorrowedLicense)
                {
                    ret = string.Format(Resources.Swp.BorrowPeriod,
                                        license.BorrowedLicense.StartDate.ToString("dd-MMM-yyyy"),
                                        license.BorrowedLicense.EndDate.ToString("dd-MMM-yyyy"));
                }
                else
                {
                    ret = null;
                }
                return ret;
            }
        }

        /// <summary>
        /// Version range text for a borrowed license or a local Active license.
        /// GetVersionInfoRangeString returns null when neither bound is set.
        /// </summary>
        public string SupportedVersionsInfo
        {
            get
            {
                string ret;
                if (IsUsingBorrowedLicense)
                {
                    ret = GetVersionInfoRangeString(license.BorrowedLicense.LowestVersion, license.BorrowedLicense.HighestVersion,
                                                    license.BorrowedLicense.LowestVersionDescription,
                                                    license.BorrowedLicense.HighestVersionDescription);
                }
                else if (license != null && license.ProductStatus == ProductStatus.Active)
                {
                    ret = GetVersionInfoRangeString(license.LowestVersion, license.HighestVersion, license.LowestVersionDescription,
                                                    license.HighestVersionDescription);
                }
                else
                {
                    ret = null;
                }
                return ret;
            }
        }

        /// <summary>
        /// Only stored by this class; nothing here reads it.
        /// </summary>
        public bool HideContinueButtonOnTrialOver
        {
            get
            {
                return hideContinueButtonOnTrialOver;
            }

            set
            {
                hideContinueButtonOnTrialOver = value;
            }
        }

        public bool HideTrialExpiredMessage
        {
            get
            {
                return hideTrialExpiredMessage;
            }

            set
            {
                hideTrialExpiredMessage = value;
            }
        }

        /// <summary>
        /// Begins Plant Tools Licensing GUI.
        /// </summary>
        public void ShowLicensingForm()
        {
            using (LicensingForm f = new LicensingForm(this))
            {
                f.ShowDialog();
            }
        }

        /// <summary>
        /// Writes an initial license (trial) for the product to the license file and the registry.
        /// </summary>
        public static void InitializeLicense(string productName, string licenseFile, string hklmRegistryKey = null,
                                             int totalTrialDays = 30, bool keepLicenseIfActive = false)
        {
            string regKey;
            if (string.IsNullOrEmpty(hklmRegistryKey))
            {
                regKey = ConfigRegistryHKLM + productName;
            }
            else
            {
                regKey = hklmRegistryKey;
            }

            LicenseData fileLicense = LoadLicenseFromFile(licenseFile);
            LicenseData regLicense = LoadLicenseFromRegistry(productName, regKey);
            // The file copy is preferred, and the registry copy is used only when the file is
            // missing or unreadable; the product name is checked only on the copy chosen here.
            LicenseData data = fileLicense ?? regLicense;

            if (data != null)
            {
                if (data.ProductName != productName)
                {
                    data = null;
                }
                else if (data.ProductStatus == ProductStatus.Active)
                {
                    if (!keepLicenseIfActive)
                        data = null;
                }
                else if (data.ProductStatus == ProductStatus.Trial)
                {
                    // A trial with no recorded install date would be expired by InitInternal, so
                    // it is restarted here with zero runs and the current time.
                    if (DateTimeUtils.Compare(data.InstallUtcDateTime, DateTime.MinValue) == 0)
                    {
                        data.ProductRuns = 0;
                        data.InstallUtcDateTime = DateTime.UtcNow;
                    }
                }
            }

            // Reached for a missing or foreign license and for a discarded Active license.
            // Example: a TrialExpired, Swapped, Disabled or RentalExpired license for the same
            // product is kept as it is.
            if (data == null)
            {
                data = new LicenseData
                       {
                           ProductName = productName,
                           ProductRuns = 0,
                           ProductStatus = ProductStatus.Trial,
                           InstallUtcDateTime = DateTime.UtcNow,
                       };
            }
            data.TotalTrialDays = totalTrialDays;
            // setPermissions true hides the file and lets every account rewrite it and the HKLM
            // key, so later runs without administrator rights can still save.
            SaveLicenseInfo(licenseFile, regKey, data, true);
        }

        /// <summary>
        /// Validates the serial number and activates it through the server. Network mode is
        /// switched off only after a successful activation, because DoNormalActivation throws on
        /// any failure.
        /// </summary>
        internal void Activate(string serialNumber)
        {
            if (string.IsNullOrEmpty(serialNumber))
                throw new SwpException(Resources.Swp.Msg_EmptySerialNumber);

            if (!LicensePattern.IsValidSerialNumberFormat(serialNumber))
                throw new SwpException(Resources.Swp.Msg_InvalidSerialNumber);

            DoNormalActivation(serialNumber);
            UseNetworkLicense = false;
        }

        /// <summary>
        /// Reuses the existing acquirer when the server address is unchanged, and otherwise creates
        /// a new one and subscribes to its loss event. The address is saved before trying, while
        /// UseNetworkLicense becomes true only after AcquireLicense returns without throwing.
        /// </summary>
        internal void AcquireNetworkLicense(string serverName)
        {
            NetworkLicenseServerAddress = serverName;
            if (networkAcquier == null || serverName != networkAcquier.ServerAddress)
            {
                networkAcquier = new NetworkLicenseAcquirer(serverName, NetworkLicenseServerPort, productName, productVersion);
                networkAcquier.NetworkLicenseLostEvent += OnNetworkLicenseAcquirerNetworkLicenseLostEvent;
            }
            networkAcquier.AcquireLicense();
            UseNetworkLicense = true;
        }

        /// <summary>
        /// Synchronous version of the license-info query for the current serial number. It updates
        /// expiration, Disabled status, rental dates and version range, saves, and recomputes
        /// supportedVersion. It does nothing when there is no serial number.
        /// </summary>
        internal void UpdateLicense()
        {
            if (string.IsNullOrEmpty(CurrentSerialNumber))
                return;

            try
            {
                CheckLicenseInfoServerRequest request = new CheckLicenseInfoServerRequest(CurrentSerialNumber, productName);
                Dictionary<string, string> clientHeaderInfo = new Dictionary<string, string>();
                // These header entries ask the server to include expiration and rental dates in
                // the response.
                clientHeaderInfo.Add("ExpirationDate", "1");
                clientHeaderInfo.Add("RentalDates", "1");
                clientHeaderInfo.Add("RequestVersion", 1.ToString());

                HttpWebRequest httpRequest = HttpRequestHelper.PrepareHttpRequest(checkLicenseInfoServerUrl, request, connSettings, clientHeaderInfo);
                using (HttpWebResponse httpResponse = (HttpWebResponse) httpRequest.GetResponse())
                {
                    s_log.Info("[UpdateLicense] - response status code: " + (int) httpResponse.StatusCode);
                    switch ((int) httpResponse.StatusCode)
                    {
                        case 200:
                            using (StreamReader sr = new StreamReader(httpResponse.GetResponseStream(), Encoding.UTF8))
                            {
                                string content = sr.ReadToEnd();
                                if (string.IsNullOrEmpty(content))
                                    throw new SwpException(Resources.Swp.CheckUpdateError);

                                CheckLicenseInfoServerResponse response = new CheckLicenseInfoServerResponse(content);
                                if (license.ExpirationDate != response.ExpirationDate)
                                {
                                    license.ExpirationDate = response.ExpirationDate;
                                    license.ExpirationDateInfoShown = false;
                                }
                                if (response.Disabled)
                                {
                                    license.ProductStatus = ProductStatus.Disabled;
                                }
                                license.RentalStartDate = response.RentalStartDate;
                                license.RentalEndDate = response.RentalEndDate;
                                license.LowestVersion = response.LowestVersion;
                                license.HighestVersion = response.HighestVersion;
                                license.LowestVersionDescription = response.LowestVersionDescription;
                                license.HighestVersionDescription = response.HighestVersionDescription;
                                SaveLicenseInfo(dataFile, regKeyPath, license, false);
                                CheckCurrentVersionSupported();
                            }
                            break;
                        // 210 and 213 both mean an invalid serial number and 211 an invalid
                        // version; other success-class codes report the status name and
                        // description.
                        case 210:
                        case 213:
                            throw new SwpException(Resources.Swp.Msg_InvalidSerialNumber);
                        case 211:
                            throw new SwpException(Resources.Swp.Msg_InvalidVersion);
                        default:
                            throw new SwpException(string.Format(Resources.Swp.ServerConnectionErrorWithDetails, GetStatusDetails(httpResponse)));
                    }
                }
            }
            catch (WebException wex)
            {
                s_log.Error("[CheckLicenseInfoOperation] -  web exception", wex);
                if (wex.Status == WebExceptionStatus.ConnectFailure)
                    throw new SwpException(Resources.Swp.Msg_ServerNotAvailable, wex);

                if (wex.Response != null)
                {
                    HttpWebResponse errorResponse = wex.Response as HttpWebResponse;
                    if (errorResponse != null && errorResponse.StatusCode == HttpStatusCode.ProxyAuthenticationRequired)
                        throw new SwpException(Resources.Swp.Msg_ProxyAuthenticationRequired, wex);
                }
                throw new SwpException(Resources.Swp.ServerConnectionError, wex);
            }
            catch (SwpException sex)
            {
                s_log.Error("[CheckLicenseInfoOperation] - swp exception", sex);
                throw;
            }
            catch (Exception ex)
            {
                s_log.Error("[CheckLicenseInfoOperation] -  exception", ex);
                throw new SwpException(Resources.Swp.ServerConnectionError, ex);
            }
        }

        /// <summary>
        /// Every set writes both network settings to the registry, so the choice survives a restart
        /// and InitInternal reads it back.
        /// </summary>
        internal bool UseNetworkLicense
        {
            get
            {
                return useNetworkLicense;
            }
            set
            {
                useNetworkLicense = value;
                SaveNetworkLicenseInfoToRegistry();
            }
        }

        /// <summary>
        /// Saved together with UseNetworkLicense, so the registry always holds the pair as last
        /// set.
        /// </summary>
        internal string NetworkLicenseServerAddress
        {
            get
            {
                return networkLicenseServerAddress;
            }
            set
            {
                networkLicenseServerAddress = value;
                SaveNetworkLicenseInfoToRegistry();
            }
        }

        internal bool IsNetworkLicenseAcquired
        {
            get
            {
                bool ret = networkAcquier != null && networkAcquier.LicenseAcquired;
                return ret;
            }
        }

        internal string SingleLicenseSerialNumber
        {
            get
            {
                return license.ProductSN;
            }
        }

        internal bool IsUsingBorrowedLicense
        {
            get
            {
                bool ret = license != null && license.BorrowedLicense != null;
                return ret;
            }
        }

        /// <summary>
        /// Same as IsUsingBorrowedLicense but also requires supportedVersion, which
        /// CheckBorrowedLicenseVersionSupported sets from the borrowed license's own range.
        /// </summary>
        internal bool IsBorrowedLicenseValid
        {
            get
            {
                bool ret = license != null && license.BorrowedLicense != null && supportedVersion;
                return ret;
            }
        }

        /// <summary>
        /// Takes the borrowed license's bound when one is in use, because a borrowed license
        /// carries its own version range.
        /// </summary>
        internal string HighestSupportedVersion
        {
            get
            {
                return IsUsingBorrowedLicense ? license.BorrowedLicense.HighestVersion : license.HighestVersion;
            }
        }

        internal bool IsCurrentVersionSupported
        {
            get
            {
                return supportedVersion;
            }
        }

        /// <summary>
        /// Loads the license and corrects its status for this run. The file copy is preferred and
        /// each copy must name this product; if neither qualifies the application cannot start.
        /// Trials are expired by elapsed days or a clock set back, and Active licenses are checked
        /// for the rental window and version. Finally the usage time is stamped, both copies are
        /// saved, and the network settings are read.
        /// </summary>
        private void InitInternal(string serverUrl, string productName, string productVersion, string licenseFile,
                                  IConnectionSettings connectionSettings, string hklmRegistryKeyPath)
        {
            if (initialized)
                return;

            // Set before loading, so Init and the constructor run this body at most once per
            // instance.
            initialized = true;
            this.productName = productName;
            this.productVersion = productVersion;
            checkLicenseInfoServerUrl = serverUrl;
            connSettings = connectionSettings;
            dataFile = licenseFile;
            if (string.IsNullOrEmpty(hklmRegistryKeyPath))
            {
                // Example: product "Tool" with no override gives
                // HKEY_LOCAL_MACHINE\Software\FenroNor\PlantTools\Tool.
                regKeyPath = ConfigRegistryHKLM + productName;
            }
            else
            {
                regKeyPath = hklmRegistryKeyPath;
            }

            LicenseData fileLicense = LoadLicenseFromFile(licenseFile);
            if (fileLicense != null && fileLicense.ProductName != productName)
                fileLicense = null;

            LicenseData regLicense = LoadLicenseFromRegistry(productName, regKeyPath);
            if (regLicense != null && regLicense.ProductName != productName)
                regLicense = null;

            license = fileLicense ?? regLicense;
            if (license == null)
                throw new SwpException(Resources.Swp.Msg_AppCannotStart);

            if (license.ProductStatus == ProductStatus.Trial)
            {
                if (DateTimeUtils.IsMinDateTime(license.InstallUtcDateTime))
                {
                    s_log.Info("[InitInternal] - install date is set to min value => expire trial");
                    license.ProductStatus = ProductStatus.TrialExpired;
                }
                else
                {
                    // An install time more than two hours after the current UTC time means the
                    // clock was moved back, and the trial ends. The two hours allow for small
                    // clock differences.
                    if (license.InstallUtcDateTime > DateTime.UtcNow.AddHours(2))
                    {
                        license.ProductStatus = ProductStatus.TrialExpired;
                        calcTrialDaysLeft = 0;
                    }
                    else
                    {
                        TimeSpan ts = DateTime.UtcNow - license.InstallUtcDateTime;
                        // Only whole days count: 29 days and 23 hours elapsed of a 30-day trial
                        // leaves 1 day, and 30 days leaves 0, which expires the trial.
                        calcTrialDaysLeft = license.TotalTrialDays - ts.Days;
                        if (calcTrialDaysLeft <= 0)
                        {
                            license.ProductStatus = ProductStatus.TrialExpired;
                            calcTrialDaysLeft = 0;
                        }
                    }

                    if (license.ProductStatus == ProductStatus.Trial)
                    {
                        if (!DateTimeUtils.IsMinDateTime(license.LastUsageUtcDateTime))
                        {
                            // The last-usage stamp from a previous run acts as a second guard: if
                            // it lies more than two hours ahead of now, the clock was set back
                            // after that run.
                            if (license.LastUsageUtcDateTime > DateTime.UtcNow.AddHours(2))
                            {
                                license.ProductStatus = ProductStatus.TrialExpired;
                                calcTrialDaysLeft = 0;
                            }
                        }
                    }
                }
            }
            else if (license.ProductStatus == ProductStatus.Active)
            {
                if (license.RentalStartDate != null && license.RentalEndDate != null)
                {
                    // The window includes both end dates, compared by local date. A day before the
                    // start or after the end both give RentalExpired.
                    if (DateTime.Now.Date > license.RentalEndDate.Value.Date ||
                        DateTime.Now.Date < license.RentalStartDate.Value.Date)
                    {
                        license.ProductStatus = ProductStatus.RentalExpired;
                    }
                }
                // Runs after the rental check. For a license that has just become RentalExpired it
                // only sets supportedVersion to true.
                CheckCurrentVersionSupported();
            }

            // Runs last so that, while a borrowed license is in use, the borrowed version range
            // decides supportedVersion.
            if (IsUsingBorrowedLicense)
                CheckBorrowedLicenseVersionSupported();

            license.LastUsageUtcDateTime = DateTime.UtcNow;
            // Saved without changing permissions. This also writes any status change made above,
            // so an expired trial stays expired even if the clock is later corrected.
            SaveLicenseInfo(dataFile, regKeyPath, license, false);
            // Read after saving the license, so the network flag and server reflect the registry
            // values, with false and "localhost" used when they are missing.
            LoadNetworkLicenseInfoFromRegistry();
        }

        /// <summary>
        /// Decides whether the background license-info query is worth running. Unlike
        /// IsLicenseValid it ignores supportedVersion, so a borrowed license or an Active license
        /// outside its version range still qualifies.
        /// </summary>
        private bool HasUsableLicense()
        {
            bool ret;
            if (license.ProductStatus == ProductStatus.Trial)
            {
                ret = true;
            }
            else if (IsUsingBorrowedLicense)
            {
                ret = true;
            }
            else if (UseNetworkLicense)
            {
                ret = networkAcquier != null && networkAcquier.LicenseAcquired;
            }
            else
            {
                ret = license.ProductStatus == ProductStatus.Active;
            }
            return ret;
        }

        /// <summary>
        /// Starts from true, so every non-Active status and an empty product version count as
        /// supported. Only an Active license whose range rejects productVersion gives false.
        /// </summary>
        private void CheckCurrentVersionSupported()
        {
            supportedVersion = true;
            if (license.ProductStatus == ProductStatus.Active)
            {
                if (!string.IsNullOrEmpty(productVersion))
                {
                    if (!VersionsInterval.IsVersionValid(productVersion, license.LowestVersion, license.HighestVersion))
                        supportedVersion = false;
                }
            }
        }

        /// <summary>
        /// Does nothing without a borrowed license. Otherwise it checks productVersion against the
        /// borrowed range and overrides any earlier result.
        /// </summary>
        private void CheckBorrowedLicenseVersionSupported()
        {
            if (IsUsingBorrowedLicense)
            {
                supportedVersion = true;
                if (!string.IsNullOrEmpty(productVersion))
                {
                    if (!VersionsInterval.IsVersionValid(productVersion, license.BorrowedLicense.LowestVersion, license.BorrowedLicense.HighestVersion))
                        supportedVersion = false;
                }
            }
        }

        /// <summary>
        /// Closes the session, then unsubscribes and drops the acquirer so a later acquisition
        /// starts fresh. Exceptions are logged at debug level and not passed on, which keeps
        /// Dispose from throwing.
        /// </summary>
        private void ReleaseNetworkLicenseInternal()
        {
            try
            {
                if (networkAcquier != null)
                {
                    s_log.Debug("[ReleaseNetworkLicenseInternal] - about to close license acquirer");
                    networkAcquier.Close();
                    s_log.Debug("[ReleaseNetworkLicenseInternal] - license acquirer closed");
                    networkAcquier.NetworkLicenseLostEvent -= OnNetworkLicenseAcquirerNetworkLicenseLostEvent;
                    networkAcquier = null;
                }
            }
            catch (Exception ex)
            {
                s_log.Debug("[ReleaseNetworkLicenseInternal] - caught away exception", ex);
            }
        }

        private void ShowActivationForm(bool centerScreen)
        {
            // An activation form that is still open and visible blocks a second one from
            // appearing.
            if (actForm != null && !actForm.IsDisposed && actForm.Visible)
                return;

            actForm = new ActivationForm(this)
                      {
                          StartPosition = centerScreen ? FormStartPosition.CenterScreen : FormStartPosition.CenterParent
                      };
            // Modal. When the form is not centered on the screen it is centered on owner.
            actForm.ShowDialog(owner);
        }

        private void ShowActivationForm()
        {
            ShowActivationForm(false);
        }

        /// <summary>
        /// Both values are written on every change. The boolean is stored as its text, which is why
        /// the load step below reads it back with bool.TryParse. Failures are only logged.
        /// </summary>
        private void SaveNetworkLicenseInfoToRegistry()
        {
            try
            {
                Registry.SetValue(regKeyPath, UseNetworkLicenseString, useNetworkLicense);
                Registry.SetValue(regKeyPath, NetworkLicenseAddressString, networkLicenseServerAddress);
            }
            catch (Exception ex)
            {
                s_log.Error("[SaveNetworkLicenseInfoToRegistry] - caught away exception", ex);
            }
        }

        private void LoadNetworkLicenseInfoFromRegistry()
        {
            try
            {
                // Registry.GetValue returns null when the key is missing, and the ToString call
                // then throws; the catch leaves the current values in place. A missing or
                // unparsable flag becomes false.
                bool.TryParse(Registry.GetValue(regKeyPath, UseNetworkLicenseString, false).ToString(), out useNetworkLicense);
                networkLicenseServerAddress = (string) Registry.GetValue(regKeyPath, NetworkLicenseAddressString, "localhost");
            }
            catch (Exception ex)
            {
                s_log.Error("[LoadNetworkLicenseInfoFromRegistry] - caught away exception", ex);
            }
        }

        /// <summary>
        /// Activates a serial number for this machine through the activation server and, on a 200
        /// response, fills the license with the returned codes, dates and version range. The
        /// specific status codes become specific SwpExceptions, which the first catch rethrows
        /// unchanged.
        /// </summary>
        private void DoNormalActivation(string serialNumber)
        {
            // A serial number exported from this machine cannot be activated here again; a
            // different one can.
            if (license.ProductStatus == ProductStatus.Swapped)
            {
                if (license.ProductSN == serialNumber)
                    throw new SwpException(Resources.Swp.Msg_SNAlreadyExported);
            }

            try
            {
                RequestCode requestCode = new RequestCode(serialNumber, productName, productVersion);
                ActivationServerRequest request = new ActivationServerRequest(requestCode);
                Dictionary<string, string> clientHeaderInfo = new Dictionary<string, string>();
                clientHeaderInfo.Add("ExpirationDate", "1");
                clientHeaderInfo.Add("RentalDates", "1");
                clientHeaderInfo.Add("RequestVersion", 1.ToString());
                clientHeaderInfo.Add("CurrentVersion", productVersion);

                HttpWebRequest httpRequest = HttpRequestHelper.PrepareHttpRequest(checkLicenseInfoServerUrl, request, connSettings, clientHeaderInfo);
                using (HttpWebResponse httpResponse = (HttpWebResponse) httpRequest.GetResponse())
                {
                    switch ((int) httpResponse.StatusCode)
                    {
                        case 200:
                            string content;
                            using (StreamReader sr = new StreamReader(httpResponse.GetResponseStream(), Encoding.UTF8))
                            {
                                content = sr.ReadToEnd();
                            }
                            httpResponse.Close();
                            if (string.IsNullOrEmpty(content))
                                throw new SwpException(Resources.Swp.Msg_ActivationProblem);

                            ActivationServerResponse response = new ActivationServerResponse(content);
                            license.ProductAC = response.ActivationCode.GetAsString();
                            license.ProductRC = request.RequestCode.GetAsString();
                            license.ProductSN = request.RequestCode.SerialNumber;
                            license.ProductStatus = ProductStatus.Active;
                            license.ExpirationDate = response.ExpirationDate;
                            license.RentalStartDate = response.RentalStartDate;
                            license.RentalEndDate = response.RentalEndDate;
                            license.LowestVersion = response.LowestVersion;
                            license.HighestVersion = response.HighestVersion;
                            license.LowestVersionDescription = response.LowestVersionDescription;
                            license.HighestVersionDescription = response.HighestVersionDescription;
                            // The activation response already carried the license-info data, so
                            // the separate background query is marked done.
                            checkLicenseInfoDone = true;
                            SaveLicenseInfo(dataFile, regKeyPath, license, false);
                            break;
                        case 210:
                        case 213:
                            throw new SwpException(Resources.Swp.Msg_InvalidSerialNumber);
                        case 211:
                            throw new SwpException(string.Format(Resources.Swp.Msg_ActivationProblemWithStatusCode, Resources.Swp.Msg_InvalidVersion));
                        case 214:
                        case 215:
                            throw new SwpException(Resources.Swp.Msg_LicenseActivatedForAnotherHwd);
                        case 216:
                            throw new SwpException(Resources.Swp.Msg_NotSupportedVersionForActivation);
                        // 218 means the request fell outside the rental period. The dates in the
                        // response body are included in the message when they can be parsed.
                        case 218:
                            throw new SwpException(GetOutOfRentalPeriodMessage(httpResponse));
                        default:
                            s_log.Error("[DoNormalActivation] - status code: " + (int) httpResponse.StatusCode);
                            throw new SwpException(string.Format(Resources.Swp.Msg_ActivationProblemWithStatusCode, GetStatusDetails(httpResponse)));
                    }
                }
            }
            catch (SwpException)
            {
                throw;
            }
            catch (WebException wex)
            {
                s_log.Warn("[DoNormalActivation] - exception", wex);
                if (wex.Status == WebExceptionStatus.ConnectFailure)
                    throw new SwpException(Resources.Swp.Msg_ServerNotAvailable, wex);

                if (wex.Response != null)
                {
                    HttpWebResponse errorResponse = wex.Response as HttpWebResponse;
                    if (errorResponse != null && errorResponse.StatusCode == HttpStatusCode.ProxyAuthenticationRequired)
                        throw new SwpException(Resources.Swp.Msg_ProxyAuthenticationRequired, wex);
                }
                throw new SwpException(Resources.Swp.Msg_ActivationProblem, wex);
            }
            catch (Exception ex)
            {
                s_log.Error("[DoNormalActivation] - exception", ex);
                throw new SwpException(Resources.Swp.Msg_ActivationProblem, ex);
            }
        }

        /// <summary>
        /// Joins the status name and description. Example: an unnamed code such as 299 with the
        /// description "Odd" gives "299 Odd".
        /// </summary>
        private static string GetStatusDetails(HttpWebResponse response)
        {
            string ret = response.StatusCode.ToString();
            if (!string.IsNullOrEmpty(response.StatusDescription))
                ret = ret + " " + response.StatusDescription;
            return ret;
        }

        /// <summary>
        /// Falls back to the message without dates unless both rental dates were read.
        /// </summary>
        private static string GetOutOfRentalPeriodMessage(HttpWebResponse response)
        {
            DateTime? rentalStartDate;
            DateTime? rentalEndDate;
            ReadRentalDates(response, out rentalStartDate, out rentalEndDate);

            string ret;
            if (rentalStartDate.HasValue && rentalEndDate.HasValue)
            {
                ret = string.Format(Resources.Swp.Msg_FailedToActivateLicense_OutOfRentalPeriod_Dates,
                                    rentalStartDate.Value.Date.ToString("dd-MMM-yyyy"),
                                    rentalEndDate.Value.Date.ToString("dd-MMM-yyyy"));
            }
            else
            {
                ret = Resources.Swp.Msg_FailedToActivateLicense_OutOfRentalPeriod;
            }
            return ret;
        }

        /// <summary>
        /// Reads the response body and parses it as rental dates. Any parse failure is swallowed,
        /// leaving both dates null. The body is consumed, so it cannot be read again.
        /// </summary>
        private static void ReadRentalDates(HttpWebResponse response, out DateTime? rentalStartDate, out DateTime? rentalEndDate)
        {
            rentalStartDate = null;
            rentalEndDate = null;
            Stream stream = response.GetResponseStream();
            if (stream != null)
            {
                using (StreamReader sr = new StreamReader(stream, Encoding.UTF8))
                {
                    string content = sr.ReadToEnd();
                    if (!string.IsNullOrEmpty(content))
                    {
                        try
                        {
                            RentalDatesServerResponse datesResponse = new RentalDatesServerResponse(content);
                            rentalStartDate = datesResponse.RentalStartDate;
                            rentalEndDate = datesResponse.RentalEndDate;
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Swapped activation for an imported license. A new RequestCode is built for this machine,
        /// and the old request code and activation code prove the license was released elsewhere.
        /// On a 200 response the current license gets the new codes and the server's data; the
        /// imported record's other fields are not copied.
        /// </summary>
        private void SetLicense(LicenseData importedLicense)
        {
            try
            {
                RequestCode requestCode = new RequestCode(importedLicense.ProductSN, productName, productVersion);
                RequestCode oldRequestCode = new RequestCode(importedLicense.ProductRC);
                ActivationCode oldActivationCode = new ActivationCode(importedLicense.ProductAC);
                SwappedActivationServerRequest request = new SwappedActivationServerRequest(requestCode, oldRequestCode, oldActivationCode);
                Dictionary<string, string> clientHeaderInfo = new Dictionary<string, string>();
                clientHeaderInfo.Add("ExpirationDate", "1");
                clientHeaderInfo.Add("RentalDates", "1");
                clientHeaderInfo.Add("RequestVersion", 1.ToString());
                clientHeaderInfo.Add("CurrentVersion", productVersion);

                HttpWebRequest httpRequest = HttpRequestHelper.PrepareHttpRequest(checkLicenseInfoServerUrl, request, connSettings, clientHeaderInfo);
                using (HttpWebResponse httpResponse = (HttpWebResponse) httpRequest.GetResponse())
                {
                    switch ((int) httpResponse.StatusCode)
                    {
                        case 200:
                            string content;
                            using (StreamReader sr = new StreamReader(httpResponse.GetResponseStream(), Encoding.UTF8))
                            {
                                content = sr.ReadToEnd();
                            }
                            httpResponse.Close();
                            if (string.IsNullOrEmpty(content))
                                throw new SwpException(Resources.Swp.Msg_ActivationProblem);

                            SwappedActivationServerResponse response = new SwappedActivationServerResponse(content);
                            license.ProductAC = response.ActivationCode.GetAsString();
                            license.ProductRC = request.RequestCode.GetAsString();
                            license.ProductSN = request.RequestCode.SerialNumber;
                            license.ProductStatus = ProductStatus.Active;
                            license.ExpirationDate = response.ExpirationDate;
                            license.RentalStartDate = response.RentalStartDate;
                            license.RentalEndDate = response.RentalEndDate;
                            license.LowestVersion = response.LowestVersion;
                            license.HighestVersion = response.HighestVersion;
                            license.LowestVersionDescription = response.LowestVersionDescription;
                            license.HighestVersionDescription = response.HighestVersionDescription;
                            // The swap response carried the license-info data, so no separate
                            // query is needed.
                            checkLicenseInfoDone = true;
                            SaveLicenseInfo(dataFile, regKeyPath, license, false);
                            break;
                        case 210:
                        case 213:
                            throw new SwpException(Resources.Swp.Msg_InvalidSerialNumber);
                        case 211:
                            throw new SwpException(string.Format(Resources.Swp.Msg_ActivationProblemWithStatusCode, Resources.Swp.Msg_InvalidVersion));
                        case 214:
                        case 215:
                            throw new SwpException(Resources.Swp.Msg_LicenseActivatedForAnotherHwd);
                        case 216:
                            throw new SwpException(Resources.Swp.Msg_NotSupportedVersionForActivation);
                        case 218:
                            throw new SwpException(GetOutOfRentalPeriodMessage(httpResponse));
                        default:
                            s_log.Error("[DoSwappedActivation] - status code: " + (int) httpResponse.StatusCode);
                            throw new SwpException(string.Format(Resources.Swp.Msg_ActivationProblemWithStatusCode, GetStatusDetails(httpResponse)));
                    }
                }
            }
            catch (SwpException)
            {
                throw;
            }
            catch (WebException wex)
            {
                s_log.Warn("[DoSwappedActivation] - exception", wex);
                if (wex.Status == WebExceptionStatus.ConnectFailure)
                    throw new SwpException(Resources.Swp.Msg_ServerNotAvailable, wex);

                if (wex.Response != null)
                {
                    HttpWebResponse errorResponse = wex.Response as HttpWebResponse;
                    if (errorResponse != null && errorResponse.StatusCode == HttpStatusCode.ProxyAuthenticationRequired)
                        throw new SwpException(Resources.Swp.Msg_ProxyAuthenticationRequired, wex);
                }
                throw new SwpException(Resources.Swp.Msg_ActivationProblem, wex);
            }
            catch (Exception ex)
            {
                throw new SwpException(Resources.Swp.Msg_ActivationProblem, ex);
            }
        }

        /// <summary>
        /// Starts the one-time background license-info query. The flag is set before the
        /// serial-number check, so an empty serial number also counts as done. The operation gets
        /// its own copy of the connection settings, and the lambda passes along the mode in use
        /// when the query started.
        /// </summary>
        private void StartCheckLicenseInfo(bool usingNetworkOrBorrowedLicense)
        {
            using (ExecutionTimeLogger l = new ExecutionTimeLogger(s_log, 0, usingNetworkOrBorrowedLicense.ToString()))
            {
                if (checkLicenseInfoDone)
                    return;

                checkLicenseInfoDone = true;
                if (string.IsNullOrEmpty(CurrentSerialNumber))
                    return;

                CheckLicenseInfoServerRequest request = new CheckLicenseInfoServerRequest(CurrentSerialNumber, productName);
                FenroNor.PlantToolsCommon.ConnectionSettings settings = null;
                if (connSettings != null)
                    settings = connSettings.Clone();

                licenseInfoOp = new CheckLicenseInfoOperation(checkLicenseInfoServerUrl, settings, true);
                licenseInfoOp.OperationCompleted += (sender, e) => OnCheckLicenseInfoOperationCompleted(sender, e, usingNetworkOrBorrowedLicense);
                licenseInfoOp.OperationFailed += OnCheckLicenseInfoOperationFailed;
                licenseInfoOp.Start(request);
            }
        }

        /// <summary>
        /// A borrowed license whose end date is before today's date is returned to its server when
        /// possible and cleared locally in any case. Example: an end date of today keeps it, and
        /// yesterday's removes it.
        /// </summary>
        private void CheckBorrowedLicenseEndDate(bool silent)
        {
            if (!IsUsingBorrowedLicense)
                return;

            if (license.BorrowedLicense.EndDate < DateTime.Now.Date)
            {
                try
                {
                    ReturnBorrowedLicense(license.BorrowedLicense.NetworkLicenseServerAddress);
                    if (!IsUsingBorrowedLicense)
                    {
                        if (!silent)
                            UserMessage.ShowInfo(Owner, productName, Resources.Swp.Msg_BorrowedLicenseAutomaticallyReturned);
                    }
                }
                catch (Exception ex)
                {
                    s_log.Debug("CheckBorrowedLicenseEndDate", ex);
                }

                // Still set only when the server return failed. The local copy is dropped anyway,
                // because the borrow period is over.
                if (IsUsingBorrowedLicense)
                {
                    license.BorrowedLicense = null;
                    SaveLicenseInfo(dataFile, regKeyPath, license, false);
                    if (!silent)
                        UserMessage.ShowInfo(Owner, productName, Resources.Swp.Msg_BorrowedLicenseEndDateExpired);
                }
            }
        }

        /// <summary>
        /// Asks the borrowing server whether the borrowed license still stands. Codes 239 and 240
        /// make it drop the license. Any other code and every exception leave it in place, so an
        /// offline machine keeps working until the end date.
        /// </summary>
        private void ConfirmBorrowedLicenseValidity()
        {
            try
            {
                if (!initialized)
                    throw new SwpException("License not initialized");

                if (!IsUsingBorrowedLicense)
                {
                    s_log.Debug("No borrowed license");
                    return;
                }

                string userName = Environment.UserName;
                string machineName = Environment.MachineName;
                string serverName = license.BorrowedLicense.NetworkLicenseServerAddress;
                // Older borrowed records may lack the server address, so the last network server
                // saved in the registry is used instead.
                if (string.IsNullOrEmpty(serverName))
                    serverName = NetworkLicenseServerAddress;

                if (string.IsNullOrEmpty(serverName))
                {
                    s_log.Debug("Failed to check borrowed license validity.");
                    return;
                }

                ConfirmBorrowedLicensePLSRequest request = new ConfirmBorrowedLicensePLSRequest(productName, license.BorrowedLicense.License, machineName, userName);
                string plsUrl = string.Format("http://{0}:{1}/NetworkLicense/", serverName, NetworkLicenseServerPort);
                Dictionary<string, string> clientHeaderInfo = new Dictionary<string, string>();
                if (!string.IsNullOrEmpty(productVersion))
                {
                    clientHeaderInfo.Add("CurrentVersion", productVersion);
                }
                clientHeaderInfo.Add("RequestVersion", 1.ToString());

                HttpWebRequest httpRequest = HttpRequestHelper.PrepareHttpRequest(plsUrl, request, clientHeaderInfo);
                using (HttpWebResponse httpResponse = (HttpWebResponse) httpRequest.GetResponse())
                {
                    s_log.Debug("[ConfirmBorrowedLicenseValidity] - status: " + httpResponse.StatusCode);
                    switch ((int) httpResponse.StatusCode)
                    {
                        case 239:
                        case 240:
                            license.BorrowedLicense = null;
                            SaveLicenseInfo(dataFile, regKeyPath, license, false);
                            break;
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Builds the supported-versions text from whichever bounds exist, adding each description
        /// in parentheses. Example: "2.0" with "Beta" and "3.1" gives the label followed by "2.0
        /// (Beta) - 3.1". Lowest only gives "&gt;= 2.0", highest only "&lt;= 3.1", and no bounds
        /// give null.
        /// </summary>
        private string GetVersionInfoRangeString(string lowestVersion, string highestVersion,
                                                 string lowestVersionDescription, string highestVersionDescription)
        {
            string ret;
            if (!string.IsNullOrEmpty(lowestVersion) && !string.IsNullOrEmpty(highestVersion))
            {
                string lowest = lowestVersion;
                if (!string.IsNullOrEmpty(lowestVersionDescription))
                    lowest = string.Format("{0} ({1})", lowestVersion, lowestVersionDescription);
                string highest = highestVersion;
                if (!string.IsNullOrEmpty(highestVersionDescription))
                    highest = string.Format("{0} ({1})", highestVersion, highestVersionDescription);
                ret = string.Format("{0} {1} - {2}", Resources.Swp.SupportedVersions, lowest, highest);
            }
            else if (!string.IsNullOrEmpty(lowestVersion) && string.IsNullOrEmpty(highestVersion))
            {
                string lowest = lowestVersion;
                if (!string.IsNullOrEmpty(lowestVersionDescription))
                    lowest = string.Format("{0} ({1})", lowestVersion, lowestVersionDescription);
                ret = string.Format("{0} >= {1}", Resources.Swp.SupportedVersions, lowest);
            }
            else if (string.IsNullOrEmpty(lowestVersion) && !string.IsNullOrEmpty(highestVersion))
            {
                string highest = highestVersion;
                if (!string.IsNullOrEmpty(highestVersionDescription))
                    highest = string.Format("{0} ({1})", highestVersion, highestVersionDescription);
                ret = string.Format("{0} <= {1}", Resources.Swp.SupportedVersions, highest);
            }
            else
            {
                ret = null;
            }
            return ret;
        }

        /// <summary>
        /// Decrypts the license file with the file key and deserializes the XML with DTD processing
        /// prohibited and no resolver. Any failure returns null, so the caller falls back to the
        /// registry copy.
        /// </summary>
        private static LicenseData LoadLicenseFromFile(string file)
        {
            if (!File.Exists(file))
                return null;

            FileStream fs = null;
            CryptoStream cs = null;
            try
            {
                RijndaelManaged rijndael = new RijndaelManaged();
                ICryptoTransform decryptor = rijndael.CreateDecryptor(Convert.FromBase64String(SymmetricKeys.FileSymKey),
                                                                      Convert.FromBase64String(SymmetricKeys.FileSymIV));
                fs = new FileStream(file, FileMode.Open, FileAccess.Read);
                cs = new CryptoStream(fs, decryptor, CryptoStreamMode.Read);
                XmlSerializer serializer = new XmlSerializer(typeof (LicenseData));
                XmlReaderSettings readerSettings = new XmlReaderSettings
                                                   {
                                                       DtdProcessing = DtdProcessing.Prohibit,
                                                       XmlResolver = null
                                                   };
                using (XmlReader reader = XmlReader.Create(cs, readerSettings))
                {
                    // The return happens inside try, and the finally block still closes both
                    // streams before the method exits.
                    return serializer.Deserialize(reader) as LicenseData;
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                if (cs != null)
                {
                    try
                    {
                        cs.Close();
                    }
                    catch
                    {
                    }
                }
                if (fs != null)
                {
                    try
                    {
                        fs.Close();
                    }
                    catch
                    {
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Reads the REG_BINARY value, decrypts it with the registry key and parses the text with
        /// FromString. A missing value, a value of another type, bad ciphertext or a malformed
        /// string all give null.
        /// </summary>
        private static LicenseData LoadLicenseFromRegistry(string productName, string regKeyPath)
        {
            MemoryStream ms = null;
            CryptoStream cs = null;
            try
            {
                object value = Registry.GetValue(regKeyPath, RegValueName, null);
                if (value != null)
                {
                    byte[] encrypted = (byte[]) value;
                    RijndaelManaged rijndael = new RijndaelManaged();
                    ICryptoTransform decryptor = rijndael.CreateDecryptor(Convert.FromBase64String(SymmetricKeys.RegSymKey),
                                                                          Convert.FromBase64String(SymmetricKeys.RegSymIV));
                    ms = new MemoryStream(encrypted);
                    cs = new CryptoStream(ms, decryptor, CryptoStreamMode.Read);
                    // The buffer is as long as the ciphertext. Bytes left over after padding is
                    // removed stay zero, decode as NUL characters and end up in the empty last
                    // field, which FromString ignores.
                    byte[] decrypted = new byte[encrypted.Length];
                    cs.Read(decrypted, 0, decrypted.Length);
                    string str = Encoding.ASCII.GetString(decrypted);
                    return LicenseData.FromString(str);
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                if (cs != null)
                {
                    try
                    {
                        cs.Close();
                    }
                    catch
                    {
                    }
                }
                if (ms != null)
                {
                    try
                    {
                        ms.Close();
                    }
                    catch
                    {
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Encrypts the XML-serialized license into the file, creating its directory if needed.
        /// With setPermissions it also marks the file hidden and system and gives Everyone full
        /// control. Any failure becomes SwpException with the cannot-start message.
        /// </summary>
        private static void SaveLicenseToFile(string file, LicenseData data, bool setPermissions)
        {
            FileStream fs = null;
            CryptoStream cs = null;
            try
            {
                if (!File.Exists(file))
                {
                    string directory = Path.GetDirectoryName(file);
                    if (!string.IsNullOrEmpty(directory) && !Directory.Exists(directory))
                        Directory.CreateDirectory(directory);
                }

                // Truncate rewrites an existing file in place and keeps its attributes; CreateNew
                // is used only when no file exists yet.
                FileMode mode = File.Exists(file) ? FileMode.Truncate : FileMode.CreateNew;
                RijndaelManaged rijndael = new RijndaelManaged();
                ICryptoTransform encryptor = rijndael.CreateEncryptor(Convert.FromBase64String(SymmetricKeys.FileSymKey),
                                                                      Convert.FromBase64String(SymmetricKeys.FileSymIV));
                fs = new FileStream(file, mode, FileAccess.Write);
                cs = new CryptoStream(fs, encryptor, CryptoStreamMode.Write);
                XmlSerializer serializer = new XmlSerializer(typeof (LicenseData));
                // The final encrypted block is written only when cs.Close runs in the finally
                // block, so the file is complete only after this method returns.
                serializer.Serialize(cs, data);

                if (setPermissions)
                {
                    File.SetAttributes(file, FileAttributes.Hidden | FileAttributes.System);
                    FileSecurity security = new FileSecurity();
                    SecurityIdentifier everyone = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
                    security.AddAccessRule(new FileSystemAccessRule(everyone, FileSystemRights.FullControl, AccessControlType.Allow));
                    File.SetAccessControl(file, security);
                }
            }
            catch (Exception)
            {
                throw new SwpException(Resources.Swp.Msg_AppCannotStart);
            }
            finally
            {
                if (cs != null)
                {
                    try
                    {
                        cs.Close();
                    }
                    catch
                    {
                    }
                }
                if (fs != null)
                {
                    try
                    {
                        fs.Close();
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Encrypts the ASCII bytes of the license string with the registry key and stores them as
        /// binary. Registry.SetValue creates the key when it is missing. Setting permissions is
        /// best effort: its failures are logged and do not fail the save.
        /// </summary>
        private static void SaveLicenseToRegistry(string regKeyPath, LicenseData data, bool setPermissions)
        {
            try
            {
                string str = data.GetAsString();
                RijndaelManaged rijndael = new RijndaelManaged();
                ICryptoTransform encryptor = rijndael.CreateEncryptor(Convert.FromBase64String(SymmetricKeys.RegSymKey),
                                                                      Convert.FromBase64String(SymmetricKeys.RegSymIV));
                using (MemoryStream ms = new MemoryStream())
                using (CryptoStream cs = new CryptoStream(ms, encryptor, CryptoStreamMode.Write))
                {
                    // ASCII encoding replaces any non-ASCII character with '?', so such characters
                    // in names or descriptions do not survive the registry copy.
                    byte[] bytes = Encoding.ASCII.GetBytes(str);
                    cs.Write(bytes, 0, bytes.Length);
                    // Flushing the final block adds the padding before ToArray, so the stored
                    // bytes can be decrypted completely.
                    cs.FlushFinalBlock();
                    byte[] encrypted = ms.ToArray();
                    Registry.SetValue(regKeyPath, RegValueName, encrypted);

                    if (setPermissions)
                    {
                        try
                        {
                            const string hklm = "HKEY_LOCAL_MACHINE";
                            // Permissions are set only for keys under HKEY_LOCAL_MACHINE, because
                            // the key is reopened through Registry.LocalMachine with the root
                            // prefix removed.
                            if (regKeyPath.StartsWith(hklm, StringComparison.OrdinalIgnoreCase))
                            {
                                string subKeyPath = regKeyPath.Remove(0, hklm.Length);
                                subKeyPath = subKeyPath.TrimStart('\\', '/');
                                RegistryKey key = Registry.LocalMachine.OpenSubKey(subKeyPath, true);
                                if (key != null)
                                {
                                    SecurityIdentifier everyone = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
                                    RegistrySecurity security = key.GetAccessControl();
                                    // AddAccessRule needs an ACL in canonical order; for a
                                    // non-canonical ACL SetAccessRule is used instead, and the
                                    // case is logged.
                                    if (security.AreAccessRulesCanonical)
                                    {
                                        security.AddAccessRule(new RegistryAccessRule(everyone, RegistryRights.WriteKey, AccessControlType.Allow));
                                    }
                                    else
                                    {
                                        s_log.Error("[SaveR] - key not canonical");
                                        security.SetAccessRule(new RegistryAccessRule(everyone, RegistryRights.WriteKey, AccessControlType.Allow));
                                    }
                                    key.SetAccessControl(security);
                                    key.Close();
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            s_log.Error("[SaveR] - permissions", ex);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw new SwpException(Resources.Swp.Msg_AppCannotStart, ex);
            }
        }

        /// <summary>
        /// Writes both copies. It fails only when both writes fail, and then throws the file error;
        /// one successful copy is enough, because loading falls back from file to registry.
        /// </summary>
        private static void SaveLicenseInfo(string file, string regKeyPath, LicenseData data, bool setPermissions)
        {
            Exception fileException = null;
            try
            {
                SaveLicenseToFile(file, data, setPermissions);
            }
            catch (Exception ex)
            {
                fileException = ex;
            }

            Exception registryException = null;
            try
            {
                SaveLicenseToRegistry(regKeyPath, data, setPermissions);
            }
            catch (Exception ex)
            {
                registryException = ex;
            }

            if (fileException != null && registryException != null)
                throw fileException;
        }
    }
}
