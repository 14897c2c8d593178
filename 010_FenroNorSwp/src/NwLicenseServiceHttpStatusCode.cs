namespace FenroNor.Swp
{
  /// <summary>
  /// Service and extended responses when using network license service
  /// </summary>
  public enum NwLicenseServiceHttpStatusCode
  {
    /// <summary>
    /// Product is not licensed
    /// </summary>
    ProductNotLicensed = 230,
    /// <summary>
    /// No available free license for this product
    /// </summary>
    NoFreeLicense = 231,
    /// <summary>
    /// New license available
    /// </summary>
    NewLicenseAvailable = 232,
    /// <summary>
    /// Service unable to connect to TORNEVAN server service
    /// </summary>
    TORNEVANServerUnreachable = 233,
    /// <summary>
    /// The license has been activated for another hardware id
    /// </summary>
    LicenseActivatedForAnotherHwd = 234,
    /// <summary>
    /// Invalid master nw license used to export the given serial number
    /// </summary>
    InvalidMasterNwLicenseSerialNumber = 235,
    /// <summary>
    /// Master NW license not activated
    /// </summary>
    MasterNwLicenseNotActivated = 236,
    /// <summary>
    /// New license available. Current license already exported
    /// </summary>
    SerialNumberAlreadyExported = 237,
    /// <summary>
    /// Licensing problem
    /// </summary>
    Error = 238,
    /// <summary>
    /// No master nw license
    /// </summary>
    NoMasterNwLicense = 239,
    /// <summary>
    /// Borrowed license invalid
    /// </summary>
    BorrowedLicenseInvalid = 240,
    /// <summary>
    /// Client has no Licenses to borrow
    /// </summary>
    ProductHasNoLicensesToBorrow = 241,
	/// <summary>
    /// Product version not licensed
    /// </summary>
    ProductVersionNotLicensed = 242
  }
}
