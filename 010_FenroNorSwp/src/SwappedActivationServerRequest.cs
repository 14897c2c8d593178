using System;
using System.Text;

using FenroNor.Swp.Resources;

namespace FenroNor.Swp
{
	/// <summary>
	/// Request for activation server.
	/// </summary>
	public class SwappedActivationServerRequest : ActivationServerRequest
	{
		#region Members.
		
		/// <summary>
		/// RequestCode used to generate response for the old code.
		/// </summary>
		private readonly RequestCode m_oldRequestCode;
		
		/// <summary>
		/// Activation code for which this is new activation code.
		/// </summary>
		private readonly ActivationCode m_oldActivationCode;
		
		#endregion
		
		#region Constructors.
		
		public SwappedActivationServerRequest(RequestCode requestCode, RequestCode oldRequestCode, ActivationCode oldActivationCode)
			: base(requestCode)
		{
			m_oldRequestCode = oldRequestCode;
			m_oldActivationCode = oldActivationCode;
		}
		
		#endregion
		
		#region Properties.
		
		/// <summary>
		/// Type of this request.
		/// </summary>
		public override RequestType RequestType
		{
			get {
				return RequestType.SwappedActivation;
			}
		}
		
		/// <summary>
		/// Activation code for which this is must be swapped.
		/// May not be empty.
		/// </summary>
		public ActivationCode OldActivationCode
		{
			get {
				return m_oldActivationCode;
			}
		}
		
		/// <summary>
		/// RequestCode used to generate response for the old code.
		/// May not be empty.
		/// </summary>
		public RequestCode OldRequestCode
		{
			get {
				return m_oldRequestCode;
			}
		}
		
		#endregion
		
		#region Methods.
		
		/// <summary>
		/// Gets response as string.
		/// </summary>
		public override string GetAsString()
		{
			// Fixed order: new request code, old request code, old activation code, then the
			// optional timezone offset. The three codes are always present, so a reader can take
			// them by position.
			StringBuilder response = new StringBuilder();
			response.Append(m_requestCode.GetAsString());
			response.Append('#');
			response.Append(m_oldRequestCode.GetAsString());
			response.Append('#');
			response.Append(m_oldActivationCode.GetAsString());
			// The offset is checked with != null and .Value, so it is a nullable value.
			if (m_customerUtcTimezoneOffset != null) {
				response.Append('#');
				response.Append(CustomerUtcTimezoneOffsetToString(m_customerUtcTimezoneOffset.Value));
			}
			return response.ToString();
		}
		
		#endregion
	}
}
