namespace ViewTemplate_Add_In
{
    /// <summary>
    /// Represents the action to take for a duplicate view template
    /// </summary>
    public enum DialogResultAction
    {
        /// <summary>
        /// Default zero value, so an unset result reads as None.
        /// </summary>
        None,
        Replace,
        ImportAndRename,
        ImportAndAutoRename,
        Cancel,
        Skip
    }
}
