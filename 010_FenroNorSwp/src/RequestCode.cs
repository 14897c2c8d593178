using System;
using System.Text;
using FenroNor.Swp.Resources;

namespace FenroNor.Swp
{
	/// <summary>
	/// - server retrieves information of this machine from request code. As a positive echo it returns the same informaton to client 
	/// </summary>
	/// <remarks>
	/// Format: SERIALNUM[;]PROD_NAME[;]VERSION[;]HWD_ID ;=string delimiter
	/// </remarks>
	public class RequestCode
	{
		private readonly string m_serialNumber;
		private readonly string m_hardwareId;
		private readonly string m_productName;
		private readonly string m_productVersion;

		private const char DELIMITER = ';';

		/// <summary>        
		/// - server retrieves information of this machine from request code. As a positive echo it returns the same informaton to client 
		/// on succesful activation or license check
		/// </summary>
		public RequestCode(string serialNumber, string productName, string productVersion)
		{
			if (string.IsNullOrEmpty(serialNumber))
			{
				throw new ArgumentException(Resources.Swp.Msg_NullOrEmptyParameter, "serialNumber");
			}

			if (string.IsNullOrEmpty(productName))
			{
				throw new ArgumentException(Resources.Swp.Msg_NullOrEmptyParameter, "productName");
			}

			if (string.IsNullOrEmpty(productVersion))
			{
				throw new ArgumentException(Resources.Swp.Msg_NullOrEmptyParameter, "productVersion");
			}

			m_serialNumber = serialNumber;
			m_productName = productName;
			m_productVersion = productVersion;
			m_hardwareId = HardwareIdUtils.GenerateHardwareId();
		}

		public RequestCode(string str)
		{
			if (string.IsNullOrEmpty(str))
			{
				throw new ArgumentException(Resources.Swp.Msg_NullOrEmptyParameter, "str");
			}

			string[] words = str.Split(DELIMITER);

			// number of substrings must match
			if (words.Length != 4)
			{
				throw new ArgumentException(Resources.Swp.Msg_InvalidArgument, "str");
			}

			if (string.IsNullOrEmpty(words[0]))
			{
				throw new ArgumentException(Resources.Swp.Msg_InvalidArgument, "str");
			}

			m_serialNumber = words[0];

			if (string.IsNullOrEmpty(words[1]))
			{
				throw new ArgumentException(Resources.Swp.Msg_InvalidArgument, "str");
			}

			m_productName = words[1];

			if (string.IsNullOrEmpty(words[2]))
			{
				throw new ArgumentException(Resources.Swp.Msg_InvalidArgument, "str");
			}

			m_productVersion = words[2];

			if (string.IsNullOrEmpty(words[3]))
			{
				throw new ArgumentException(Resources.Swp.Msg_InvalidArgument, "str");
			}

			m_hardwareId = words[3];
		}

		public string GetAsString()
		{
			StringBuilder result = new StringBuilder();

			result.Append(m_serialNumber);
			result.Append(DELIMITER);
			result.Append(m_productName);
			result.Append(DELIMITER);
			result.Append(m_productVersion);
			result.Append(DELIMITER);
			result.Append(m_hardwareId);

			return result.ToString();
		}

		public string SerialNumber { get { return m_serialNumber; } }
		public string ProductName { get { return m_productName; } }
		public string ProductVersion { get { return m_productVersion; } }
		public string HardwareId { get { return m_hardwareId; } }
	}
}
