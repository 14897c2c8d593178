namespace FenroNor.Swp
{
	/// <summary>
	/// Returns one network license.
	/// </summary>
	public class GetLicensePLSRequest : PLSRequest
	{
		#region Constructors.
		
		/// <summary>
		/// Client and server side alike: the request is the product name.
		/// </summary>
		public GetLicensePLSRequest(string productName)
		{
			ProductName = productName;
		}
		
		#endregion
		
		#region Properties.
		
		public override PLSRequestType RequestType
		{
			get { return PLSRequestType.GetLicense;}
		}

		public string ProductName { get; private set;}
		
		#endregion
		
		#region Methods.
		
		public override string GetAsString()
		{
			// The whole request is just the product name, with no separator.
			return ProductName;
		}

		#endregion
	}
}
