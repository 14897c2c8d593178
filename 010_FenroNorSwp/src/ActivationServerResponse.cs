using System;
using System.Text;

namespace FenroNor.Swp
{
	/// <summary>
	/// Response to ActivationServerRequest.
	/// </summary>
	public class ActivationServerResponse : ServerResponse
	{
		#region Members.
		
		/// <summary>
		/// Code that identifies the client to the server.
		/// </summary>
		protected ActivationCode m_activationCode;
		
		/// <summary>
		/// Expiration date for the new swpFile.
		/// </summary>
		protected DateTime? m_expirationDate;
		
		/// <summary>
		/// Rental start date given by the server.
		/// </summary>
		protected DateTime? m_rentalStartDate;
		
		/// <summary>
		/// Rental end date given by the server.
		/// </summary>
		protected DateTime? m_rentalEndDate;
		
		/// <summary>
		/// The lowest dataset version allowed by the server for the
		/// additional software.
		/// </summary>
		protected string m_lowestVersion;
		
		/// <summary>
		/// The highest dataset version allowed by the server for the
		/// additional software.
		/// </summary>
		protected string m_highestVersion;
		
		/// <summary>
		/// Description of the lowest dataset version.
		/// May be empty if m_lowestVersion is empty.
		/// </summary>
		protected string m_lowestVersionDescription;
		
		/// <summary>
		/// Description of the highest dataset version.
		/// May be empty if m_highestVersion is empty.
		/// </summary>
		protected string m_highestVersionDescription;
		
		#endregion
		
		#region Constructors.
		
		/// <summary>
		/// Creates object from the server's string: activation code, then the optional fields.
		/// </summary>
		public ActivationServerResponse(string response)
		{
			if (string.IsNullOrEmpty(response)) {
				throw new ArgumentException(Resources.Swp.Msg_NullOrEmptyParameter, "response");
			}
			string[] fields = response.Split(Separator);
			m_activationCode = new ActivationCode(fields[0]);
			// The expiration date is the one field without a code.
			for (int i = 1; i < fields.Length; i++) {
				string f = fields[i];
				if (f.StartsWith(RentalStartDateCode)) m_rentalStartDate = RentalStartDateFromString(f);
				else if (f.StartsWith(RentalEndDateCode)) m_rentalEndDate = RentalEndDateFromString(f);
				else if (f.StartsWith(LowestVersionDescriptionCode)) m_lowestVersionDescription = CodedValue(f, LowestVersionDescriptionCode);
				else if (f.StartsWith(HighestVersionDescriptionCode)) m_highestVersionDescription = CodedValue(f, HighestVersionDescriptionCode);
				else if (f.StartsWith(LowestVersionCode)) m_lowestVersion = CodedValue(f, LowestVersionCode);
				else if (f.StartsWith(HighestVersionCode)) m_highestVersion = CodedValue(f, HighestVersionCode);
				else if (f.Length > 0) m_expirationDate = DateFromString(f);
			}
		}
		
		#endregion
		
		#region Properties.
		
		/// <summary>
		/// Gets activation code that identifies the client to the server.
		/// </summary>
		public ActivationCode ActivationCode
		{
			get {
				return m_activationCode;
			}
		}
		
		/// <summary>
		/// Gets expiration date for the software given in server request.
		/// May not be empty.
		/// </summary>
		public DateTime ExpirationDate
		{
			get {
				// Yields DateTime.MinValue when no expiration date was set, so callers cannot tell
				// "no date" from a real date through this property.
				return m_expirationDate ?? DateTime.MinValue;
			}
		}
		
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
		
		/// <summary>
		/// The lowest dataset version allowed by the server for the
		/// additional software.
		/// </summary>
		public string LowestVersion
		{
			get {
				return m_lowestVersion;
			}
		}
		
		/// <summary>
		/// The highest dataset version allowed by the server for the
		/// additional software.
		/// </summary>
		public string HighestVersion
		{
			get {
				return m_highestVersion;
			}
		}
		
		/// <summary>
		/// Description of the lowest dataset version.
		/// May be empty if LowestVersion is empty.
		/// </summary>
		public string LowestVersionDescription
		{
			get {
				return m_lowestVersionDescription;
			}
		}
		
		/// <summary>
		/// Description of the highest dataset version.
		/// May be empty if HighestVersion is empty.
		/// </summary>
		public string HighestVersionDescription
		{
			get {
				return m_highestVersionDescription;
			}
		}
		
		#endregion
		
		#region Methods.
		
		/// <summary>
		/// Gets response as string.
		/// </summary>
		public override string GetAsString()
		{
			// Fields are joined with '#' in a fixed order: activation code first, then each
			// optional field only when present. Absent fields leave no empty slot, so a reader
			// must identify fields by their own codes rather than by position.
			StringBuilder response = new StringBuilder();
			// The activation code is appended with no null check, so it must be set before this is
			// called.
			response.Append(m_activationCode.GetAsString());
			if (m_expirationDate != null) {
				response.Append('#');
				response.Append(DateToString(m_expirationDate.Value));
			}
			if (m_rentalStartDate != null) {
				response.Append('#');
				response.Append(RentalStartDateToString(m_rentalStartDate.Value));
			}
			if (m_rentalEndDate != null) {
				response.Append('#');
				response.Append(RentalEndDateToString(m_rentalEndDate.Value));
			}
			// Null and empty versions are both skipped, so an empty version string cannot be sent.
			if (!string.IsNullOrEmpty(m_lowestVersion)) {
				response.Append('#');
				response.Append(LowestVersionToString(m_lowestVersion));
			}
			if (!string.IsNullOrEmpty(m_highestVersion)) {
				response.Append('#');
				response.Append(HighestVersionToString(m_highestVersion));
			}
			// A description is written even when its version is empty; nothing here ties the two
			// together.
			if (!string.IsNullOrEmpty(m_lowestVersionDescription)) {
				response.Append('#');
				response.Append(LowestVersionDescriptionToString(m_lowestVersionDescription));
			}
			if (!string.IsNullOrEmpty(m_highestVersionDescription)) {
				response.Append('#');
				response.Append(HighestVersionDescriptionToString(m_highestVersionDescription));
			}
			return response.ToString();
		}
		
		#endregion
	}
}
