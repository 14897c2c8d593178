/*
 * Holds a salted PBKDF2 password hash: a 16-byte random salt and a 20-byte key derived over 10000
 * iterations of Rfc2898DeriveBytes. It can be built from a password or restored from stored bytes,
 * serialized with ToArray, and checked with Verify, which derives the key again with the stored
 * salt.
 */
namespace LanvaRen
{
    using System;
    using System.Security.Cryptography;
    using System.Text;

    public sealed class PasswordHash
    {
        private const int SaltSize = 16;
        private const int HashSize = 20;
        private const int HashIter = 10000;
        private readonly byte[] _salt;
        private readonly byte[] _hash;

        public PasswordHash(string password)
        {
            using (var csp = new RNGCryptoServiceProvider())
                csp.GetBytes(_salt = new byte[SaltSize]);

            using (var pbkdf2 = new Rfc2898DeriveBytes(password, _salt, HashIter))
                _hash = pbkdf2.GetBytes(HashSize);
        }

        /// <summary>
        /// Reads the ToArray layout, where bytes 0 to 15 are the salt and bytes 16 to 35 the hash;
        /// an array shorter than 36 bytes makes Array.Copy throw.
        /// </summary>
        public PasswordHash(byte[] hashBytes)
        {
            Array.Copy(hashBytes, 0, _salt = new byte[SaltSize], 0, SaltSize);
            Array.Copy(hashBytes, SaltSize, _hash = new byte[HashSize], 0, HashSize);
        }

        public PasswordHash(byte[] salt, byte[] hash)
        {
            Array.Copy(salt, 0, _salt = new byte[SaltSize], 0, SaltSize);
            Array.Copy(hash, 0, _hash = new byte[HashSize], 0, HashSize);
        }

        /// <summary>
        /// The length 36 is SaltSize plus HashSize, 16 + 20.
        /// </summary>
        public byte[] ToArray()
        {
            var base64Bytes = new byte[36];
            Array.Copy(_salt, 0, base64Bytes, 0, SaltSize);
            Array.Copy(_hash, 0, base64Bytes, SaltSize, HashSize);
            return base64Bytes;
        }

        public byte[] Salt
        {
            // Returning clones keeps callers from changing the stored salt and hash.
            get { return (byte[])_salt.Clone(); }
        }

        public byte[] Hash
        {
            get { return (byte[])_hash.Clone(); }
        }

        public bool Verify(string password)
        {
            using (
                var pbkdf2 = new Rfc2898DeriveBytes(password, _salt, HashIter))
            {
                // The same password, salt and iteration count yield the same 20 bytes; the loop
                // returns false at the first byte that differs.
                var _newHash = pbkdf2.GetBytes(HashSize);
                for (int i = 0; i < HashSize; i++)
                    if (_newHash[i] != _hash[i])
                        return false;
                return true;
            }
        }
    }
}
