/*
 * Carries a serial number and a product name for a license-info server request and renders them as
 * "serial#product" in GetAsString.
 */
using System.Text;
using System.Diagnostics.CodeAnalysis;
using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
	/// <summary>
	/// Contains information to identify a licensed software product (serial number, name).
	/// </summary>
	public class CheckLicenseInfoServerRequest : ServerRequest
	{
		private readonly string m_serialNoProtected;
		private readonly string m_productProtected;

		public CheckLicenseInfoServerRequest(string serialNumber, string productName)
		{
			// Both values are stored as given without validation, so a null one becomes an empty
			// segment in the string form.
			m_serialNoProtected = serialNumber;
			m_productProtected = productName;
		}

		public override RequestType RequestType
		{
			get
			{
				RequestType type = RequestType.LicenseInfo;
				return type;
			}
		}

		public string SerialNumber
		{
			get
			{
				var r = m_serialNoProtected;
				return r;
			}
		}

		public string ProductName
		{
			get
			{
				var r = m_productProtected;
				return r;
			}
		}

		public override string GetAsString()
		{
			StringBuilder res = new StringBuilder();
			res.Append(m_serialNoProtected);
			res.Append('#');
			res.Append(m_productProtected);

			string r = res.ToString();
			return r;
		}
	}
}
