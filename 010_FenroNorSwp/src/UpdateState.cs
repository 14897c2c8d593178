namespace FenroNor.Swp
{
    /// <summary>
    /// 	Defines the current state of the update process
    /// </summary>
    public enum UpdateState
    {
        /// <summary>
        /// Zero is the default, so an uninitialized state reads as no update activity.
        /// </summary>
        None = 0,
        /// <summary>
        /// Later members count up from zero in declaration order; inserting one renumbers the rest.
        /// </summary>
        CheckUpdateStarted,
        CheckUpdateCompleted,
        CheckUpdateFailed,
        DownloadStarted,
        DownloadCompleted,
        DownloadFailed
    }
}
