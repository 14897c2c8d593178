/*
 * Carries a product name and license for a license-confirm call. GetAsString packs them as
 * product-license text, and the string constructor unpacks that text on the server side, so both
 * ends rely on the same '-' separator.
 */
using System.Text;
using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
	/// <summary>
	/// Invoke ConfirmLicenseRequest.
	/// </summary>
	public class ConfirmLicensePLSRequest : PLSRequest
	{
		#region Constants.
		
		const char SERIALIZATION_SEPARATOR = '-';
		
		#endregion
		
		#region Constructors.
		
		public ConfirmLicensePLSRequest(string productName, string license)
		{
			ProductName = productName;
			License = license;
		}
		
		/// <summary>
		/// Server side: reads product-license, split at the first '-'.
		/// </summary>
		public ConfirmLicensePLSRequest(string request)
		{
			if (string.IsNullOrEmpty(request))
				throw new System.ArgumentNullException("request");
			// Only the first '-' splits the text: "ABC-12-34" gives ProductName "ABC" and License
			// "12-34". With no '-', IndexOf returns -1 and Substring throws
			// ArgumentOutOfRangeException.
			int delimIndex = request.IndexOf(SERIALIZATION_SEPARATOR);
			ProductName = request.Substring(0, delimIndex);
			License = request.Substring(delimIndex + 1);
		}
		
		#endregion
		
		#region Properies.

		public override PLSRequestType RequestType
		{
			get { return PLSRequestType.ConfirmLicense;}
		}
		
		public string ProductName { get; private set;}
		
		public string License { get; private set;}
		
		#endregion
		
		#region Methods.
		
		public override string GetAsString()
		{
			StringBuilder request = new StringBuilder().Append(ProductName);
			request.Append(SERIALIZATION_SEPARATOR);
			request.Append(License);
			return request.ToString();
		}

		#endregion
	}
}
