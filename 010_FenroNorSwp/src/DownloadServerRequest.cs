/*
 * Describes a download request for a product, holding the serial number, product name, installed
 * version and target version. One flag chooses between the Download and DownloadURL request types,
 * and GetAsString flattens the four values into a '#'-separated string.
 */
using System;
using System.Linq;
using System.Text;

namespace FenroNor.Swp
{
    public class DownloadServerRequest : ServerRequest
    {        
        readonly string m_SerialNumber;
        readonly string m_ProductName;
        readonly Version m_UpdateVersion;
        readonly Version m_CurrentVersion;
        readonly bool m_RequestUrl;

        public DownloadServerRequest(string serialNumber, string productName, Version currentVersion, Version updateVersion, bool requestUrl)
        {
            m_SerialNumber = serialNumber;
            m_ProductName = productName;
            m_CurrentVersion = currentVersion;
            m_UpdateVersion = updateVersion;
            m_RequestUrl = requestUrl;
        }

        /// <summary>
        /// The flag changes only the reported type; GetAsString writes the same text whether or not
        /// a URL is requested.
        /// </summary>
        public override RequestType RequestType { get { return m_RequestUrl ? RequestType.DownloadURL : RequestType.Download; } }

        public string SerialNumber { get { return m_SerialNumber; } }
        public string ProductName { get { return m_ProductName; } }
        public Version UpdateVersion { get { return m_UpdateVersion; } }
        public Version CurrentVersion { get { return m_CurrentVersion; } }
        public bool RequestUrl { get { return m_RequestUrl; } }

        /// <summary>
        /// Order is serial#product#current#update, so current 1.0 and update 2.0 give S#P#1.0#2.0
        /// for serial S and product P.
        /// </summary>
        public override string GetAsString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(m_SerialNumber);
            sb.Append('#');
            sb.Append(m_ProductName);
            sb.Append('#');
            sb.Append(m_CurrentVersion.ToString());
            sb.Append('#');
            sb.Append(m_UpdateVersion.ToString());

            return sb.ToString();
        }
    }
}
