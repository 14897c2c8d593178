using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using log4net;
using FenroNor.Swp.Resources;
using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
  /// <summary>
  /// Swp (auto-update) manager implementation
  /// </summary>
  public sealed class UpdateManager : IDisposable
  {
    #region Members

    //Current operation
    private Operation _operation = null;
    //Check update response
    private CheckUpdateServerResponse _checkUpdateResponse = null;
    //Exception reported by check update operation
    private SwpException _checkUpdateException = null;
    //To determine the progress of the download operation
    private ProgressInfo _progressInfo;
    //Download response
    private DownloadServerResponse _downloadResponse = null;
    //Exception reported by download operation
    private SwpException _downloadException = null;
    //The WinForm UI for the auto-update
    private UpdateForm _uf;
    //Service connection settings
    private ConnectionSettings _connSettings = null;
    //Auto-update service url
    private readonly string _serverUrl;
    //Is the updater for plugins?
    private readonly bool _isPluginUpdater;
    //Product name sent to server when checking new versions
    private readonly string _productName;
    //Product version sent to server when checking new versions
    private readonly Version _productVersion;
    //Current serial number. Some products do not call Configure method
    //and then the serial number used for checking new versions
    //is not set. If this value is not null, it has precedence with the serial 
    //number in the license manager.
    private string _serialNumber;
    //Serialize thread-sensitive operations
    private readonly object _syncLock = new object();
    //Log4NET
    private static readonly ILog _log = LogManager.GetLogger(MethodInfo.GetCurrentMethod().DeclaringType);
    //Current state
    private UpdateState currentState;

    #endregion

    #region Events

    /// <summary>
    /// Notify state changes (<see cref="StateChangedEventHandler"/>)
    /// </summary>
    public event StateChangedEventHandler StateChangedEvent;
    /// <summary>
    /// Called just before the swp exits the application
    /// (<see cref="AboutToExitApplicationEventHandler"/>)
    /// </summary>
    public event AboutToExitApplicationEventHandler AboutToExitApplicationEvent;

    /// <summary>
    /// Called when a new version is available
    /// </summary>
    public event EventHandler NewVersionAvailable;

    #endregion

    #region Constructors

    /// <summary>
    /// Creates the manager for one product of the auto-update service at serverUrl.
    /// </summary>
    public UpdateManager(string serverUrl, string productName, Version productVersion, bool isPluginUpdater = false)
    {
      _serverUrl = serverUrl;
      _productName = productName;
      _productVersion = productVersion;
      _isPluginUpdater = isPluginUpdater;
    }

    #endregion

    #region Properties

    /// <summary>
    /// Auto-update service connection settings
    /// (should be set before check updates or download)
    /// Set null if the service machine is directly reachable.
    /// </summary>
    public ConnectionSettings ConnectionSettings
    {
      get
      {
        lock (_syncLock)
        {
          return _connSettings;
        }
      }
      set
      {
        lock (_syncLock)
        {
          _connSettings = value;
        }
      }
    }
    #endregion

    #region Methods

    /// <summary>
    /// Allows to set a new serial number to use when checking new versions
    /// instead of the one at license manager
    /// </summary>
    /// <param name="serialNumber">Serial number string</param>
    public void SetNewSerialNumber(string serialNumber)
    {
      _serialNumber = serialNumber;
    }

    /// <summary>
    /// Allows to show update form to the user.
    /// It blocks until the user closes the update form.
    /// </summary>
    /// <param name="owner">Owner window</param>
    public void CheckUpdateAndShowUpdateForm(Form owner)
    {
      if (_uf == null || _uf.IsDisposed)
        _uf = new UpdateForm(this);
      _uf.Localize();
      _uf.HideDisableAutomaticUpdateOption();
      _uf.Shown += HandleUpdateFormShown;
      _uf.ShowDialog(owner);
      _uf.Shown -= HandleUpdateFormShown;
    }

    /// <summary>
    /// Asynchronously calls the auto-update service to check if
    /// there is a new version available
    /// </summary>
    public void CheckUpdate()
    {
      //Cancel any pending download or update
      CleanCurrentUpdate();
      //Configure service request
      CheckUpdateServerRequest request = new CheckUpdateServerRequest(_serialNumber, _productName, _productVersion);
      //Clone connection settings to avoid concurrency issues
      ConnectionSettings connectionSettings = null;
      lock (_syncLock)
      {
        if (_connSettings != null)
          connectionSettings = _connSettings.Clone();
      }

      CheckUpdateOperation op = new CheckUpdateOperation(_serverUrl, connectionSettings);
      _operation = op;
      op.OperationStarted += HandleCheckUpdateStarted;
      op.OperationCompleted += HandleCheckUpdateCompleted;
      op.OperationFailed += HandleCheckUpdateFailed;
      op.OperationCanceled += HandleCheckUpdateCanceled;
      _operation.Start(request);
    }

    /// <summary>
    /// Once a new version is available, call this method to start downloading
    /// </summary>
    public void Download()
    {
      if (_checkUpdateResponse == null || _checkUpdateResponse.ResponseStatus != CheckUpdateResponseStatus.NewVersionLicenseSupport)
        return;

      _downloadResponse = null;
      _downloadException = null;
      _progressInfo = new ProgressInfo();

      //Configure service request
      DownloadServerRequest request = new DownloadServerRequest(_serialNumber, _productName, _productVersion, 
                                                                _checkUpdateResponse.LastVersionWithLicenseSupport, true);
      //Clone connection settings to avoid concurrency issues
      ConnectionSettings connectionSettings = null;
      lock (_syncLock)
      {
        if (_connSettings != null)
          connectionSettings = _connSettings.Clone();
      }
      DownloadOperation op = new DownloadOperation(_serverUrl, connectionSettings, _productName);
      _operation = op;
      op.OperationStarted += HandleDownloadStarted;
      op.OperationCompleted += HandleDownloadCompleted;
      op.OperationFailed += HandleDownloadFailed;
      op.OperationCanceled += HandleDownloadCanceled;
      op.OperationProgressEvent += HandleDownloadProgress;
      _operation.Start(request);
    }

    /// <summary>
    /// Cancel the pending operation, if any.
    /// If there is no pending operation, update state is reset to initial state.
    /// Use this method to clean swp manager.
    /// </summary>
    public void Cancel()
    {
      if (_operation != null)
        _operation.Cancel();
      else
        CleanCurrentUpdate();
    }

    /// <summary>
    /// Executes an external batch file to install the update.
    /// </summary>
    /// <remarks>
    /// This method will exit the application issuing the update.
    /// </remarks>
    public void Install()
    {
      if (State != UpdateState.DownloadCompleted)
      {
        return;
      }

      string runnerBatPath = GetBatFilePath();

      //No bat file could be created
      if (runnerBatPath == null)
      {
        return;
      }

      if (AboutToExitApplicationEvent != null)
      {
        AboutToExitApplicationEvent();
      }

      ProcessStartInfo updateProcStInfo = new ProcessStartInfo(runnerBatPath);
      updateProcStInfo.Arguments = Path.GetFileName(_downloadResponse.FileName);
      updateProcStInfo.UseShellExecute = false;
      updateProcStInfo.WorkingDirectory = Path.GetDirectoryName(_downloadResponse.FileName);
      updateProcStInfo.CreateNoWindow = true;
      Process.Start(updateProcStInfo);
      // Exit this application
      Environment.Exit(0);
    }

    /// <summary>
    /// Executes an external batch file to install the plugin.
    /// </summary>
    public void InstallPlugin()
    {
      if (State != UpdateState.DownloadCompleted)
      {
        return;
      }

      string runnerBatPath = GetBatFilePath();

      //No bat file could be created
      if (runnerBatPath == null)
      {
        _log.Debug("Bat file null");
        return;
      }

      ProcessStartInfo updateProcStInfo = new ProcessStartInfo(runnerBatPath);
      updateProcStInfo.Arguments = Path.GetFileName(_downloadResponse.FileName);
      updateProcStInfo.UseShellExecute = false;
      updateProcStInfo.WorkingDirectory = Path.GetDirectoryName(_downloadResponse.FileName);
      updateProcStInfo.CreateNoWindow = true;
      Process.Start(updateProcStInfo);
    }

    /// <summary>
    /// Gets the state description to be used in status bar
    /// </summary>
    /// <returns>Description string for status bar</returns>
    public string GetStateDescriptionForStatusBar()
    {
      if (_uf != null && _uf.Visible)
      {
        return String.Empty;
      }

      switch (State)
      {
        case UpdateState.None:
          return String.Empty;
        case UpdateState.CheckUpdateStarted:
          return Resources.Swp.CheckingForUpdates;
        case UpdateState.CheckUpdateCompleted:
          {
            switch (_checkUpdateResponse.ResponseStatus)
            {
              case CheckUpdateResponseStatus.NewVersionLicenseSupport:
              case CheckUpdateResponseStatus.NewVersionNoLicenseSupport:
                return String.Format(Resources.Swp.NewVersionAvailable, _checkUpdateResponse.LastVersion);
              case CheckUpdateResponseStatus.NoNewVersion:
                return Resources.Swp.NoNewVersionAvailable;
            }
          }
          break;
        case UpdateState.CheckUpdateFailed:
          return _checkUpdateException.Message;
        case UpdateState.DownloadStarted:
          string progressStatus = FormatProgressInfo(_progressInfo);
          return String.Format(Resources.Swp.DownloadingProgress, progressStatus);
        case UpdateState.DownloadCompleted:
          return Resources.Swp.DownloadCompletedShortMsg;
        case UpdateState.DownloadFailed:
          return _downloadException.Message;
      }

      return String.Empty;
    }

    /// <summary>
    /// Shows the update form.
    /// It may be closed with the Close button or with the DIalogResult.Cancel 
    /// clicking on the X icon.
    /// </summary>
    public void ShowUpdateForm()
    {
      ShowUpdateForm(null);
    }

    /// <summary>
    /// Shows the update form.
    /// It may be closed with the Close button or with the DIalogResult.Cancel 
    /// clicking on the X icon.
    /// </summary>
    /// <param name="owner">Owner window</param>
    public void ShowUpdateForm(Form owner)
    {
      if (_uf == null || _uf.IsDisposed)
        _uf = new UpdateForm(this);
      _uf.Localize();
      _uf.HideDisableAutomaticUpdateOption();
      _uf.ShowDialog(owner);
    }

    /// <summary>
    /// Shows the update form with the option to disable automatic updates.
    /// </summary>
    /// <param name="automaticUpdateDisabled">Indicates if the automatic update has been disabled</param>
    public void ShowUpdateFormWithDisableOption(out bool automaticUpdateDisabled)
    {
      if (_uf == null || _uf.IsDisposed)
        _uf = new UpdateForm(this);
      _uf.Localize();
      _uf.ShowDisableAutomaticUpdateOption();
      _uf.ShowDialog();
      automaticUpdateDisabled = _uf.IsAutomaticUpdateDisabled();
    }

    /// <summary>
    /// Same as ShowUpdateFormWithDisableOption but with a custom title
    /// for the update form
    /// </summary>
    /// <param name="title">Title of the update form</param>
    /// <param name="automaticUpdateDisabled">Indicates if the automatic update has been disabled</param>
    public void ShowUpdateFormWithDisableOption(string title, out bool automaticUpdateDisabled)
    {
      if (_uf == null || _uf.IsDisposed)
        _uf = new UpdateForm(this);
      _uf.Localize();
      _uf.Text = title;
      _uf.ShowDisableAutomaticUpdateOption();
      _uf.ShowDialog();
      automaticUpdateDisabled = _uf.IsAutomaticUpdateDisabled();
    }

    internal static string FormatProgressInfo(ProgressInfo progInfo)
    {
      double downloadedKBytes = progInfo.DownloadedSize / 1024;
      double totalKBytes = progInfo.TotalSize / 1024;

      string progressStatus;
      if (totalKBytes > 1024)
      {
        //Format in MBytes
        totalKBytes = totalKBytes / 1024;
        downloadedKBytes = downloadedKBytes / 1024;
        progressStatus = String.Format(Resources.Swp.ProgressStatus_MB, downloadedKBytes.ToString("####0.##"), totalKBytes.ToString("####0.##"));
      }
      else
      {
        progressStatus = String.Format(Resources.Swp.ProgressStatus_KB, downloadedKBytes.ToString("####0.##"), totalKBytes.ToString("####0.##"));
      }

      return progressStatus;

    }

    #endregion

    #region Properties

    /// <summary>
    /// Information about downloaded bytes, total update size, and percentage.
    /// </summary>
    public ProgressInfo DownloadProgressInfo
    {
      get { return _progressInfo; }
    }

    /// <summary>
    /// Current state for the update
    /// </summary>
    public UpdateState State
    {
      get
      {
        return currentState;
      }
      private set
      {
        //Notify the outside world
        if (currentState != value)
        {
          currentState = value;
          if (StateChangedEvent != null)
            StateChangedEvent();
        }
      }
    }

    /// <summary>
    /// Gets wether the <see cref="UpdateManager"/> instance is used to 
    /// update plugins or the whole application.
    /// </summary>
    public bool IsPluginUpdater
    {
      get { return _isPluginUpdater; }
    }

    #endregion

    #region Helper methods

    /// <summary>
    /// Gets wether there is a new update pending for execution or not
    /// </summary>
    /// <returns>true if a new version has been downloaded</returns>
    public bool IsPendingUpdatePresent()
    {
      _log.Debug("IsPendingUpdatePresent: " + (State == UpdateState.DownloadCompleted) + (_downloadResponse != null));
      return State == UpdateState.DownloadCompleted && _downloadResponse != null;
    }

    /// <summary>
    /// Gets wether there is a new update available or not
    /// </summary>
    public bool IsNewVersionAvailable
    {
      get
      {
        return  State == UpdateState.CheckUpdateCompleted 
                && _checkUpdateResponse.ResponseStatus == CheckUpdateResponseStatus.NewVersionLicenseSupport;
      }
    }
    #endregion

    #region Internal methods

    /// <summary>
    /// Gets the state description to be used in update dialog
    /// </summary>
    /// <returns>Description string for update dialog</returns>
    internal string GetStateDescriptionForUpdateForm()
    {
      switch (State)
      {
        case UpdateState.None:
          return String.Empty;
        case UpdateState.CheckUpdateStarted:
          return Resources.Swp.CheckingForUpdates;
        case UpdateState.CheckUpdateCompleted:
          {
            switch (_checkUpdateResponse.ResponseStatus)
            {
              case CheckUpdateResponseStatus.NewVersionLicenseSupport:
                return String.Format(Resources.Swp.NewVersionAvailable, _checkUpdateResponse.LastVersionWithLicenseSupport);
              case CheckUpdateResponseStatus.NewVersionNoLicenseSupport:
                return String.Format(Resources.Swp.NewVersionAvailableNoSupport, _checkUpdateResponse.LastVersion);
              case CheckUpdateResponseStatus.NoNewVersion:
                return Resources.Swp.NoNewVersionAvailable;
            }
          }
          break;
        case UpdateState.CheckUpdateFailed:
          {
            if (_checkUpdateException.InnerException != null)
            {
              string details = ExceptionTraceHelper.GetExceptionMessages(_checkUpdateException.InnerException, "\n", 2);
              return String.Format(Resources.Swp.CheckUpdateErrorWithDetails, details);
            }
            else
            {
              return _checkUpdateException.Message;
            }
          }
        case UpdateState.DownloadStarted:
          string progressStatus = FormatProgressInfo(_progressInfo);
          return String.Format(Resources.Swp.DownloadingProgress, progressStatus);
        case UpdateState.DownloadCompleted:
          return IsPluginUpdater ? Resources.Swp.PluginDownloadCompletedLongMsg : Resources.Swp.DownloadCompletedLongMsg;
        case UpdateState.DownloadFailed:
          {
            if (_downloadException.InnerException != null)
            {
              string details = ExceptionTraceHelper.GetExceptionMessages(_downloadException.InnerException, "\n", 2);
              return String.Format(Resources.Swp.DownloadErrorWithDetails, details);
            }
            else
            {
              return _downloadException.Message;
            }
          }
        default:
          break;
      }

      return String.Empty;
    }

    #endregion

    #region IDisposable Members

    /// <summary>
    /// Dispose UpdateManager
    /// </summary>
    public void Dispose()
    {
      if (_uf != null)
        _uf.Dispose();
    }

    #endregion

    #region Private methods

    /// <summary>
    /// This method must be called when we want to discard the current result
    /// of a check update or download operation.
    /// Deletes files or stuff related with the operation, resets member
    /// variables, and sets the state to UpdateState.None.
    /// </summary>
    private void CleanCurrentUpdate()
    {
      //We are dealing with a new pending operation
      _checkUpdateResponse = null;
      _checkUpdateException = null;
      _operation = null;

      //If there is any pending version, deleted it
      if (_downloadResponse != null)
      {
        if (File.Exists(_downloadResponse.FileName))
          File.Delete(_downloadResponse.FileName);
      }
      _downloadResponse = null;
      _downloadException = null;
      State = UpdateState.None;
    }

    /// <summary>
    /// Gets the path a new .bat where we will write commands to execute
    /// external updater package, after we exit our application.
    /// </summary>
    /// <returns>Path of the bat file, or null if no bat file could be written</returns>
    private string GetBatFilePath()
    {
      //Get a new path for bat file
      string newBatFileRadix = String.Format("{0}Updater", _productName);
      string newBatFile = newBatFileRadix;
      string localAppDataDir = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
      //Find out a name for a file that can be written,
      //iterate up to 100 times
      for (int i = 0; i < 100; i++)
      {
        string newBatFilePath = Path.Combine(localAppDataDir, newBatFile);
        //The result of Path.Combine seems to depend on underling framework, so let's
        //settle on known extension
        newBatFilePath = newBatFilePath + ".bat";

        //Try to create the file and fill in with commands
        FileStream newBatFileStream;
        //We may face AccessDeninedExceptions, contemplate it
        try
        {
          newBatFileStream = File.Open(newBatFilePath, FileMode.Create);
        }
        catch (Exception)
        {
          // Maybe the file was opened by another process.
          newBatFileStream = null;
        }

        try
        {
          if (newBatFileStream != null)
          {
            //We may use this file, write commands to execute external program package
            //and finish.
            newBatFileStream.Close();
            //Bat file locals associated with swp menu options do not correctly set language,
            //so we need to find out it
            string lang;
            if (Resources.Swp.Culture != null)
            {
              lang = Resources.Swp.Culture.Name;
            }
            else
            {
              lang = Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName;
            }
            if (String.IsNullOrEmpty(lang) || ((lang != "en") && (lang != "de")))
              lang = "en";

            StreamWriter newBatFileStreamWriter = new StreamWriter(newBatFilePath);

            string line1 = "IF NOT \"%1\" == \"\" CALL \"%1\" /LANG=" + lang + " /updatePTs";

            string line2 = "IF NOT \"%1\" == \"\" DEL \"%1\"";

            newBatFileStreamWriter.WriteLine(line1);
            newBatFileStreamWriter.WriteLine(line2);
            newBatFileStreamWriter.Close();

            return newBatFilePath;
          }
        }
        catch (Exception ex)
        {
          _log.Error("[GetBatFilePath] - caught away ex", ex);
        }

        //We were unable to use bat file newBatFile, try again with the next name
        newBatFile = String.Format("{0}{1}", newBatFileRadix, i);
      }

      return null;
    }

    #endregion

    #region Operation event handlers
    private void HandleDownloadProgress(object sender, ProgressEventArgs e)
    {
      _progressInfo = e.ProgressInfo;

      //Notify the outside world
      if (StateChangedEvent != null)
        StateChangedEvent();
    }

    /// <summary>
    /// Handle CheckUpdate operation start
    /// </summary>
    /// <param name="sender">Sender object</param>
    /// <param name="e">Event arguments</param>
    private void HandleCheckUpdateStarted(object sender, EventArgs e)
    {
      State = UpdateState.CheckUpdateStarted;
    }

    /// <summary>
    /// Handle CheckUpdate operation completion
    /// </summary>
    /// <param name="sender">Sender</param>
    /// <param name="e">Event arguments</param>
    private void HandleCheckUpdateCompleted(object sender, OperationCompletedEventArgs e)
    {
      _checkUpdateResponse = e.ServerResponse as CheckUpdateServerResponse;
      _operation = null;
      State = UpdateState.CheckUpdateCompleted;
      if (IsNewVersionAvailable)
      {
        if (NewVersionAvailable != null)
          NewVersionAvailable(this, EventArgs.Empty);
      }
    }

    /// <summary>
    /// Handle CheckUpdate cancellations
    /// </summary>
    /// <param name="sender">Sender</param>
    /// <param name="e">Event arguments</param>
    private void HandleCheckUpdateCanceled(object sender, EventArgs e)
    {
      CleanCurrentUpdate();
    }

    /// <summary>
    /// Handle CheckUpdate operation failures
    /// </summary>
    /// <param name="sender">Sender</param>
    /// <param name="e">Event arguments</param>
    private void HandleCheckUpdateFailed(object sender, OperationFailedEventArgs e)
    {
      _checkUpdateException = e.Exception;
      _operation = null;
      State = UpdateState.CheckUpdateFailed;
    }
    #endregion

    #region Download event handlers
    private void HandleDownloadStarted(object sender, EventArgs e)
    {
      State = UpdateState.DownloadStarted;
    }

    private void HandleDownloadCompleted(object sender, OperationCompletedEventArgs e)
    {
      _downloadResponse = e.ServerResponse as DownloadServerResponse;
      _operation = null;
      State = UpdateState.DownloadCompleted;
    }

    private void HandleDownloadCanceled(object sender, EventArgs e)
    {
      CleanCurrentUpdate();
    }

    private void HandleDownloadFailed(object sender, OperationFailedEventArgs e)
    {
      _downloadException = e.Exception;
      _operation = null;
      State = UpdateState.DownloadFailed;
    }
    #endregion

    #region UpdateForm events
    /// <summary>
    /// Handle Shown UpdateForm event.
    /// We want to start checking right away
    /// </summary>
    /// <param name="sender">Sender</param>
    /// <param name="e">Event arguments</param>
    private void HandleUpdateFormShown(object sender, EventArgs e)
    {
      CheckUpdate();
    }
    #endregion
  }
}
