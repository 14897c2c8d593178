
/*
 * Notifies of a license change and carries a MasterNetworkLicenseData, either passed in directly
 * or parsed from text with FromString. GetAsString delegates to that object's own GetAsString.
 */
namespace FenroNor.Swp
{
    public class LicenseChangedNotificationPLSRequest : PLSRequest
    {
        private MasterNetworkLicenseData m_licenseData;

        public LicenseChangedNotificationPLSRequest(MasterNetworkLicenseData licenseData)
        {
            LicenseData = licenseData;
        }

        public LicenseChangedNotificationPLSRequest(string licenseData)
        {
            LicenseData = MasterNetworkLicenseData.FromString(licenseData);
        }

        public override PLSRequestType RequestType
        {
            get { return PLSRequestType.LicenseChangedNotification; }
        }

        public MasterNetworkLicenseData LicenseData
        {
            get { return m_licenseData; }
            set { m_licenseData = value; }
        }

        public override string GetAsString()
        {
            // A null LicenseData makes this throw NullReferenceException.
            string res = LicenseData.GetAsString();

            return res;
        }

    }
}
