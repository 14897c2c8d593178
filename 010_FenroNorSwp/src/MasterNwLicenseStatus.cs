namespace FenroNor.Swp
{
  /// <summary>
  /// Master network license status
  /// </summary>
  public enum MasterNwLicenseStatus
  {
    /// <summary>
    /// Master network license not activated
    /// </summary>
    NotActivated = 0,
    /// <summary>
    /// Master network license activated
    /// </summary>
    Activated = 1,
    /// <summary>
    /// Master network license already swapped
    /// </summary>
    Swapped = Activated + 1,
    /// <summary>
    /// Master network license has been disabled
    /// </summary>
    Disabled = Swapped + 1,
    /// <summary>
    /// The license server found the master network license more than once
    /// </summary>
    ServerHasDuplicatedLicenses = Disabled + 1,
    /// <summary>
    /// Master network license is bound to other dongles
    /// </summary>
    LicenseHasDifferentDongles = ServerHasDuplicatedLicenses + 1,
    /// <summary>
    /// Master network license has expired
    /// </summary>
    ExpiredLicense = LicenseHasDifferentDongles + 1
  }
}
