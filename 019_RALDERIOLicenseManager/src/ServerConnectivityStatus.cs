/*
 * Lists the three states of finding and reaching a license server.
 */
namespace RALDERIO.LicenseManager
{
    public enum ServerConnectivityStatus
    {
        /// <summary>
        /// As the first member, this is the default value, 0.
        /// </summary>
        LocatingServer,
        ServerLocated,
        ServerUnreachable
    }
}
