/*
 * Carries a request to return a borrowed license, holding product name, license serial number,
 * machine name and user name, and converts it to and from a '#'-separated string. Both
 * constructors reject null or empty values, and the parsing one checks each field in turn.
 * GetAsString writes the four fields in the order the parsing constructor reads them. Unlike the
 * borrow request, machine name comes before user name here.
 */
using System;
using System.Text;
using FenroNor.PlantToolsCommon;
using System.Diagnostics.CodeAnalysis;

namespace FenroNor.Swp
{
	/// <summary>
	/// Contains information to identify the product name.
	/// </summary>
	public class ReturnBorrowedLicensePLSRequest : PLSRequest
	{
		#region Class Consts

		private const char c_valueSeparator = '#';

		#endregion Class Consts

		// # ProductName
		// =============

		#region construction

		/// <param name="productName">The product name</param>
		[SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "licenseSN")]
		public ReturnBorrowedLicensePLSRequest(string productName, string licenseSN, string machineName, string userName)
		{
			if (string.IsNullOrEmpty(productName))
			{
				throw new ArgumentNullException(productName);
			}

			if (string.IsNullOrEmpty(licenseSN))
			{
				throw new ArgumentNullException(licenseSN);
			}
			if (string.IsNullOrEmpty(userName))
			{
				throw new ArgumentNullException(userName);
			}
			if (string.IsNullOrEmpty(machineName))
			{
				throw new ArgumentNullException(machineName);
			}

			// All four values are non-empty here, so GetAsString never writes an empty segment for
			// an instance built this way.
			this.ProductName = productName;
			this.LicenseSN = licenseSN;
			this.MachineName = machineName;
			this.UserName = userName;
		}

		/// <param name="requestAsString">The request in string representation</param>
		///.<exception cref="ArgumentNullException">if <paramref name="requestAsString" /> is null or an empty string</exception>
		///.<exception cref="ArgumentException">if <paramref name="requestAsString" /> is not a valid request</exception>
		public ReturnBorrowedLicensePLSRequest(string requestAsString)
		{
			if (string.IsNullOrEmpty(requestAsString))
			{
				throw new ArgumentNullException("requestAsString");
			}

			string[] fields = requestAsString.Split(c_valueSeparator);
			// Split keeps empty entries, so "P##PC1#alice" has four fields, passes this check and
			// then fails on the empty serial; a fifth or later field is ignored.
			if (fields.Length < 4)
			{
				throw new ArgumentException("Invalid request", requestAsString);
			}

			// product name
			if (string.IsNullOrEmpty(fields[0]))
			{
				throw new ArgumentException("Invalid product name in request string", requestAsString);
			}
			// Fields are read by position: product, serial, machine, user, matching the order
			// GetAsString writes them.
			this.ProductName = fields[0];

			if (string.IsNullOrEmpty(fields[1]))
			{
				throw new ArgumentException("Invalid license SN in request string", requestAsString);
			}
			this.LicenseSN = fields[1];
			
			if (string.IsNullOrEmpty(fields[2]))
			{
				throw new ArgumentException("Invalid machine name in request string", requestAsString);
			}
			this.MachineName = fields[2];

			if (string.IsNullOrEmpty(fields[3]))
			{
				throw new ArgumentException("Invalid user name in request string", requestAsString);
			}
			this.UserName = fields[3];
		}

		#endregion

		// _ RequestType _

		public override PLSRequestType RequestType
		{
			get
			{
				PLSRequestType type = PLSRequestType.ReturnBorrowedLicense;
				return type;
			}
		}

		// _ ProductName _

		public string ProductName
		{
			get;
			private set;
		}

		public string UserName
		{
			get;
			private set;
		}

		public string MachineName
		{
			get; 
			private set;
		}

		public string LicenseSN
		{
			get;private set;
		}

		/// <summary>
		/// Builds, for example, "P#SN1#PC1#alice"; values are appended without escaping, so the
		/// parsing constructor reads back only the first four '#'-separated pieces.
		/// </summary>
		public override string GetAsString()
		{
			StringBuilder sb = new StringBuilder();

			sb.Append(this.ProductName);
			sb.Append(c_valueSeparator);
			sb.Append(this.LicenseSN);
			sb.Append(c_valueSeparator);
			sb.Append(this.MachineName);
			sb.Append(c_valueSeparator);
			sb.Append(this.UserName);
			
			string str = sb.ToString();
			return str;
		}
	}
}
