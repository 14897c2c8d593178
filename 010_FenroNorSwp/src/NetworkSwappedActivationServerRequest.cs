/*
 * Hands the new request code and the old request and activation codes to its base, changing only
 * the reported RequestType to NetworkSwappedActivation.
 */
using log4net;

namespace FenroNor.Swp
{
	public class NetworkSwappedActivationServerRequest : SwappedActivationServerRequest
	{
		public NetworkSwappedActivationServerRequest(RequestCode requestCode, RequestCode oldRequestCode, ActivationCode oldActivationCode)
			: base(requestCode, oldRequestCode, oldActivationCode)
		{
		}

		public override RequestType RequestType
		{
			get { return RequestType.NetworkSwappedActivation; }
		}
	}
}
