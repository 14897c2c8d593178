/*
 * Holds the server's answer to a borrow: the borrowed and master license strings, a start and end
 * date, and up to four optional version fields. One constructor parses a '|'-separated string and
 * the other takes the values directly. GetAsString writes all eight fields back in the same order,
 * turning the dates into text with PLSResponse.DateToString.
 */
using System;
using System.Text;
using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
	/// <summary>
	/// Contains all the information about a borrowed license.
	/// </summary>
	public class BorrowLicensePLSResponse : PLSResponse
	{
		#region CTors

		public BorrowLicensePLSResponse(string response)
		{
			if (string.IsNullOrEmpty(response))
			{
				throw new ArgumentNullException("response");
			}

			string[] fields = response.Split('|');
			// At least four parts are required (license, master license, start date, end date);
			// for example "L|M|d1|d2" parses with all four version fields left null.
			if (fields.Length < 4)
			{
				throw new ArgumentException(PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidArgument, "response");
			}

			this.BorrowedLicense = fields[0];
			this.MasterNetworkLicense = fields[1];
			this.StartDate = ParseDate(fields[2]);
			this.EndDate = ParseDate(fields[3]);

			// Each optional field is read only if the string has that many parts, so a six-part
			// string sets both versions but leaves both descriptions null.
			if (fields.Length > 4)
				this.LowestVersion = fields[4];
			if (fields.Length > 5)
				this.HighestVersion = fields[5];
			if (fields.Length > 6)
				this.LowestVersionDescription = fields[6];
			if (fields.Length > 7)
				this.HighestVersionDescription = fields[7];
		}

		/// <summary>
		/// Values are stored as given, with no null or range checks.
		/// </summary>
		public BorrowLicensePLSResponse(string borrowLicense, string  masterNetworkLicense, 
			DateTime startDate, DateTime endDate, string lowestVersion, string highestVersion,
			string lowestVersionDescription, string highestVersionDescription)
		{
			this.BorrowedLicense = borrowLicense;
			this.MasterNetworkLicense = masterNetworkLicense;
			this.StartDate = startDate;
			this.EndDate = endDate;
			this.LowestVersion = lowestVersion;
			this.HighestVersion = highestVersion;
			this.LowestVersionDescription = lowestVersionDescription;
			this.HighestVersionDescription = highestVersionDescription;
		}

		#endregion CTors

		#region Methods

		/// <summary>
		/// All eight fields are always written, so a null optional value becomes an empty segment;
		/// parsing that string back sets the property to an empty string rather than null.
		/// </summary>
		public override string GetAsString()
		{
			StringBuilder result = new StringBuilder();
			result.Append(this.BorrowedLicense);
			result.Append('|');
			result.Append(this.MasterNetworkLicense);
			result.Append('|');
			result.Append(PLSResponse.DateToString(this.StartDate));
			result.Append('|');
			result.Append(PLSResponse.DateToString(this.EndDate));
			result.Append('|');
			result.Append(this.LowestVersion);
			result.Append('|');
			result.Append(this.HighestVersion);
			result.Append('|');
			result.Append(this.LowestVersionDescription);
			result.Append('|');
			result.Append(this.HighestVersionDescription);

			string resultAsString = result.ToString();

			return resultAsString;
		}

		#endregion Methods

		public string BorrowedLicense
		{
			get;
			private set;
		}

		public string MasterNetworkLicense
		{
			get;
			private set;
		}

		public DateTime StartDate
		{
			get;
			private set;
		}

		public DateTime EndDate
		{
			get;
			private set;
		}

		public string LowestVersion
		{
			get;
			private set;
		}

		public string HighestVersion
		{
			get;
			private set;
		}

		public string LowestVersionDescription
		{
			get;
			private set;
		}

		public string HighestVersionDescription
		{
			get;
			private set; 
		}
	}
}
