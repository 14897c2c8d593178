/*
 * Reuses the base activation request and string layout, reporting only
 * RequestType.NetworkActivation instead.
 */
namespace FenroNor.Swp
{
	public class NetworkActivationServerRequest : ActivationServerRequest
	{
		public NetworkActivationServerRequest(RequestCode requestCode)
			: base(requestCode)
		{
		}

		public override RequestType RequestType
		{
			get { return RequestType.NetworkActivation; }
		}
	}
}
