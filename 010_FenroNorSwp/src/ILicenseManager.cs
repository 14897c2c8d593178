using System;
using System.Runtime.InteropServices;
using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
  #region ILicenseManager interface

  /// <summary>
  /// Interface to encapsule license management.
  /// </summary>
  [Guid("b1d376d3-0680-4468-bb29-cc8a9f79eef4")]
  [ComVisible(true)]
  public interface ILicenseManager
  {
    #region Properties

    /// <summary>
    /// License server connection settings.
    /// </summary>
    IConnectionSettings ConnectionSettings
    {
      set;
      get;
    }

    /// <summary>
    /// Gets the serial number, activation date, status, expiration date, and hardware ID.
    /// </summary>
    string LicenseInfo
    {
      get;
    }

    /// <summary>
    /// Trial remaining days.
    /// </summary>
    [Obsolete("Use TrialDaysLeft instead")]
    int TrialUsesLeft
    {
      get;
    }

    /// <summary>
    /// Trial remaining days.
    /// </summary>
    int TrialDaysLeft
    {
      get;
    }

    /// <summary>
    /// The current serial number. Empty if there is no serial number.
    /// </summary>
    string CurrentSerialNumber
    {
      get;
    }

    /// <summary>
    /// If license expiration date is known, returns a string in the form 
    /// "yyyyMMdd", otherwise returns empty string.
    /// </summary>
    string ExpirationDate
    {
      get;
    }


    /// <summary>
    /// Returns true if the user is allowed to activate license. False if user 
    /// doesn't have enough rights.
    /// </summary>
    bool IsActivationAllowed
    {
      get;
    }

    /// <summary>
    /// Returns true if the user is allowed to use Check Update tool. False 
    /// otherwise.
    /// </summary>
    bool IsCheckForUpdateAllowed
    {
      get;
    }

    /// <summary>
    /// Prodction license required.
    /// </summary>
    bool IsExportAllowed
    {
      get;
    }

    /// <summary>
    /// Prodction license required.
    /// </summary>
    bool IsImportAllowed
    {
      get;
    }

    /// <summary>
    /// Returns true if current user has license, false otherwise.
    /// </summary>
    bool IsLicenseValid
    {
      get;
    }

    /// <summary>
    /// Returns true if borrow licenses is allowed to the current user, false otherwise.
    /// </summary>
    bool IsBorrowLicenseAllowed
    { get; }

    /// <summary>
    /// Returns true if return borrow license is allowed to the current user, false otherwise.
    /// </summary>
    bool IsReturnBorrowLicenseAllowed
    { get; }

    #endregion

    #region Events

    /// <summary>
    /// Occurs when network license is lost. You can display a message to
    /// notify the user.
    /// </summary>
    event EventHandler NetworkLicenseLost;

    #endregion

    #region Methods

    /// <summary>
    /// To be called before any other method, from the product's constructor
    /// </summary>
    /// <param name="serverUrl">Service url</param>
    /// <param name="productName">Product name associated with this license</param>
    /// <param name="licenseFile">The physical path of license file</param>
    void Init(string serverUrl, string productName, string productVersion, string licenseFile,
      IConnectionSettings connectionSettings, string hklmRegistryKeyPath = null);

    /// <summary>
    /// Enable log4NET programmatically based on the provided xml configuration file
    /// </summary>
    /// <param name="xmlConfigFile">XML configuration file full path. <see cref="http://logging.apache.org/log4net/release/config-examples.html"/></param>
    /// <returns>True if configuration was done. Application should call this method only once per AppDomain</returns>
    bool EnableLogging(string xmlConfigFile);

    /// <summary>
    /// Open a UI where you can activate/deactivate the license.
    /// It blocks until the user close the window.
    /// </summary>
    void Activate();

    /// <summary>
    /// Open a UI where you can activate/deactivate the license.
    /// It blocks until the user close the window.
    /// </summary>
    /// <param name="centerScreen">Indicate if the dialog should be placed in the center of screen or as a child of the current window</param>
    void Activate(bool centerScreen);

    /// <summary>
    /// Check whether the license is valid or not. It blocks. If it's not valid, activation window is showed.
    /// </summary>
    void CheckLicense();

    /// <summary>
    /// For network use without activation dialog, nothing happens if
    /// we don't have the license yet.
    /// </summary>
    /// <param name="silent">Flag indicates wether the method show the activation dialog if no license was found</param>
    void CheckLicense(bool silent);

    /// <summary>
    /// Export license
    /// </summary>
    /// <param name="file">Target file</param>
    void ExportLicense(string file);

    /// <summary>
    /// Import license
    /// </summary>
    /// <param name="file">Target file</param>
    void ImportLicense(string file);

    /// <summary>
    /// Invoke this method to release the currently license in use.
    /// This method is useful to check out when the application is not going
    /// to start another license negotiation.
    /// </summary>
    /// <remarks>It has no effect if there is no network license in use.</remarks>
    void ReleaseNetworkLicenseIfUsed();
    /// <summary>
    /// Borrow license
    /// </summary>
    void BorrowLicense();

    /// <summary>
    /// Borrow license
    /// </summary>
    /// <param name="serverName">host name of the license server</param>
    void BorrowLicense(string serverName, string userName, string machineName);

    /// <summary>
    /// Return a new license
    /// </summary>
    void ReturnBorrowedLicense();

        /// <summary>
    /// Return a new license
    /// </summary>
    /// <param name="serverName">host name of the license server</param>
    void ReturnBorrowedLicense(string serverName);

    void Dispose();

    #endregion
  }

  #endregion
}
