using log4net;

namespace FenroNor.Swp
{
	public class NetworkSwappedActivationServerRequest : SwappedActivationServerRequest
	{
		public override RequestType RequestType
		{
			get { return RequestType.NetworkSwappedActivation; }
		}
	}
}
