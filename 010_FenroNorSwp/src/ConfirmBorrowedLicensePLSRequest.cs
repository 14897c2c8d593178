using System;
using System.Text;

namespace FenroNor.Swp
{
	/// <summary>
	/// License server request for confirming a borrowed network license.
	/// </summary>
	public class ConfirmBorrowedLicensePLSRequest : PLSRequest
	{
		#region Constants.
		
		const char SERIALIZATION_SEPARATOR = '#';
		
		#endregion
		
		#region Constructors.
		
		/// <summary>
		/// Creates request with the specified values.
		/// </summary>
		/// <param name="productName"></param>
		/// <param name="licenseSN"></param>
		/// <param name="machineName"></param>
		/// <param name="userName"></param>
		public ConfirmBorrowedLicensePLSRequest(string productName, string licenseSN, string machineName, string userName)
		{
			if (string.IsNullOrEmpty(productName)) {
				throw new ArgumentNullException("productName");
			}
			if (string.IsNullOrEmpty(licenseSN)) {
				throw new ArgumentNullException("licenseSN");
			}
			if (string.IsNullOrEmpty(machineName)) {
				throw new ArgumentNullException("machineName");
			}
			if (string.IsNullOrEmpty(userName)) {
				throw new ArgumentNullException("userName");
			}
			
			ProductName = productName;
			LicenseSN = licenseSN;
			MachineName = machineName;
			UserName = userName;
		}
		
		/// <summary>
		/// Recreates confirm borrowed license request from string.
		/// </summary>
		/// <param name="requestAsString">request as string.</param>
		public ConfirmBorrowedLicensePLSRequest(string requestAsString)
		{
			if (string.IsNullOrEmpty(requestAsString)) {
				throw new ArgumentNullException("requestAsString");
			}
			
			// Layout is product#licenseSN#machine#user. Fields beyond the fourth are ignored. A
			// value that itself contains '#' shifts the later fields, because the writer does not
			// escape it.
			string[] requestParams = requestAsString.Split(SERIALIZATION_SEPARATOR);
			// Fewer than four parts is rejected. The request text is passed as the
			// ArgumentException's paramName argument.
			if (requestParams.Length < 4) {
				throw new ArgumentException("Invalid request", requestAsString);
			}
			// Each field must be non-empty, matching the checks in the other constructor so a
			// round trip keeps all four fields.
			if (string.IsNullOrEmpty(requestParams[0])) {
				throw new ArgumentException("Invalid product name in request string", requestAsString);
			}
			ProductName = requestParams[0];
			
			if (string.IsNullOrEmpty(requestParams[1])) {
				throw new ArgumentException("Invalid license SN in request string", requestAsString);
			}
			LicenseSN = requestParams[1];
			
			if (string.IsNullOrEmpty(requestParams[2])) {
				throw new ArgumentException("Invalid machine name in request string", requestAsString);
			}
			MachineName = requestParams[2];
			
			if (string.IsNullOrEmpty(requestParams[3])) {
				throw new ArgumentException("Invalid user name in request string", requestAsString);
			}
			UserName = requestParams[3];
		}
		
		#endregion
		
		#region Properies.
		
		public override PLSRequestType RequestType
		{
			get { return PLSRequestType.ConfirmBorrowedLicense;}
		}
		
		/// <summary>
		/// Name of product to confirm.
		/// </summary>
		public string ProductName {get; private set;}
		
		/// <summary>
		/// Owner of the license (typically company's name).
		/// </summary>
		public string UserName {get; private set;}
		
		/// <summary>
		/// Machine name that will use the borrowed license.
		/// </summary>
		public string MachineName {get; private set;}
		
		/// <summary>
		/// Serial number of the license owner.
		/// </summary>
		public string LicenseSN {get; private set;}
		
		#endregion
		
		#region Methods.
		
		public override string GetAsString()
		{
			StringBuilder request = new StringBuilder();
			
			// Must stay in the same order the string constructor reads: product, SN, machine,
			// user.
			request.Append(ProductName);
			request.Append(SERIALIZATION_SEPARATOR);
			request.Append(LicenseSN);
			request.Append(SERIALIZATION_SEPARATOR);
			request.Append(MachineName);
			request.Append(SERIALIZATION_SEPARATOR);
			request.Append(UserName);
			
			return request.ToString();
		}

		#endregion
	}
}
