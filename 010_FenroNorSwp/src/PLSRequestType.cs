namespace FenroNor.Swp
{
  /// <summary>
  /// Types of requests
  /// </summary>
  public enum PLSRequestType
  {
    /// <summary>
    /// Request for new license
    /// </summary>
    GetLicense = 0,

    /// <summary>
    /// Confirmation when new license successfully set
    /// </summary>
    ConfirmLicense = 1,

    /// <summary>
    /// Request to set current license available
    /// </summary>
    ReleaseLicense = 2,

    /// <summary>
    /// Notification that the content of new license is changed
    /// </summary>
    LicenseChangedNotification = 3,

    /// <summary>
    /// Request product license status
    /// </summary>
    GetProductsLicensesStatus = 4,

    /// <summary>
    /// Request for service host name
    /// </summary>
    GetServiceHostName = 5,

    /// <summary>
    /// Request to borrow a new license
    /// </summary>
    BorrowLicense = 6,
    
    /// <summary>
    /// Request to return a borrowed license
    /// </summary>
    ReturnBorrowedLicense = 7,

    /// <summary>
    /// Confirmation the borrowed license is properly set
    /// </summary>
    ConfirmBorrowedLicense = 8
  }

  /// <summary>
  /// Versions for request messages
  /// </summary>
  public enum PLSRequestVersion
  {
    /// <summary>
    /// First request version
    /// </summary>
    V1,

    /// <summary>
    /// Second request version
    /// </summary>
    V2,

    /// <summary>
    /// Current request version
    /// </summary>
    CurrentVersion = PLSRequestVersion.V2,

    /// <summary>
    /// Request version 1.0, the default of a request without version header (name used by the license server)
    /// </summary>
    Request_1_0 = PLSRequestVersion.V1
  }
}
