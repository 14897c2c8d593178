/*
 * Describes an update-check request that carries a serial number, product name and installed
 * version. It reports its type as CheckUpdate and flattens those three values into one
 * '#'-separated string for the server.
 */
using System;
using System.Linq;
using System.Text;

namespace FenroNor.Swp
{
    public class CheckUpdateServerRequest : ServerRequest
    {
        readonly string m_SerialNumber;
        readonly string m_ProductName;
        readonly Version m_CurrentVersion;

        public CheckUpdateServerRequest(string serialNumber, string productName, Version currentVersion)
        {
            m_SerialNumber = serialNumber;
            m_ProductName = productName;
            m_CurrentVersion = currentVersion;
        }

        public override RequestType RequestType { get { return RequestType.CheckUpdate; } }

        public string SerialNumber { get { return m_SerialNumber; } }
        public string ProductName { get { return m_ProductName; } }
        public Version CurrentVersion { get { return m_CurrentVersion; } }

        /// <summary>
        /// Writes serial#product#version in that fixed order, using Version.ToString; a null
        /// current version makes this throw a NullReferenceException.
        /// </summary>
        public override string GetAsString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(m_SerialNumber);
            sb.Append('#');
            sb.Append(m_ProductName);
            sb.Append('#');
            sb.Append(m_CurrentVersion.ToString());

            return sb.ToString();
        }
    }
}
