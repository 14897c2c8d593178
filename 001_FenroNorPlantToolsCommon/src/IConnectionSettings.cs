using System;
using System.Runtime.InteropServices;


namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// COM-visible contract with a fixed GUID for web-service connection and proxy settings;
    /// changing its members affects COM callers.
    /// </summary>
    [ComVisible(true)]
    [Guid("FCD5D807-3DA7-4452-9E67-49BDAF657EA9")]
    public interface IConnectionSettings
    {
        /// <summary>
        /// Пользовательское имя для подключения к Web-службе
        /// </summary>
        string UserName { get; set; }
        /// <summary>
        /// Пароль пользователя для подключения к Web-службе
        /// </summary>
        string Password { get; set; }
        /// <summary>
        /// Зашифрованный пароль пользователя для подключения к Web-службе
        /// </summary>
        string EncryptedPassword { get; set; }
        /// <summary>
        /// Тип proxy-сервера
        /// </summary>
        ProxySettingsType ProxySettingsType { get; set; }
        /// <summary>
        /// Сетевое имя proxy-сервера
        /// </summary>
        string ProxyServerName { get; set; }
        /// <summary>
        /// HTTP-порт в сети proxy-сервера
        /// </summary>
        int ProxyServerPort { get; set; }
        /// <summary>
        /// Признак того, что будет использоваться явный login/password для подключения к web-службе
        /// </summary>
        bool UseSpecificCredentials { get; set; }


        /// <summary>
        /// Создает копию наборов данных о подключении
        /// </summary>
        /// <returns></returns>
        ConnectionSettings Clone();

        /// <summary>
        /// Проверяет наборы данных на корректность
        /// </summary>
        void Validate();
    }
}
