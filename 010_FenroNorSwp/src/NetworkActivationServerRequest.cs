namespace FenroNor.Swp
{
	public class NetworkActivationServerRequest : ActivationServerRequest
	{
		public override RequestType RequestType
		{
			get { return RequestType.NetworkActivation; }
		}
	}
}
