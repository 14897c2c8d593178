using System.Xml.Serialization;
using FenroNor.Swp;

namespace RALDERIO.LicenseServer
{
    /// <summary>
    /// The type of the available License
    /// </summary>
    internal enum LicenseAvailability
    {
        /// <summary>
        /// The login has been successfull
        /// </summary>
        Available,
        /// <summary>
        /// All licenses have been used
        /// </summary>
        AllUsed,
        /// <summary>
        /// No license for the product
        /// </summary>
        NotAvailableForProduct,
        /// <summary>
        /// The client has successfully confirmed the license
        /// </summary>
        Confirmed,
        /// <summary>
        /// The client has confirmed with a not valid license but a new one is available
        /// </summary>
        NewAvailable,
        /// <summary>
        /// There is no licenses to be borrowed
        /// </summary>
        ProductHasNoLicensesToBorrow,
        /// <summary>
        /// The product is not present in the master
        /// </summary>
        ProductVersionNotLicensed
    }
}
