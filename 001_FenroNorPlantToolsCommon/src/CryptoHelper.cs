using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using FenroNor.PlantToolsCommon.Resources;
using log4net;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Provides RSA encryption and decryption service.
    /// In general, use <see cref="System.Security.Cryptography.RSA"/> object to provide digital signature.
    /// We use <see cref="CryptoHelper"/> class to encrypt and describe message text directly. 
    /// </summary>
    public static class CryptoHelper
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof (CryptoHelper));

        /// <summary>
        /// Decrypt the specified cipher text.
        /// </summary>
        /// <param name="privateKey">XML formatted private key</param>
        /// <param name="encryptedText">encrypted string</param>
        /// <returns>decrypted string</returns>
        public static string RSADecrypt(string privateKey, string encryptedText)
        {
            // Both null and empty input throw ArgumentNullException.
            if (string.IsNullOrEmpty(encryptedText))
            {
                throw new ArgumentNullException("encryptedText");
            }

            try
            {
                RSACryptoServiceProvider rsaService = new RSACryptoServiceProvider();
                // The XML key must include the private parameters, or Decrypt fails.
                rsaService.FromXmlString(privateKey);

                byte[] bytesToDecrypt = Convert.FromBase64String(encryptedText);
                // false selects PKCS#1 v1.5 padding, which must match the padding used by
                // RSAEncrypt.
                byte[] bytesDecrypted = rsaService.Decrypt(bytesToDecrypt, false);
                // ASCII decoding pairs with RSAEncrypt, where non-ASCII characters are already
                // replaced by '?', so such text does not round-trip.
                return Encoding.ASCII.GetString(bytesDecrypted);
            }
            catch (Exception exception)
            {
                Log.Error("[RSADecrypt] - Error while decrypting: " + encryptedText, exception);
                // Every failure, including bad Base64 or a wrong key, surfaces as
                // ArgumentException with the original exception as the inner exception.
                throw new ArgumentException(Resources.PlantToolsCommon.Msg_InvalidArgument, "encryptedText", exception);
            }
        }

        /// <summary>
        /// Encrypt the specified text.
        /// </summary>
        /// <param name="publicKey">XML formatted public key</param>
        /// <param name="text">text to be encrypted</param>
        /// <returns>encrypted string</returns>
        public static string RSAEncrypt(string publicKey, string text)
        {
            if (string.IsNullOrEmpty(text))
            {
                throw new ArgumentNullException("text");
            }

            try
            {
                RSACryptoServiceProvider rsaService = new RSACryptoServiceProvider();
                rsaService.FromXmlString(publicKey);

                ASCIIEncoding encoder = new ASCIIEncoding();
                byte[] bytesToEncrypt = encoder.GetBytes(text);
                // The plain text length is limited by the key size. With a 1024-bit key and PKCS#1
                // v1.5 padding at most 117 bytes fit, and longer text fails and is reported as
                // ArgumentException.
                return Convert.ToBase64String(rsaService.Encrypt(bytesToEncrypt, false));
            }
            catch (Exception exception)
            {
                Log.Error("[RSAEncrypt] - Error while encrypting text", exception);
                throw new ArgumentException(Resources.PlantToolsCommon.Msg_InvalidArgument, "text", exception);
            }
        }


        /// <summary>
        /// Write a serializable object into file and encrypt the object content with specified encryption key and initializer.
        /// </summary>
        /// <param name="fileName">full name of the file to be wrote</param>
        /// <param name="obj">object to be wrote</param>
        /// <param name="symKey">encryption key</param>
        /// <param name="symIV">encryption initialize</param>
        public static void SymEncrypt(string fileName, object obj, string symKey, string symIV)
        {
            try
            {
                // A null obj throws here, and the exception is logged and rethrown.
                XmlSerializer serializer = new XmlSerializer(obj.GetType());

                // An existing file is truncated so that a shorter new payload leaves no old
                // trailing bytes. A missing file is created.
                FileMode fileMode = FileMode.CreateNew;
                if (File.Exists(fileName))
                {
                    fileMode = FileMode.Truncate;
                }

                // Key and IV are Base64. Their decoded lengths must suit Rijndael with its default
                // block size: a 16, 24 or 32 byte key and a 16-byte IV.
                ICryptoTransform encryptor = new RijndaelManaged().CreateEncryptor(
                    Convert.FromBase64String(symKey),
                    Convert.FromBase64String(symIV));
                using (FileStream outputStream = new FileStream(fileName, fileMode, FileAccess.Write))
                {
                    // Disposing the CryptoStream writes the final padded block before the file
                    // stream closes, so the using blocks must stay nested in this order.
                    using (CryptoStream cryptoStream = new CryptoStream(outputStream, encryptor, CryptoStreamMode.Write))
                    {
                        serializer.Serialize(cryptoStream, obj);
                    }
                }
            }
            catch (Exception exception)
            {
                Log.Error("[SymEncrypt] - error", exception);
                throw;
            }
        }

        /// <summary>
        /// Read a serializable object from file and decrypt the object content with specified decryption key and initializer.
        /// </summary>
        /// <param name="fileName">full name of the file to be read</param>
        /// <param name="objectType">type of the object to be read</param>
        /// <param name="symKey">decryption key</param>
        /// <param name="symIV">decryption initialize</param>
        public static object SymDecrypt(string fileName, Type objectType, string symKey, string symIV)
        {
            try
            {
                XmlSerializer serializer = new XmlSerializer(objectType);
                ICryptoTransform decryptor = new RijndaelManaged().CreateDecryptor(
                    Convert.FromBase64String(symKey),
                    Convert.FromBase64String(symIV));
                using (FileStream inputStream = new FileStream(fileName, FileMode.Open, FileAccess.Read))
                {
                    using (CryptoStream cryptoStream = new CryptoStream(inputStream, decryptor, CryptoStreamMode.Read))
                    {
                        // The object is read only when the same key, IV and type were used by
                        // SymEncrypt. A wrong key usually fails on padding or XML parsing and is
                        // rethrown.
                        return serializer.Deserialize(XmlReader.Create(cryptoStream));
                    }
                }
            }
            catch (Exception exception)
            {
                Log.Error("[SymDecrypt] - error", exception);
                throw;
            }
        }

        /// <summary>
        /// Encrypt the specified text with symmetrical encryption.
        /// </summary>
        /// <param name="text">plain text</param>        
        /// <param name="symKey">symetrical encrypt key</param>
        /// <param name="symIV">symetrical encrypt initialize vector</param>
        /// <returns></returns>
        public static string SymEncryptText(string text, string symKey, string symIV)
        {
            MemoryStream stream = null;
            CryptoStream encryptor = null;
            RijndaelManaged Aes = null;
            try
            {
                Aes = new RijndaelManaged();
                ICryptoTransform transform = Aes.CreateEncryptor(
                    Convert.FromBase64String(symKey),
                    Convert.FromBase64String(symIV));
                stream = new MemoryStream();
                encryptor = new CryptoStream(stream, transform, CryptoStreamMode.Write);
                // Text is encoded as UTF-8 here, unlike the ASCII used by the RSA methods.
                byte[] textBytes = Encoding.UTF8.GetBytes(text);
                encryptor.Write(textBytes, 0, textBytes.Length);
                // FlushFinalBlock writes the padded last block. It must run before ToArray, or the
                // output is truncated.
                encryptor.FlushFinalBlock();
                return Convert.ToBase64String(stream.ToArray());
            }
            catch (Exception exception)
            {
                Log.Error("[SymEncryptText] - error", exception);
                throw;
            }
            finally
            {
                try
                {
                    if (encryptor != null) encryptor.Close();
                    if (stream != null) stream.Close();
                    // Clear releases the key material held by the algorithm object. Errors during
                    // cleanup are ignored so they cannot hide the result or the original
                    // exception.
                    if (Aes != null) Aes.Clear();
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Decrypt the encrypted text with symmetrical decyrption.
        /// </summary>
        /// <param name="encryptedText">text encrypted by the encryption method</param>
        /// <param name="symKey">symetrical decrypt key</param>
        /// <param name="symIV">symetrical decrypt initialize vector</param>
        /// <returns></returns>
        public static string SymDecryptText(string encryptedText, string symKey, string symIV)
        {
            MemoryStream stream = null;
            CryptoStream decryptor = null;
            RijndaelManaged Aes = null;
            try
            {
                Aes = new RijndaelManaged();
                ICryptoTransform transform = Aes.CreateDecryptor(
                    Convert.FromBase64String(symKey),
                    Convert.FromBase64String(symIV));
                stream = new MemoryStream();
                // Decryption runs in write mode: cipher bytes are written in, and plain bytes
                // collect in the memory stream.
                decryptor = new CryptoStream(stream, transform, CryptoStreamMode.Write);
                byte[] textBytes = Convert.FromBase64String(encryptedText);
                decryptor.Write(textBytes, 0, textBytes.Length);
                // A wrong key, a wrong IV or corrupted data usually throws CryptographicException
                // here on the padding check. It is logged and rethrown.
                decryptor.FlushFinalBlock();
                byte[] originalBytes = stream.ToArray();
                return Encoding.UTF8.GetString(originalBytes);
            }
            catch (Exception exception)
            {
                Log.Error("[SymDecryptText] - error", exception);
                throw;
            }
            finally
            {
                try
                {
                    if (decryptor != null) decryptor.Close();
                    if (stream != null) stream.Close();
                    if (Aes != null) Aes.Clear();
                }
                catch (Exception)
                {
                }
            }
        }
    }
}
