namespace FenroNor.Swp
{
    /// <summary>
    /// This is the Symmetric Keys that used for Encryption and Decryption
    /// for Different Purpose . all key and IV are base 64 encoded
    /// </summary>
    internal static class SwpKeys
    {
        /// <summary>
        /// Registry Sym IV
        /// </summary>
        internal static string RegSymIV => "REGISTRY_IV_PLACEHOLDER";

        /// <summary>
        /// Registry Sym KEy
        /// </summary>
        internal static string RegSymKey =>"REGISTRY_KEY_PLACEHOLDER";

        /// <summary>
        /// File Sym Encryption IV
        /// </summary>
        internal static string FileSymIV =>  "FILE_IV_PLACEHOLDER";

        /// <summary>
        /// File Sym Encryption Key
        /// </summary>
        internal static string FileSymKey =>  "FILE_KEY_PLACEHOLDER";

        /// <summary>
        /// Export Import Sym Encryption IV
        /// </summary>
        internal static string ExportImportSymIV =>  "EXPORT_IMPORT_IV_PLACEHOLDER";

        /// <summary>
        /// Export Import Sym Encryption Key
        /// </summary>
        internal static string ExportImportSymKey =>  "EXPORT_IMPORT_KEY_PLACEHOLDER";
    }
}
