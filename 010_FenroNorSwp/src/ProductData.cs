using System;

namespace FenroNor.Swp
{
    public class ProductData
    {
        /// <summary>
        /// Gets or sets the product's name.
        /// </summary>
        public string ProductName { get; set; }

        /// <summary>
        /// Gets or sets the allowed product count.
        /// </summary>
        public int Count { get; set; }

        /// <summary>
        /// Gets or sets the product's rental start date.
        /// </summary>
        public DateTime? RentalStartDate { get; set; }

        /// <summary>
        /// Gets or sets the product's rental end date.
        /// </summary>
        public DateTime? RentalEndDate { get; set; }

        /// <summary>
        /// Gets or sets the product's lowest allowed version.
        /// </summary>
        public string LowestVersion { get; set; }

        /// <summary>
        /// Gets or sets the product's highest allowed version.
        /// </summary>
        public string HighestVersion { get; set; }

        /// <summary>
        /// Gets or sets the description of the product's lowest allowed version.
        /// </summary>
        public string LowestVersionDescription { get; set; }

        /// <summary>
        /// Gets or sets the description of the product's highest allowed version.
        /// </summary>
        public string HighestVersionDescription { get; set; }

        /// <summary>
        /// Gets or sets the product's subscription end date.
        /// </summary>
        public DateTime? SubscriptionEndDate { get; set; }

        public ProductData(string productName, int count, DateTime? rentalStartDate, DateTime? rentalEndDate,
                            string lowestVersion, string highestVersion, string lowestVersionDescription,
                            string highestVersionDescription, DateTime? subscriptionEndDate)
        {
            ProductName = productName;
            Count = count;
            RentalStartDate = rentalStartDate;
            RentalEndDate = rentalEndDate;
            LowestVersion = lowestVersion;
            HighestVersion = highestVersion;
            LowestVersionDescription = lowestVersionDescription;
            HighestVersionDescription = highestVersionDescription;
            SubscriptionEndDate = subscriptionEndDate;
        }

        public ProductData()
        {
        }
    }
}
