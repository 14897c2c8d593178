/*
 * Holds a master network license (serial number, activation state, codes, licensed products and
 * borrowed licenses) and moves it between memory, an encrypted file and plain XML strings.
 * SaveToFile passes the whole object to CryptoHelper.SymEncrypt with the file key and IV, then
 * opens the file to every account. LoadFromFile decrypts with the same key pair and moves entries
 * from the older LicensedProducts element into Products. It then rewrites the file so that the
 * conversion is kept. GetAsString and FromString use XmlSerializer directly, with no encryption,
 * and are each other's inverse.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Xml.Serialization;
using FenroNor.PlantToolsCommon;
using log4net;

namespace FenroNor.Swp
{    
    public class MasterNetworkLicenseData
    {
        /// <summary>
        /// Records the exceptions that the two file methods catch and turn into false or null.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(MasterNetworkLicenseData));
        

        private string serialNumber;
        /// <summary>
        /// Gets or sets the license's serial number.
        /// </summary>
        public string SerialNumber
        {
            get
            {
                return serialNumber;
            }
            set
            {
                serialNumber = value;
            }
        }

        /// <summary>
        /// A new instance, or a deserialized one with no Status value, starts as NotActivated.
        /// </summary>
        private MasterNwLicenseStatus status = MasterNwLicenseStatus.NotActivated;
        /// <summary>
        /// Gets or sets the current activation state of the License.
        /// </summary>
        public MasterNwLicenseStatus Status
        {
            get
            {
                return status;
            }
            set
            {
                status = value;
            }
        }

        private string activationCode;
        /// <summary>
        /// Gets or sets the activation code (only used if the product needs to be activated).
        /// </summary>
        public string ActivationCode
        {
            get
            {
                return activationCode;
            }
            set
            {
                activationCode = value;
            }
        }

        private string requestCode;
        /// <summary>
        /// Gets or sets the request code (= encrypted request data).
        /// </summary>
        public string RequestCode
        {
            get
            {
                return requestCode;
            }
            set
            {
                requestCode = value;
            }
        }

        /// <summary>
        /// Starts as an empty list, not null, so LoadFromFile can add converted legacy products to
        /// it.
        /// </summary>
        private List<ProductData> products = new List<ProductData>();
        /// <summary>
        /// Gets or sets the licensed products and its data.
        /// </summary>
        public List<ProductData> Products
        {
            get
            {
                return products;
            }
            set
            {
                products = value;
            }
        }

        /// <summary>
        /// Maps the older LicensedProducts XML array. It is read only by LoadFromFile to convert
        /// legacy data and is set to null after that conversion.
        /// </summary>
        [XmlArray("LicensedProducts")]
        public List<StringIntPair> ObsoleteLicensedProducts { get; set; }

        private List<BorrowedLicense> borrowedLicenses = new List<BorrowedLicense>();
        /// <summary>
        /// Gets or sets the borrowed licenses.
        /// </summary>
        public List<BorrowedLicense> BorrowedLicenses
        {
            get
            {
                return borrowedLicenses;
            }
            set
            {
                borrowedLicenses = value;
            }
        }

        /// <summary>
        /// Has no initializer, unlike the other lists, so it stays null unless it is set or
        /// deserialized; readers must check for null.
        /// </summary>
        private List<string> borrowedLicensesToReset;
        /// <summary>
        /// Gets or sets serial numbers of borrowed licences to reset.
        /// </summary>
        public List<string> BorrowedLicensesToReset
        {
            get
            {
                return borrowedLicensesToReset;
            }
            set
            {
                borrowedLicensesToReset = value;
            }
        }

        /// <summary>
        /// Returns true only when both the encrypted write and the access-control change succeed.
        /// Any exception is logged and gives false, which can happen after the file has already
        /// been written.
        /// </summary>
        public bool SaveToFile(string fileName)
        {
            try
            {
                // encrypt and serialize this license information into the specified file
                CryptoHelper.SymEncrypt(fileName, this, SymmetricKeys.FileSymKey, SymmetricKeys.FileSymIV);

                // Applies a security descriptor with one explicit rule that grants full control to
                // the world SID (Everyone), so any account on the machine can read and replace the
                // file.
                var sid = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
                var fSecurity = new FileSecurity();
                fSecurity.AddAccessRule(new FileSystemAccessRule(sid,
                                                                    FileSystemRights.FullControl,
                                                                    AccessControlType.Allow));

                File.SetAccessControl(fileName, fSecurity);
                return true;
            }
            catch (Exception e)
            {
                log.Error("[SaveToFile] - exception caught", e);
                return false;
            }
        }

        /// <summary>
        /// Returns null on any failure, such as a missing file, wrong keys or unreadable content,
        /// so callers must check the result.
        /// </summary>
        public static MasterNetworkLicenseData LoadFromFile(string fileName)
        {
            try
            {
                // decrypt, check signature and deserialize the license information from the given file
                var license = (MasterNetworkLicenseData) CryptoHelper.SymDecrypt(fileName, typeof(MasterNetworkLicenseData),
                    SymmetricKeys.FileSymKey, SymmetricKeys.FileSymIV);

                // Each legacy pair becomes a ProductData with only its name and count set. For
                // example, key A with value 5 becomes ProductName A, Count 5, with every date and
                // version null.
                if ((license.ObsoleteLicensedProducts != null) && (license.ObsoleteLicensedProducts.Count > 0))
                {
                    foreach (var pair in license.ObsoleteLicensedProducts)
                    {
                        string productName = pair.Key;
                        int count = pair.Value;     
                        var product = new ProductData(productName, count, null, null, null, null, null, null, null);
                        license.Products.Add(product);
                    }

                    // After nulling, a later load of the rewritten file finds no legacy entries
                    // and skips this conversion.
                    license.ObsoleteLicensedProducts.Clear();
                    license.ObsoleteLicensedProducts = null;

                    // The result of SaveToFile is ignored here. A failed rewrite still returns the
                    // converted license, and the same conversion simply runs again on the next
                    // load.
                    try
                    {
                        license.SaveToFile(fileName);
                    }
                    catch (Exception)
                    {
                    }
                }

                return license;
            }
            catch (Exception e)
            {
                log.Error("[LoadFromFile] - exception caught", e);
                return null;
            }
        }

        /// <summary>
        /// Serializes with this.GetType(), so a derived instance is written as its own runtime
        /// type. The XML is returned as plain text.
        /// </summary>
        public string GetAsString()
        {
            var xmlserializer = new XmlSerializer(this.GetType());

            using (var ms = new StringWriter())
            {
                xmlserializer.Serialize(ms, this);
                var xmlString = ms.ToString();
                return xmlString;
            }
        }

        /// <summary>
        /// Unlike LoadFromFile, this does not catch errors. Null input or malformed XML throws to
        /// the caller instead of returning null.
        /// </summary>
        public static MasterNetworkLicenseData FromString(string serializedData)
        {
            var xmlserializer = new XmlSerializer(typeof(MasterNetworkLicenseData));

            using (TextReader tr = new StringReader(serializedData))
            {
                var licenseData = (MasterNetworkLicenseData)xmlserializer.Deserialize(tr);
                return licenseData;
            }
        }
    }
}
