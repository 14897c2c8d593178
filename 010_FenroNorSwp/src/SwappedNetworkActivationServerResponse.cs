namespace FenroNor.Swp
{
	/// <summary>
	/// Response to NetworkSwappedActivationServerRequest; it has the form of NetworkActivationServerResponse.
	/// </summary>
	public class SwappedNetworkActivationServerResponse : NetworkActivationServerResponse
	{
		public SwappedNetworkActivationServerResponse(string response)
			: base(response)
		{
		}
	}
}
