using System.Security.Cryptography;
using Microsoft.Win32;

namespace FenroNor.Swp
{
    internal static class SymmetricKeys
    {
        /// <summary>
        /// Gets the initialization vector for the registry encryption.
        /// </summary>
        internal static string RegSymIV
        {
            get
            {
                return @"ACPEgyptIV1qq";
            }
        }

        /// <summary>
        /// Gets the encryption key for the registry encryption.
        /// </summary>
        internal static string RegSymKey
        {
            get
            {
                return @"FormulaNETKeyqq";
            }
        }

        /// <summary>
        /// Gets the initialization vector for the network license file encryption.
        /// </summary>
        internal static string FileSymIV
        {
            get
            {
                return @"ACPLicreqIV1qqqqq";
            }
        }

        /// <summary>
        /// Gets the encryption key for the network license file encryption.
        /// </summary>
        internal static string FileSymKey
        {
            get
            {
                return @"AC2LicreqKeyqqqqqq11ttro78zeQQ";
            }
        }

        /// <summary>
        /// Gets the initialization vector for the Import/Export encryption.
        /// </summary>
        internal static string ExportImportSymIV
        {
            get
            {
                return @"2096859502043029";
            }
        }

        /// <summary>
        /// Gets the encryption key for the Import/Export encryption.
        /// </summary>
        internal static string ExportImportSymKey
        {
            get
            {
                return @"21MacPofrktL565tgiKeyEncryptionBLub";
            }
        }
    }
}
