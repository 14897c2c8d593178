namespace FenroNor.Swp
{
  /// <summary>
  /// Determines the way we are asking a new license to the server
  /// </summary>
  public enum RequestType
  {
    /// <summary>
    /// The typical form of asking for a new license
    /// </summary>
    Activation = 0,

    /// <summary>
    /// The user wants to activate for a new Hardware id,
    /// thus the previous license is locked and a new one is provided.
    /// </summary>
    SwappedActivation = 1,

    /// <summary>
    /// Ask for a new PT version
    /// </summary>
    CheckUpdate = 2,

    /// <summary>
    /// Download a new PT. The real file is retrieved from an ftp server.
    /// </summary>
    Download = 3,

    /// <summary>
    /// Download a new PT. Real file download URL is returned on response
    /// </summary>
    DownloadURL = 4,

    /// <summary>
    /// Activate a network license
    /// </summary>
    NetworkActivation = 5,
    /// <summary>
    /// Swap a network license
    /// </summary>
    NetworkSwappedActivation = 6,    
    /// <summary>
    /// One shot IP-Address update on the server
    /// </summary>
    NetworkLicenseUpdate = 7,
    /// <summary>
    /// Get license information
    /// </summary>
    LicenseInfo = 8
  }

  /// <summary>
  /// Versions for request messages
  /// </summary>
  public enum RequestVersion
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
    CurrentVersion = RequestVersion.V2
  }
}
