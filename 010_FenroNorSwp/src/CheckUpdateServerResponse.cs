/*
 * Parses and re-emits the '#'-separated update-check reply: a numeric status followed by zero, one
 * or two version strings, depending on that status. The constructor fills the read-only fields
 * once, and GetAsString writes them back in the same layout.
 */
using System;
using System.Text;

namespace FenroNor.Swp
{
    public class CheckUpdateServerResponse : ServerResponse
    {
        private readonly CheckUpdateResponseStatus m_responseStatus;
        private readonly Version m_lastVersionWithLicenseSupport;
        private readonly Version m_lastVersion;

        public CheckUpdateServerResponse(string response)
        {
            // status[#last version with license support]#last version
            string[] fields = response.Split('#');
            // int.Parse throws FormatException on a non-numeric status, and the cast accepts any
            // integer. A value matching neither new-version status leaves both versions null.
            m_responseStatus = (CheckUpdateResponseStatus)int.Parse(fields[0]);
            if (m_responseStatus == CheckUpdateResponseStatus.NewVersionLicenseSupport)
            {
                // Example: "<status>#3.1.0#4.0.2" sets this to 3.1.0 and LastVersion to 4.0.2; a
                // missing field throws IndexOutOfRangeException.
                m_lastVersionWithLicenseSupport = new Version(fields[1]);
                m_lastVersion = new Version(fields[2]);
            }
            else if (m_responseStatus == CheckUpdateResponseStatus.NewVersionNoLicenseSupport)
            {
                m_lastVersion = new Version(fields[1]);
            }
        }

        public CheckUpdateResponseStatus ResponseStatus
        {
            get { return m_responseStatus; }
        }

        public Version LastVersionWithLicenseSupport
        {
            get { return m_lastVersionWithLicenseSupport; }
        }

        public Version LastVersion
        {
            get { return m_lastVersion; }
        }


        public override string GetAsString()
        {
            StringBuilder responseString = new StringBuilder();
            // A status other than the three handled below emits only the number.
            responseString.Append((int)m_responseStatus);
            switch (m_responseStatus)
            {
                case CheckUpdateResponseStatus.NewVersionLicenseSupport:
                    responseString.Append('#');
                    responseString.Append(m_lastVersionWithLicenseSupport.ToString());
                    responseString.Append('#');
                    responseString.Append(m_lastVersion.ToString());
                    break;

                case CheckUpdateResponseStatus.NewVersionNoLicenseSupport:
                    responseString.Append('#');
                    responseString.Append(m_lastVersion.ToString());
                    break;

                case CheckUpdateResponseStatus.NoNewVersion:
                    break;
            }

            return responseString.ToString();
        }


    }
}
