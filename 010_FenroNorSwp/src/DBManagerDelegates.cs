using System;

namespace FenroNor.Swp
{
  #region Delegates

  /// <summary>
  /// Delegate to notify that the update state has changed
  /// </summary>
  public delegate void StateChangedEventHandler();

  /// <summary>
  /// Delegate to notify that download has been progressing
  /// </summary>
  public delegate void DownloadProgressEventHandler(ProgressInfo progInfo);

  /// <summary>
  /// Delegate to notify that application is exiting because an update is about to be installed.
  /// </summary>
  public delegate void AboutToExitApplicationEventHandler();

  #endregion
  
}
