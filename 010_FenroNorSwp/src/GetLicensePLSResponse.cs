/*
 * Holds the license and master network license returned for a GetLicense request. GetAsString
 * joins them with '|'. The string constructor takes the first field as the license and the second,
 * if present, as the master license, ignoring any further fields.
 */
using System.Text;

namespace FenroNor.Swp
{
	/// <summary>
	/// Server response for GetLicense request.
	/// </summary>
	public class GetLicensePLSResponse : PLSResponse
	{
		public GetLicensePLSResponse(string license, string masterNetworkLicense)
		{
			License = license;
			MasterNetworkLicense = masterNetworkLicense;
		}
		
		/// <summary>
		/// Reads license|master license.
		/// </summary>
		public GetLicensePLSResponse(string response)
		{
			if (string.IsNullOrEmpty(response))
				throw new System.ArgumentNullException("response");
			string[] fields = response.Split(Separator);
			License = fields[0];
			MasterNetworkLicense = fields.Length > 1 ? fields[1] : null;
		}
		
		public string MasterNetworkLicense { get; private set;}
		
		public string License { get; private set;}
		
		public override string GetAsString()
		{
			StringBuilder response = new StringBuilder();
			response.Append(License);
			response.Append('|');
			// A null master license appends nothing, so License "L1" alone gives "L1|".
			response.Append(MasterNetworkLicense);
			return response.ToString();
		}
	}
}
