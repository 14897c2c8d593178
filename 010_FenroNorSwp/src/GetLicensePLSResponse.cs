using System.Text;

namespace FenroNor.Swp
{
	/// <summary>
	/// Server response for GetLicense request.
	/// </summary>
	public class GetLicensePLSResponse : PLSResponse
	{
		public string MasterNetworkLicense { get; private set;}
		
		public string License { get; private set;}
		
		public override string GetAsString()
		{
			StringBuilder response = new StringBuilder();
			// Written as license|master license. Either one may be null, which appends nothing.
			response.Append(License);
			response.Append('|');
			response.Append(MasterNetworkLicense);
			return response.ToString();
		}
	}
}
