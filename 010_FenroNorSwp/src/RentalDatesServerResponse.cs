using System;
using System.Text;

namespace FenroNor.Swp
{
	/// <summary>
	/// Returns rental dates which the client currently has.
	/// </summary>
	public class RentalDatesServerResponse : ServerResponse
	{
		#region Members.
		
		/// <summary>
		/// Rental start date given by the server.
		/// </summary>
		protected DateTime? m_rentalStartDate;
		
		/// <summary>
		/// Rental end date given by the server.
		/// </summary>
		protected DateTime? m_rentalEndDate;
		
		#endregion
		
		#region Constructors.
		
		/// <summary>
		/// Creates object from string.
		/// </summary>
		public RentalDatesServerResponse(string response)
		{
			// An empty response is rejected rather than giving an object with both dates null.
			if (string.IsNullOrEmpty(response)) {
				throw new ArgumentException(Resources.Swp.Msg_NullOrEmptyParameter, "response");
			}
			
			// Settings are divided by #.
			string[] responseParams = response.Split('#');

			// Parameters are matched by code prefix, so their order does not matter and unknown
			// ones are ignored. If a code appears twice, the last one wins.
			for (int i = 0; i < responseParams.Length; i ++) {
				if (responseParams[i].StartsWith(RentalStartDateCode)) {
					m_rentalStartDate = RentalStartDateFromString(responseParams[i]);
				}
				if (responseParams[i].StartsWith(RentalEndDateCode)) {
					m_rentalEndDate = RentalEndDateFromString(responseParams[i]);
				}
			}
		}
		
		/// <summary>
		/// Initializes object with specified values.
		/// </summary>
		public RentalDatesServerResponse(DateTime rentalStartDate, DateTime rentalEndDate)
		{
			m_rentalStartDate = rentalStartDate;
			m_rentalEndDate = rentalEndDate;
		}
		
		#endregion
		
		#region Properties.
		
		/// <summary>
		/// Gets rental start date given by the server.
		/// </summary>
		public DateTime? RentalStartDate
		{
			get {
				return m_rentalStartDate;
			}
		}
		
		/// <summary>
		/// Gets rental end date given by the server.
		/// </summary>
		public DateTime? RentalEndDate
		{
			get {
				return m_rentalEndDate;
			}
		}
		
		#endregion
		
		#region Methods.
		
		/// <summary>
		/// Gets response as string.
		/// </summary>
		public override string GetAsString()
		{
			// Only a complete pair is serialized. If either date is missing the result is null,
			// not a partial string, so callers must handle null.
			if (m_rentalStartDate != null && m_rentalEndDate != null) {
				StringBuilder response = new StringBuilder();
				response.Append(RentalStartDateToString(m_rentalStartDate.Value));
				response.Append('#');
				response.Append(RentalEndDateToString(m_rentalEndDate.Value));
				return response.ToString();
			}
			else {
				return null;
			}
		}
		
		#endregion
	}
}
