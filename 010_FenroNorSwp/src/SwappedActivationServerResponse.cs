namespace FenroNor.Swp
{
	/// <summary>
	/// Response to SwappedActivationServerRequest; it has the form of ActivationServerResponse.
	/// </summary>
	public class SwappedActivationServerResponse : ActivationServerResponse
	{
		public SwappedActivationServerResponse(string response)
			: base(response)
		{
		}
	}
}
