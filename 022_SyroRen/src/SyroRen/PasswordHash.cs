using System;
using System.Security.Cryptography;

namespace SyroRen
{
    /// <summary>
    /// SHA1 hash of the program password
    /// </summary>
    public sealed class PasswordHash
    {
        #region Instance variables
        /// <summary> Size of the generated salt value in bytes </summary>
        private const int SaltSize = 16;  

        /// <summary> Size of the generated hash in bytes </summary>
        private const int HashSize = 20; 

        /// <summary> Iteration number used to modify the salt </summary>
        private const int HashIter = 10000;

        /// <summary> SHA1 hash of the user's password </summary>
        private readonly byte[] _hash;

        /// <summary> Random bytes that are passed to the created password hash </summary>
        private readonly byte[] _salt;
        #endregion

        #region Constructors
        /// <summary>
        /// Constructor that takes the string to be hashed and create it's SHA1 hash
        /// </summary>
        /// <param name="password">Password to be hashed</param>
        public PasswordHash(string password)
        {
            // The provider only fills the salt; it is disposed once the hash is derived.
            using (RNGCryptoServiceProvider provider = new RNGCryptoServiceProvider())
            {
                // A fresh random 16-byte salt per instance means the same password never yields
                // the same stored bytes twice.
                provider.GetBytes(_salt = new byte[SaltSize]);

                // PBKDF2 with 10000 iterations; Verify must use the same iteration count and hash
                // size or no password will match.
                using (Rfc2898DeriveBytes rfc2898 = new Rfc2898DeriveBytes(password, _salt, HashIter))
                {
                    _hash = rfc2898.GetBytes(HashSize);
                }
            }
        }

        /// <summary>
        /// Constructor that takes a salted hash value with the first 16 bytes being the salt used and creates a password 
        /// hash.
        /// </summary>
        /// <param name="hashBytes">Salt + Hash existing PasswordHash have after method .ToArray() is called</param>
        public PasswordHash(byte[] hashBytes)
        {
            // Expects at least 36 bytes laid out as salt then hash, the layout ToArray produces; a
            // shorter array throws.
            Array.Copy(hashBytes, 0, _salt = new byte[SaltSize], 0, SaltSize);
            Array.Copy(hashBytes, SaltSize, _hash = new byte[HashSize], 0, HashSize);
        }

        /// <summary>
        /// Constructor that takes the Hash and Salt but instead of making a new hash uses the hash passed in and copies the salt
        /// </summary>
        /// <param name="salt">Salt of the password hash</param>
        /// <param name="hash">SHA1 hash of the password</param>
        public PasswordHash(byte[] salt, byte[] hash)
        {
            // Only the first 16 salt bytes and 20 hash bytes are copied; shorter arrays throw.
            Array.Copy(salt, 0, _salt = new byte[SaltSize], 0, SaltSize);
            Array.Copy(hash, 0, _hash = new byte[HashSize], 0, HashSize);
        }
        #endregion

        #region Properties
        /// <summary>
        /// Gets the byte[] containing Password Hash + Salt
        /// </summary>
        /// <returns>Byte[] containing Salt + Password Hash</returns>
        public byte[] ToArray()
        {
            // Layout is 16 salt bytes followed by 20 hash bytes, 36 in all; the byte[] constructor
            // reads the same order back.
            byte[] hashBytes = new byte[SaltSize + HashSize];

            Array.Copy(_salt, 0, hashBytes, 0, SaltSize);
            Array.Copy(_hash, 0, hashBytes, SaltSize, HashSize);

            return hashBytes;
        }

        /// <summary>
        /// Returns the byte[] equal to the salt used in the hashing
        /// </summary>
        public byte[] Salt { get { return (byte[])_salt.Clone(); } }

        /// <summary>
        /// Returns the byte[] equal to the SHA1 hash of the password string
        /// </summary>
        public byte[] Hash { get { return (byte[])_hash.Clone(); } }
        #endregion

        #region Verification
        /// <summary>
        /// Verifies the password against the hash stored in the object instance. Is used to verify a users login password.
        /// </summary>
        /// <param name="password">Password to be verified as login password</param>
        /// <returns>Bool indicating if the password string hashed is equal to the PasswordHash object</returns>
        public bool Verify(string password)
        {
            // Rederives with the stored salt so the same password reproduces the same 20 bytes.
            using (Rfc2898DeriveBytes rfc2898 = new Rfc2898DeriveBytes(password, _salt, HashIter))
            {
                byte[] testHash = rfc2898.GetBytes(HashSize);

                // Returns at the first differing byte, so the time taken depends on how many
                // leading bytes match.
                for (int i = 0; i < HashSize; i++)
                {
                    if (testHash[i] != _hash[i])
                    {
                        return false;
                    }
                }
                return true;
            }
        }
        #endregion

    }
}
