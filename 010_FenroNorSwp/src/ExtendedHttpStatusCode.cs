namespace FenroNor.Swp
{
  /// <summary>
  /// Service and extended responses when contacting with licensing server
  /// </summary>
  public enum ExtendedHttpStatusCode
  {
    /// <summary>
    /// SN is not a valid one
    /// </summary>
    InvalidSerialNumber = 210,

    /// <summary>
    /// Product version is not valid
    /// </summary>
    InvalidVersion = 211,

    /// <summary>
    /// Product is not valid
    /// </summary>
    InvalidProduct = 212,

    /// <summary>
    /// Valid but not issued by the licensing server
    /// </summary>
    UnknownSerialNumber = 213,

    /// <summary>
    /// An invalid hardware id was produced for the machine the activation happens. Possibly
    /// there is a hardware change between the previous activation for a license and this
    /// one.
    /// </summary>
    InvalidHardwareId = 214,

    /// <summary>
    /// The license was already activated but for another hardware id
    /// </summary>
    SwappedActivationExists = 215,

    /// <summary>
    /// Seems that old versions of serial numbers does not support
    /// hardware id verifications
    /// </summary>
    NotSupportedVersion = 216,

    /// <summary>
    /// The license is not active
    /// </summary>
    InactiveLicense = 217,

    /// <summary>
    /// A license was activated for rent but it is out of rental period
    /// </summary>
    OutOfRentalPeriod = 218
  }
}
