/*
 * Holds the licence picture for one product on a network licence: fixed totals and counts, licence
 * subsets with rental dates and version limits, and lists of acquired and borrowed licences. The
 * counts are given to the constructor separately and are not derived from the lists. Compare
 * decides whether two snapshots match by checking the scalar values, looking up each acquired
 * licence through HasLicense, and walking subsets and borrowed licences in list order.
 * LicenseSubset answers whether today falls in its rental period and whether a version is allowed,
 * and AcquiredLicense is a read-only record of six strings.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace FenroNor.Swp
{
    public class NetworkLicenseProductInfo
    {

        readonly string m_ApplicationName;
        readonly int m_TotalLicenses;
        readonly int m_AcquiredLicensesCount;
        readonly int m_BorrowedLicensesCount;
        readonly List<LicenseSubset> m_Subsets;
        /// <summary>
        /// Created here and never reassigned, so AcquiredLicenses is never null; callers fill it
        /// after construction.
        /// </summary>
        readonly List<AcquiredLicense> m_AcquiredLicenses = new List<AcquiredLicense>();
        /// <summary>
        /// This initial list is replaced by the constructor argument, so BorrowedLicenses is null
        /// when null is passed.
        /// </summary>
        readonly List<BorrowedLicense> m_BorrowedLicenses = new List<BorrowedLicense>();

        public NetworkLicenseProductInfo(string applicationName, int totalLicenses, int acquiredLicensesCount, int borrowedLicensesCount, List<LicenseSubset> subsets, List<BorrowedLicense> borrowedLicenses)
        {
            m_ApplicationName = applicationName;
            m_TotalLicenses = totalLicenses;
            m_AcquiredLicensesCount = acquiredLicensesCount;
            m_BorrowedLicensesCount = borrowedLicensesCount;
            m_Subsets = subsets;
            m_BorrowedLicenses = borrowedLicenses;
        }

        /// <summary>
        /// True only when one stored acquired licence matches all six values exactly with ordinal
        /// string equality; null matches only null.
        /// </summary>
        public bool HasLicense(string applicationName, string clientAddress, string creationTime, string licenseId, string userName, string machineName)
        {
            foreach (AcquiredLicense ac in m_AcquiredLicenses)
            {
                if (
                    ac.ApplicationName == applicationName &&
                    ac.ClientAddress == clientAddress &&
                    ac.CreationTime == creationTime &&
                    ac.LicenseId == licenseId &&
                    ac.UserName == userName &&
                    ac.MachineName == machineName
                    )
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Acquired licences must agree in number, and each of this object's licences must be found
        /// in the other, in any order. Subsets must both be null or both present, with the same
        /// count and equal values position by position. Borrowed licences are compared by position
        /// only when both lists exist; if either is null that check is skipped. A null argument
        /// throws.
        /// </summary>
        public bool Compare(NetworkLicenseProductInfo productLicenseInfo)
        {
            if (productLicenseInfo.ApplicationName != ApplicationName || productLicenseInfo.TotalLicenses != TotalLicenses ||
                productLicenseInfo.BorrowedLicensesCount != BorrowedLicensesCount || productLicenseInfo.AcquiredLicensesCount != AcquiredLicensesCount || productLicenseInfo.AcquiredLicenses.Count != AcquiredLicenses.Count)
                return false;

            foreach (AcquiredLicense al in AcquiredLicenses)
            {
                if (!productLicenseInfo.HasLicense(al.ApplicationName, al.ClientAddress, al.CreationTime, al.LicenseId, al.UserName, al.MachineName))
                    return false;
            }

            if ((productLicenseInfo.Subsets == null && Subsets != null) || (productLicenseInfo.Subsets != null && Subsets == null))
            {
                return false; // Different subsets
            }

            if (productLicenseInfo.Subsets != null && Subsets != null)
            {
                if (productLicenseInfo.Subsets.Count != Subsets.Count)
                {
                    return false; // Different subsets
                }

                for (int i = 0; i < Subsets.Count; i++)
                {
                    LicenseSubset subset = Subsets[i];
                    LicenseSubset subset2 = productLicenseInfo.Subsets[i];

                    if (subset.Count != subset2.Count)
                    {
                        return false;
                    }

                    // Nullable dates compare as equal when both are unset, and as unequal when
                    // only one is set.
                    if (subset.RentalStartDate != subset2.RentalStartDate)
                    {
                        return false;
                    }

                    if (subset.RentalEndDate != subset2.RentalEndDate)
                    {
                        return false;
                    }

                    if (subset.VersionsInterval != subset2.VersionsInterval)
                    {
                        return false;
                    }

                    if(subset.SubscriptionEndDate != subset2.SubscriptionEndDate)
                    {
                        return false;
                    }
                }
            }

            if (productLicenseInfo.BorrowedLicenses != null && m_BorrowedLicenses != null)
            {
                if (productLicenseInfo.BorrowedLicenses.Count != this.m_BorrowedLicenses.Count)
                {
                    return false;
                }
                int i=0;
                for(i=0; i< this.m_BorrowedLicenses.Count; i++)
                {
                    // Borrowed entries are matched on serial, machine, user and both dates; their
                    // application name, version and interval are not compared.
                    if(this.m_BorrowedLicenses[i].LicenseSN != productLicenseInfo.BorrowedLicenses[i].LicenseSN )
                    {
                        return false;
                    }
                    if(this.m_BorrowedLicenses[i].MachineName != productLicenseInfo.BorrowedLicenses[i].MachineName )
                    {
                        return false;
                    }
                    if(this.m_BorrowedLicenses[i].UserName != productLicenseInfo.BorrowedLicenses[i].UserName )
                    {
                        return false;
                    }
                    if(this.m_BorrowedLicenses[i].StartDate != productLicenseInfo.BorrowedLicenses[i].StartDate )
                    {
                        return false;
                    }
                    if(this.m_BorrowedLicenses[i].EndDate != productLicenseInfo.BorrowedLicenses[i].EndDate )
                    {
                        return false;
                    }
                }
            }


            return true;
        }

        #region Public Properties
        public string ApplicationName { get { return m_ApplicationName; } }
        public int TotalLicenses { get { return m_TotalLicenses; } }
        public int AcquiredLicensesCount { get { return m_AcquiredLicensesCount; } }
        public int BorrowedLicensesCount { get { return m_BorrowedLicensesCount; } }

        /// <summary>
        /// Subtracts the acquired and borrowed counts from the total and floors the result at zero;
        /// total 5, acquired 4 and borrowed 2 give -1, reported as 0.
        /// </summary>
        public int UnusedLicenses
        {
            get
            {
                int unusedLicences = TotalLicenses - AcquiredLicensesCount - BorrowedLicensesCount;
                if (unusedLicences < 0)
                    unusedLicences = 0;
                return unusedLicences;
            }
        }

        public List<AcquiredLicense> AcquiredLicenses { get { return m_AcquiredLicenses; } }

        public List<BorrowedLicense> BorrowedLicenses { get { return this.m_BorrowedLicenses; } }
        
        /// <summary>
        /// Can be null when the constructor received null; GetProductsLicensesStatusPLSResponse
        /// checks for that before writing subsets.
        /// </summary>
        public List<LicenseSubset> Subsets { get { return this.m_Subsets;} }
        
        #endregion
    }

    /// <summary>
    /// Mutable subset of a product's licences whose public fields HalfXStr2LicenseSubset sets one
    /// by one while parsing.
    /// </summary>
    public class LicenseSubset
    {
        public int Count;
        public DateTime? RentalStartDate;
        public DateTime? RentalEndDate;
        public VersionsInterval VersionsInterval;
        public DateTime? SubscriptionEndDate;

        /// <summary>
        /// A subset missing either rental date counts as always in period. Otherwise today's date
        /// at midnight is tested inclusively against both stored values, so a period ending today
        /// still passes.
        /// </summary>
        public bool IsWithinRentalPeriod()
        { 
            if(!RentalStartDate.HasValue || !RentalEndDate.HasValue)
                return true;
            
            if(DateTime.Now.Date >= RentalStartDate.Value && DateTime.Now.Date <= RentalEndDate.Value)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// No interval or an empty version means no limit; otherwise the decision is left to
        /// VersionsInterval.IsVersionValid.
        /// </summary>
        public bool IsVersionValid(string version)
        {
            if (VersionsInterval == null) return true;
            if (string.IsNullOrEmpty(version)) return true;

            return VersionsInterval.IsVersionValid(version);
        }
    }

    /// <summary>
    /// Immutable record of one acquired licence; every value, including the creation time, is kept
    /// as text, and HasLicense compares all six.
    /// </summary>
    public class AcquiredLicense
    {
        readonly string m_ApplicationName;
        readonly string m_ClientAddress;
        readonly string m_CreationTime;
        readonly string m_LicenseId;
        readonly string m_UserName;
        readonly string m_MachineName;

        public AcquiredLicense(string applicationName, string clientAddress, string creationTime, string licenseId, string userName, string machineName)
        {
            m_ApplicationName = applicationName;
            m_ClientAddress = clientAddress;
            m_CreationTime = creationTime;
            m_LicenseId = licenseId;
            m_UserName = userName;
            m_MachineName = machineName;
        }

        public string ApplicationName { get { return m_ApplicationName; } }
        public string ClientAddress { get { return m_ClientAddress; } }
        public string CreationTime { get { return m_CreationTime; } }
        public string LicenseId { get { return m_LicenseId; } }
        public string UserName { get { return m_UserName; } }
        public string MachineName { get { return m_MachineName; } }
    }
}
