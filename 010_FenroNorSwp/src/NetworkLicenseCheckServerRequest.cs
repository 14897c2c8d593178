namespace FenroNor.Swp
{
	/// <summary>
	/// Asks the activation server for the current data of an activated master network license.
	/// </summary>
	public class NetworkLicenseCheckServerRequest : ActivationServerRequest
	{
		public NetworkLicenseCheckServerRequest(RequestCode requestCode)
			: base(requestCode)
		{
		}

		public override RequestType RequestType
		{
			get { return RequestType.NetworkLicenseUpdate; }
		}
	}
}
