/*
 * Hashes a password with PBKDF2 (Rfc2898DeriveBytes, SHA-1 by default) over a fresh 16-byte random
 * salt and 10000 iterations, giving a 20-byte hash. ToArray packs salt then hash into 36 bytes,
 * and the byte-array constructor reads that layout back, so a stored value can later be checked
 * with Verify, which reruns the derivation with the stored salt.
 */
using System;
using System.Linq;
using System.Security.Cryptography;

namespace OpeningsTransfer
{
    /// <summary>
    /// Salted password hashing with PBKDF2-SHA1.
    /// </summary>
    public sealed class PasswordHash
    {
        const int SaltSize = 16;
        const int HashSize = 20;
        const int HashIter = 10000;

        readonly byte[] _salt;
        readonly byte[] _hash;


        public PasswordHash(string password)
        {
            // generate a random salt
            using (var rng = new RNGCryptoServiceProvider())
            {
                // The salt field is created and filled here because the derivation just below
                // needs it.
                rng.GetBytes(_salt = new byte[SaltSize]);

                // use the PBKDF to hash the password
                using (var pbkdf = new Rfc2898DeriveBytes(password, _salt, HashIter))
                    _hash = pbkdf.GetBytes(HashSize);
            }
        }

        public PasswordHash(byte[] hashBytes)
        {
            // Expects the ToArray layout: bytes 0 to 15 are the salt and bytes 16 to 35 the hash.
            Array.Copy(hashBytes, 0, _salt = new byte[SaltSize], 0, SaltSize);
            Array.Copy(hashBytes, SaltSize, _hash = new byte[HashSize], 0, HashSize);
        }

        public PasswordHash(byte[] salt, byte[] hash)
        {
            // Copies into new arrays, so later changes to the caller's arrays do not affect this
            // instance.
            Array.Copy(salt, 0, _salt = new byte[SaltSize], 0, SaltSize);
            Array.Copy(hash, 0, _hash = new byte[HashSize], 0, HashSize);
        }

        public byte[] ToArray()
        {
            var hashBytes = new byte[SaltSize + HashSize];
            Array.Copy(_salt, 0, hashBytes, 0, SaltSize);
            Array.Copy(_hash, 0, hashBytes, SaltSize, HashSize);
            return hashBytes;
        }

        public byte[] Salt => (byte[])_salt.Clone();

        public byte[] Hash => (byte[])_hash.Clone();

        public bool Verify(string password)
        {
            // extract the parameters from the hash
            using (var pbkdf = new Rfc2898DeriveBytes(password, _salt, HashIter))
            {
                // The same password, salt and iteration count yield the same 20 bytes, so a full
                // match means the password is correct; the loop returns at the first differing
                // byte.
                byte[] newHash = pbkdf.GetBytes(HashSize);

                // Check all the bytes for equality
                for (int i = 0; i < HashSize; i++)
                    if (newHash[i] != _hash[i])
                        return false;

                return true;
            }
        }
    }
}
