/*
 * Carries the product name and license for a license-release call. The two-argument constructor
 * rejects null or empty values with ArgumentNullException, GetAsString writes product-license, and
 * the string constructor splits that text back at the first '-'.
 */
using System;
using System.Text;
using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
	/// <summary>
	/// Invoke a release license request from a license server.
	/// </summary>
	public class ReleaseLicensePLSRequest : PLSRequest
	{
		#region Constants.
		
		const char SERIALIZATION_SEPARATOR = '-';
		
		#endregion

		#region Constructors.
		
		/// <summary>
		/// Initializes object with given values.
		/// </summary>
		/// <param name="productName"></param>
		/// <param name="license"></param>
		public ReleaseLicensePLSRequest(string productName, string license)
		{
			if (string.IsNullOrEmpty(productName)) {
				throw new ArgumentNullException("productName");
			}
			if (string.IsNullOrEmpty(license)) {
				throw new ArgumentNullException("license");
			}
			ProductName = productName;
			License = license;
		}
		
		/// <summary>
		/// Recreates request from string.
		/// </summary>
		/// <param name="request"></param>
		public ReleaseLicensePLSRequest(string request)
		{
			if (string.IsNullOrEmpty(request)) {
				throw new ArgumentNullException("request");
			}
			// For "Tool-XY-9", delimIndex is 4, giving ProductName "Tool" and a License of length
			// 9-4-1=4, "XY-9". A string without '-' makes delimIndex -1, and Substring then throws
			// ArgumentOutOfRangeException.
			int delimIndex = request.IndexOf(SERIALIZATION_SEPARATOR);
			ProductName = request.Substring(0, delimIndex);
			License = request.Substring(delimIndex + 1, request.Length - delimIndex - 1);
		}
		
		#endregion

		#region Properties.

		public override PLSRequestType RequestType
		{
			get { return PLSRequestType.ReleaseLicense;}
		}
		
		public string ProductName { get; private set;}
		
		public string License { get; private set;}
		
		#endregion
		
		#region Methods.

		public override string GetAsString()
		{
			// Mirrors the string constructor: the product name goes before the first '-' and the
			// license after it.
			StringBuilder request = new StringBuilder().Append(ProductName);
			request.Append(SERIALIZATION_SEPARATOR);
			request.Append(License);
			return request.ToString();
		}

		#endregion
	}
}
