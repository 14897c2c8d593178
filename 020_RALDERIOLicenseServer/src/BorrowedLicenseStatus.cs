namespace RALDERIO.LicenseServer
{
    /// <summary>
    /// Status of a EndBorrowCommand
    /// </summary>
    internal enum BorrowedLicenseStatus
    {
        /// <summary>
        /// Command succefully performed
        /// </summary>
        Ok = 0,

        /// <summary>
        /// The borrowed license was not found.
        /// </summary>
        InvalidSN = 1
    }
}
