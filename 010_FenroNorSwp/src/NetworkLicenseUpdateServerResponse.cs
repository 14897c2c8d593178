using System;
using System.Collections.Generic;
using System.Linq;

namespace FenroNor.Swp
{
	/// <summary>
	/// Response to NetworkLicenseCheckServerRequest: the form of NetworkActivationServerResponse plus an optional
	/// field "[BLR]sn,sn,..." naming the borrowed licences the licence server shall drop.
	/// </summary>
	public class NetworkLicenseUpdateServerResponse : NetworkActivationServerResponse
	{
		private const string BorrowedLicensesToResetCode = "[BLR]";

		public NetworkLicenseUpdateServerResponse(string response)
			: base(string.Join("#", (response ?? string.Empty).Split('#').Where(f => !f.StartsWith(BorrowedLicensesToResetCode))))
		{
			BorrowedLicensesToReset = response.Split('#').Where(f => f.StartsWith(BorrowedLicensesToResetCode))
				.SelectMany(f => f.Substring(BorrowedLicensesToResetCode.Length).Split(new[] {','}, StringSplitOptions.RemoveEmptyEntries))
				.ToList();
		}

		public List<string> BorrowedLicensesToReset { get; private set; }

		public override string GetAsString()
		{
			string res = base.GetAsString();
			if (BorrowedLicensesToReset.Count > 0)
				res += "#" + BorrowedLicensesToResetCode + string.Join(",", BorrowedLicensesToReset);
			return res;
		}
	}
}
