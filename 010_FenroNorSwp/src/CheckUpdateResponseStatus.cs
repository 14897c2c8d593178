namespace FenroNor.Swp
{
  /// <summary>
  /// Status returned on the response to a CheckUpdate call
  /// </summary>
  public enum CheckUpdateResponseStatus
  {
    /// <summary>
    /// A new version is available and the license still allows updates
    /// </summary>
    NewVersionLicenseSupport = 0,

    /// <summary>
    /// A new version is available but the license does not support it
    /// The user may contact the marketing department to get a new license.
    /// </summary>
    NewVersionNoLicenseSupport = 1,

    /// <summary>
    /// There are no new versions of the product
    /// </summary>
    NoNewVersion = 2
  }
}
