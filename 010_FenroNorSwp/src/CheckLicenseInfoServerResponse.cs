/*
 * Parses and rebuilds the activation server's licence-info reply. The constructor splits the
 * '#'-separated text into a required expiration date and disabled flag, plus any coded optional
 * fields. GetAsString writes the same properties back using the coding helpers inherited from
 * ServerResponse. Parsing accepts optional fields in any order and ignores unknown codes, but
 * writing emits them in a fixed order, so only text already in that order round-trips unchanged.
 */
using System;
using System.Text;

namespace FenroNor.Swp
{
	/// <summary>
	/// Response to CheckLicenseInfoServerRequest: expiration date#disabled flag (0/1), then the coded optional fields.
	/// </summary>
	public class CheckLicenseInfoServerResponse : ServerResponse
	{
		public CheckLicenseInfoServerResponse(string response)
		{
			if (string.IsNullOrEmpty(response))
				throw new ArgumentException(Resources.Swp.Msg_NullOrEmptyParameter, "response");

			// An empty first field still counts, so "#0" splits into ["", "0"] and passes the
			// two-field check, while "2027-01-31" alone does not.
			string[] fields = response.Split(Separator);
			if (fields.Length < 2)
				throw new ArgumentException(Resources.Swp.Msg_InvalidArgument, "response");

			// An empty date is kept as DateTime.MinValue, which GetAsString treats as absent and
			// writes as an empty field. Any other text must be yyyy-MM-dd or DateFromString
			// throws.
			ExpirationDate = fields[0].Length > 0 ? DateFromString(fields[0]) : DateTime.MinValue;
			// Only "1" means disabled; any other value reads as false and is written back as "0".
			Disabled = fields[1] == "1";
			for (int i = 2; i < fields.Length; i++)
			{
				string f = fields[i];
				if (f.StartsWith(RentalStartDateCode)) RentalStartDate = RentalStartDateFromString(f);
				else if (f.StartsWith(RentalEndDateCode)) RentalEndDate = RentalEndDateFromString(f);
				else if (f.StartsWith(LowestVersionDescriptionCode)) LowestVersionDescription = CodedValue(f, LowestVersionDescriptionCode);
				else if (f.StartsWith(HighestVersionDescriptionCode)) HighestVersionDescription = CodedValue(f, HighestVersionDescriptionCode);
				else if (f.StartsWith(LowestVersionCode)) LowestVersion = CodedValue(f, LowestVersionCode);
				else if (f.StartsWith(HighestVersionCode)) HighestVersion = CodedValue(f, HighestVersionCode);
			}
		}

		public DateTime ExpirationDate { get; private set; }
		public bool Disabled { get; private set; }
		public DateTime? RentalStartDate { get; private set; }
		public DateTime? RentalEndDate { get; private set; }
		public string LowestVersion { get; private set; }
		public string HighestVersion { get; private set; }
		public string LowestVersionDescription { get; private set; }
		public string HighestVersionDescription { get; private set; }

		public override string GetAsString()
		{
			StringBuilder sb = new StringBuilder();
			if (ExpirationDate != DateTime.MinValue)
				sb.Append(DateToString(ExpirationDate));
			sb.Append(Separator).Append(Disabled ? "1" : "0");
			if (RentalStartDate != null)
				sb.Append(Separator).Append(RentalStartDateToString(RentalStartDate.Value));
			if (RentalEndDate != null)
				sb.Append(Separator).Append(RentalEndDateToString(RentalEndDate.Value));
			if (!string.IsNullOrEmpty(LowestVersion))
				sb.Append(Separator).Append(LowestVersionToString(LowestVersion));
			if (!string.IsNullOrEmpty(HighestVersion))
				sb.Append(Separator).Append(HighestVersionToString(HighestVersion));
			if (!string.IsNullOrEmpty(LowestVersionDescription))
				sb.Append(Separator).Append(LowestVersionDescriptionToString(LowestVersionDescription));
			if (!string.IsNullOrEmpty(HighestVersionDescription))
				sb.Append(Separator).Append(HighestVersionDescriptionToString(HighestVersionDescription));
			return sb.ToString();
		}
	}
}
