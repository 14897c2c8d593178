/*
 * Static helpers that encrypt and decrypt strings and XML-serialized objects. The RSA pair loads
 * an XML-format key and exchanges base64 ciphertext. The Rijndael methods take a base64 key and IV
 * and either stream a serialized object to or from a file, or turn a string into base64 ciphertext
 * and back. On failure each method writes the error message and stack trace to Trace and then
 * rethrows; the RSA methods wrap the error in an ArgumentException. No state is shared, but each
 * decrypt call needs the same key and IV that the matching encrypt call used.
 */
using DalroMex.Resources;
using System;
using System.Diagnostics;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace DalroMex
{
    public static class CryptoHelper
    {
        /// <summary> 
        /// Decrypt a text using an RSA private key.
        /// </summary> 
        public static string RSADecrypt(string privateKey, string encryptedText)
        {
            // string.IsNullOrEmpty rejects both null and "" with ArgumentNullException, and the
            // check runs before the try so this exception is not wrapped.
            if (string.IsNullOrEmpty(encryptedText))
                throw new ArgumentNullException("encryptedText");

            try
            {
                using (RSACryptoServiceProvider csp = new RSACryptoServiceProvider())
                {
                    // The key must be the XML form produced by ToXmlString(true); a public-only
                    // key cannot decrypt.
                    csp.FromXmlString(privateKey);

                    byte[] buffer = Convert.FromBase64String(encryptedText);
                    // Passing false selects PKCS#1 v1.5 padding, so the ciphertext must have been
                    // made with the same padding, as RSAEncrypt does.
                    var text = csp.Decrypt(buffer, false);

                    return Encoding.ASCII.GetString(text);
                }
            }
            catch (Exception ex)
            {
                string message = "[RSADecrypt] - Error while decrypting: " + encryptedText + ex.Message;

                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();

                // Callers see every failure, whether bad base64, a wrong key or failed decryption,
                // as an ArgumentException whose InnerException holds the cause.
                throw new ArgumentException(Resources.VelvaTro.Msg_InvalidArgument, "encryptedText", ex);
            }
        }

        /// <summary> 
        /// Encrypt a text using an RSA public key.
        /// </summary>
        public static string RSAEncrypt(string publicKey, string text)
        {
            if (string.IsNullOrEmpty(text))
                throw new ArgumentNullException("text");

            try
            {
                using (RSACryptoServiceProvider csp = new RSACryptoServiceProvider())
                {
                    // A public key is enough here; any key XML accepted by FromXmlString works.
                    csp.FromXmlString(publicKey);

                    var encoder = new ASCIIEncoding();
                    Byte[] buffer = encoder.GetBytes(text);

                    // With PKCS#1 v1.5 padding the plaintext can be at most the key size in bytes
                    // minus 11; for a 2048-bit key that is 245 bytes, and longer input fails and
                    // ends up in the catch.
                    var encryptedText = csp.Encrypt(buffer, false);
                    return Convert.ToBase64String(encryptedText);
                }
            }
            catch (Exception ex)
            {
                string message = "[RSADecrypt] - Error while decrypting: " + ex.Message;

                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();

                throw new ArgumentException(Resources.VelvaTro.Msg_InvalidArgument, "text", ex);
            }
        }

        /// <summary>
        /// Encrypt an object by serializing it using an encrypted XML writer.
        /// </summary>
        public static void SymEncrypt(string fileName, object obj, string symKey, string symIV)
        {
            try
            {
                XmlSerializer xs = new XmlSerializer(obj.GetType());

                // The file mode is chosen so that a new file is created, or an existing file is
                // emptied before being overwritten.
                FileMode fileMode = FileMode.CreateNew;
                if (File.Exists(fileName))
                    fileMode = FileMode.Truncate;

                // With its defaults RijndaelManaged uses 128-bit blocks, CBC mode and PKCS7
                // padding, so the decoded key must be 16, 24 or 32 bytes and the IV 16 bytes.
                using (RijndaelManaged sa = new RijndaelManaged())
                {
                    // Create encryptor
                    ICryptoTransform encryptor = sa.CreateEncryptor(Convert.FromBase64String(symKey),
                        Convert.FromBase64String(symIV));
                    using (FileStream fs = new FileStream(fileName, fileMode, FileAccess.Write))
                    {
                        // Disposing the CryptoStream before the FileStream writes the final padded
                        // block; if the order were reversed, the file would be cut short.
                        using (CryptoStream cs = new CryptoStream(fs, encryptor, CryptoStreamMode.Write))
                        {
                            xs.Serialize(cs, obj);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, "[SymEncrypt] - error" + ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();

                throw;
            }
        }

        /// <summary>
        /// Decrypt previously encrypted data using an encrypted XML Reader.
        /// </summary>
        public static object SymDecrypt(string fileName, Type objectType, string symKey, string symIV)
        {
            try
            {
                // objectType must match the type that SymEncrypt serialized, or deserialization
                // fails.
                XmlSerializer xs = new XmlSerializer(objectType);

                using (RijndaelManaged sa = new RijndaelManaged())
                {
                    // Create decryptor
                    ICryptoTransform decryptor = sa.CreateDecryptor(Convert.FromBase64String(symKey), Convert.FromBase64String(symIV));
                    using (FileStream fs = new FileStream(fileName, FileMode.Open, FileAccess.Read))
                    {
                        using (CryptoStream cs = new CryptoStream(fs, decryptor, CryptoStreamMode.Read))
                        {
                            // The returned object is of objectType, and the caller has to cast it.
                            return xs.Deserialize(XmlReader.Create(cs));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, "[SymEncrypt] - error" + ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();

                throw;
            }
        }

        /// <summary>
        /// Encrypt a text using a RijndaelManaged encryptor.
        /// </summary>
        public static string SymEncryptText(string text, string symKey, string symIV)
        {
            MemoryStream ms = null;
            CryptoStream cs = null;
            RijndaelManaged sa = null;

            try
            {
                using (sa = new RijndaelManaged())
                {
                    ICryptoTransform encryptor = sa.CreateEncryptor(Convert.FromBase64String(symKey),
                        Convert.FromBase64String(symIV));

                    // The output goes to memory, so the ciphertext can be read back as an array
                    // once the final block has been flushed.
                    ms = new MemoryStream();
                    using (cs = new CryptoStream(ms, encryptor, CryptoStreamMode.Write))
                    {
                        byte[] data = System.Text.Encoding.UTF8.GetBytes(text);

                        cs.Write(data, 0, data.Length);
                        // FlushFinalBlock must run before ToArray, because it adds the PKCS7
                        // padding. For example, 5 UTF-8 bytes become 16 cipher bytes, or 24 base64
                        // characters, and a 16-byte input grows to 32 bytes.
                        cs.FlushFinalBlock();
                        return Convert.ToBase64String(ms.ToArray());
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, "[SymEncrypt] - error" + ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();

                throw;
            }
            finally
            {
                // The using blocks have already disposed these objects on the normal path, so this
                // repeats the release. The null checks cover a failure that happens before a
                // variable was assigned.
                try
                {
                    if (cs != null) { cs.Close(); }
                    if (ms != null) { ms.Close(); }
                    if (sa != null) { sa.Clear(); }
                }
                catch (Exception ex2)
                {
                    throw ex2;
                }
            }
        }

        /// <summary>
        /// Decrypt a text using a RijndaelManaged encryptor.
        /// </summary>
        public static string SymDecryptText(string encryptedText, string symKey, string symIV)
        {
            MemoryStream ms = null;
            CryptoStream cs = null;
            RijndaelManaged sa = null;

            try
            {
                using (sa = new RijndaelManaged())
                {
                    ICryptoTransform decryptor = sa.CreateDecryptor(Convert.FromBase64String(symKey),
                        Convert.FromBase64String(symIV));

                    ms = new MemoryStream();
                    // Decryption also uses write mode: the ciphertext is pushed through the
                    // decryptor, and the plaintext collects in the memory stream.
                    using (cs = new CryptoStream(ms, decryptor, CryptoStreamMode.Write))
                    {
                        byte[] data = Convert.FromBase64String(encryptedText);

                        cs.Write(data, 0, data.Length);

                        // FlushFinalBlock checks and strips the padding; a wrong key or IV usually
                        // fails here with a CryptographicException.
                        cs.FlushFinalBlock();

                        byte[] bytes = ms.ToArray();

                        // UTF-8 decoding mirrors SymEncryptText, so only text encrypted by that
                        // method round-trips.
                        return System.Text.Encoding.UTF8.GetString(bytes);
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, "[SymEncrypt] - error" + ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();

                throw;
            }
            finally
            {
                try
                {
                    if (cs != null) { cs.Close(); }
                    if (ms != null) { ms.Close(); }
                    if (sa != null) { sa.Clear(); }
                }
                catch (Exception ex2)
                {
                    throw ex2;
                }
            }
        }
    }
}
