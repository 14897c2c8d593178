using System;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Serialization;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Proxy and credential settings for web-service connections. The password is stored in XML
    /// only as EncryptedPassword, protected for the current Windows user.
    /// </summary>
    [Serializable]
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class ConnectionSettings : IConnectionSettings
    {
        public string UserName { get; set; }

        [XmlIgnore]
        public string Password { get; set; }

        public string EncryptedPassword
        {
            get
            {
                if (string.IsNullOrEmpty(Password))
                    return null;
                return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(Password), null, DataProtectionScope.CurrentUser));
            }
            set
            {
                Password = string.IsNullOrEmpty(value) ? null
                    : Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(value), null, DataProtectionScope.CurrentUser));
            }
        }

        public ProxySettingsType ProxySettingsType { get; set; }

        public string ProxyServerName { get; set; }

        public int ProxyServerPort { get; set; }

        public bool UseSpecificCredentials { get; set; }

        public ConnectionSettings Clone()
        {
            return (ConnectionSettings)MemberwiseClone();
        }

        /// <summary>
        /// A custom proxy needs a server name and a port 1-65535; specific credentials on a proxy
        /// need a user name.
        /// </summary>
        public void Validate()
        {
            if (ProxySettingsType == ProxySettingsType.Custom)
            {
                if (string.IsNullOrEmpty(ProxyServerName))
                    throw new ValidationException(Resources.PlantToolsCommon.Msg_InvalidProxyServerName);
                if (ProxyServerPort < 1 || ProxyServerPort > 65535)
                    throw new ValidationException(Resources.PlantToolsCommon.Msg_InvalidProxyServerPort);
            }
            if (ProxySettingsType != ProxySettingsType.None && UseSpecificCredentials && string.IsNullOrEmpty(UserName))
                throw new ValidationException(Resources.PlantToolsCommon.Msg_InvalidProxyUserName);
        }
    }
}
