/*
 * Parses and rebuilds the server's reply to a network activation. The reply is a '#'-separated
 * string whose first field is the activation code and whose every further field is one licensed
 * product. The constructor parses it using the base class's product decoder, and GetAsString
 * writes the same layout back.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Text;
using log4net;

namespace FenroNor.Swp
{
	public class NetworkActivationServerResponse : ServerResponse
	{
		protected ActivationCode m_activationCode;
		protected readonly List<ProductData> m_licensedProducts;

		public NetworkActivationServerResponse(string response)
		{
			// An empty reply is rejected here. A reply without '#' yields an activation code field
			// and no products.
			if (string.IsNullOrEmpty(response))
				throw new ArgumentException(Resources.Swp.Msg_NullOrEmptyParameter, "response");

			// activation code#product,count[,coded fields]#...
			string[] fields = response.Split('#');
			m_activationCode = new ActivationCode(fields[0]);
			m_licensedProducts = new List<ProductData>();
			// Starts at 1 because field 0 is the activation code; for example, "<code>#A,2#B,1"
			// gives two products, A and B.
			for (int i = 1; i < fields.Length; i++)
				m_licensedProducts.Add(ProductDataFromString(fields[i]));
		}

		public ActivationCode ActivationCode
		{
			get { return m_activationCode; }
		}

		public ReadOnlyCollection<ProductData> LicensedProducts
		{
			get { return m_licensedProducts.AsReadOnly(); }
		}

		public override string GetAsString()
		{                                       
			StringBuilder result = new StringBuilder();

			result.Append(m_activationCode.GetAsString());

			// Each product is written as its name and count, followed only by the optional fields
			// that are set, in a fixed order: rental start, rental end, lowest and highest
			// version, their descriptions, then subscription end.
			foreach (ProductData productData in m_licensedProducts)
			{
				result.Append('#');

				result.Append(productData.ProductName);
				result.Append(',');
				result.Append(productData.Count.ToString());

				if(productData.RentalStartDate != null)
				{
					result.Append(',');
					result.Append(RentalStartDateToString((DateTime)productData.RentalStartDate));
				}

				if(productData.RentalEndDate != null)
				{
					result.Append(',');
					result.Append(RentalEndDateToString((DateTime)productData.RentalEndDate));
				}
				
				if(!string.IsNullOrEmpty(productData.LowestVersion))
				{
					result.Append(',');
					result.Append(LowestVersionToString(productData.LowestVersion));
				}
				
				if (!string.IsNullOrEmpty(productData.HighestVersion))
				{
					result.Append(',');
					result.Append(HighestVersionToString(productData.HighestVersion));
				}

				if (!string.IsNullOrEmpty(productData.LowestVersionDescription))
				{
					result.Append(',');
					result.Append(LowestVersionDescriptionToString(productData.LowestVersionDescription));
				}

				if (!string.IsNullOrEmpty(productData.HighestVersionDescription))
				{
					result.Append(',');
					result.Append(HighestVersionDescriptionToString(productData.HighestVersionDescription));
				}

				if(productData.SubscriptionEndDate != null)
				{
					result.Append(',');
					result.Append(SubscriptionEndDateToString((DateTime)productData.SubscriptionEndDate));
				}
			}

			return result.ToString();
		}
	}
}
