/*
 * Builds and reads the licence-status reply for network licences: a master licence string, its
 * status as an integer, and an optional list of per-product records. GetAsString joins these with
 * '|', separates products with ';' and fields within a product with ','. Each product carries
 * three counts followed by tagged items for licence subsets, acquired licences and borrowed
 * licences. The string constructor splits the text back apart and tries each tagged item against
 * the subset, acquired and borrowed parsers in turn, while the client version held by the object
 * decides which borrowed-licence layout the writer uses.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace FenroNor.Swp
{
    public class GetProductsLicensesStatusPLSResponse : PLSResponse
    {
        /// <summary>
        /// Each tagged item and each optional subset component begins with one of these prefixes,
        /// which the parsers test with StartsWith and then strip by length before splitting the
        /// rest on '#'.
        /// </summary>
        const string RENTAL_PERIOD_PREFIX = "[RentalPeriod]";
        const string ACQUIRED_LICENSE_PREFIX = "[AcquiredLicense]";
        const string BORROWED_LICENSE_PREFIX = "[BorrowedLicense]";
        const string LOWEST_VERSION_PREFIX = "[LV]";
        const string HIGHEST_VERSION_PREFIX = "[HV]";
        const string LOWEST_VERSION_DESCRIPTION_PREFIX = "[LVD]";
        const string HIGHEST_VERSION_DESCRIPTION_PREFIX = "[HVD]";
        const string SUBSCRIPTION_END_DATE_PREFIX = "[SED]";

        /// <summary>
        /// Passed to BorLic2HalfXStr when writing; V1 selects the six-field borrowed layout, any
        /// other value the eleven-field one.
        /// </summary>
        readonly PLSRequestVersion m_PLSClientVersion;
        string m_MasterNetworkLicese;
        MasterNwLicenseStatus m_MasterNetworkLiceseStatus;
        List<NetworkLicenseProductInfo> m_ProductsLicensesInfo;

        /// <summary>
        /// The list is stored as given, so later changes made by the caller through that list show
        /// up in GetAsString.
        /// </summary>
        public GetProductsLicensesStatusPLSResponse(PLSRequestVersion clientVersion, string masterNetworkLicense,
            MasterNwLicenseStatus status, List<NetworkLicenseProductInfo> productsLicensesInfo)
        {
            m_PLSClientVersion = clientVersion;
            m_MasterNetworkLicese = masterNetworkLicense;
            m_MasterNetworkLiceseStatus = status;
            m_ProductsLicensesInfo = productsLicensesInfo;
        }

        /// <summary>
        /// Reads what GetAsString writes; records of either borrowed-licence layout are read.
        /// </summary>
        public GetProductsLicensesStatusPLSResponse(string response)
        {
            // The text carries no client version, so a parsed reply is treated as coming from the
            // current version and, if written again, uses the borrowed layout chosen for
            // PLSRequestVersion.CurrentVersion.
            m_PLSClientVersion = PLSRequestVersion.CurrentVersion;
            // parts[0] is the master licence, parts[1] its status and parts[2], when present, the
            // product list; fewer than two parts makes the status read throw, and a non-numeric
            // status makes int.Parse throw a FormatException.
            string[] parts = response.Split(Separator);
            m_MasterNetworkLicese = parts[0];
            // The cast accepts any integer, including ones with no named enum member.
            m_MasterNetworkLiceseStatus = (MasterNwLicenseStatus)int.Parse(parts[1]);
            m_ProductsLicensesInfo = new List<NetworkLicenseProductInfo>();
            // GetAsString omits the product segment when there are no products, so both a missing
            // and an empty third part give an empty list.
            if (parts.Length < 3 || parts[2].Length == 0)
                return;

            foreach (string record in parts[2].Split(';'))
            {
                // fields[0] to fields[3] are name, total, borrowed and acquired counts; everything
                // from index 4 on is a tagged item.
                string[] fields = record.Split(',');
                var subsets = new List<LicenseSubset>();
                var acquired = new List<AcquiredLicense>();
                var borrowed = new List<BorrowedLicense>();
                // Each item is tried as a subset first, then as an acquired licence, then as a
                // borrowed licence; an item none of them accepts, such as a borrowed record whose
                // dates fail to parse, is dropped without error.
                for (int i = 4; i < fields.Length; i++)
                {
                    LicenseSubset subset = HalfXStr2LicenseSubset(fields[i]);
                    AcquiredLicense acqLic = subset == null ? HalfXStr2AcqLic(fields[i]) : null;
                    BorrowedLicense borLic = subset == null && acqLic == null ? HalfXStr2BorLic(fields[i]) : null;
                    if (subset != null) subsets.Add(subset);
                    if (acqLic != null) acquired.Add(acqLic);
                    if (borLic != null) borrowed.Add(borLic);
                }

                // Counts are written as total, borrowed, acquired; the constructor takes acquired before borrowed.
                var info = new NetworkLicenseProductInfo(fields[0], int.Parse(fields[1]), int.Parse(fields[3]), int.Parse(fields[2]), subsets, borrowed);
                // The product constructor takes no acquired list, so acquired licences go into the
                // list it already owns; the record App,5,1,2 gives total 5, borrowed 1 and
                // acquired 2 with empty lists.
                info.AcquiredLicenses.AddRange(acquired);
                m_ProductsLicensesInfo.Add(info);
            }
        }

        public string MasterNetworkLicese {
            get { return m_MasterNetworkLicese; }
            private set { m_MasterNetworkLicese = value; }
        }

        public MasterNwLicenseStatus MasterNetworkLiceseStatus {
            get { return m_MasterNetworkLiceseStatus; }
            private set { m_MasterNetworkLiceseStatus = value; }
        }

        public List<NetworkLicenseProductInfo> ProductsLicensesInfo {
            get { return m_ProductsLicensesInfo; }
            private set { m_ProductsLicensesInfo = value; }
        }

        /// <summary>
        /// Master M with status 2 and one product App having 5 total, 1 borrowed and 2 acquired
        /// licences and no items gives M|2|App,5,1,2; with no products it gives just M|2.
        /// </summary>
        public override string GetAsString()
        {
            var sb = new StringBuilder();
            sb.Append(MasterNetworkLicese);
            sb.Append('|');

            sb.Append((int)MasterNetworkLiceseStatus);

            // Null and empty lists both leave out the third segment and its leading '|'.
            if (ProductsLicensesInfo != null && ProductsLicensesInfo.Count > 0)
            {
                sb.Append('|');
                bool isFirst = true;
                // application name,total lienses,borrowed licences, aquired licences(,licence subset)*(,acquired license)*(,borrowed license)*;
                foreach (var plInfo in ProductsLicensesInfo)
                {
                    // Puts ';' only between records, so no record ends with one.
                    if (!isFirst)
                    {
                        sb.Append(";");
                    }
                    else
                    {
                        isFirst = false;
                    }

                    sb.Append(plInfo.ApplicationName);
                    sb.Append(",");
                    sb.Append(plInfo.TotalLicenses.ToString());
                    sb.Append(",");
                    sb.Append(plInfo.BorrowedLicensesCount.ToString());
                    sb.Append(",");
                    sb.Append(plInfo.AcquiredLicensesCount.ToString());

                    // Subsets are written before acquired and borrowed items, but the reader
                    // recognises each item by its prefix, so their order does not matter when
                    // parsing.
                    if (plInfo.Subsets != null && plInfo.Subsets.Count > 0)
                    {
                        foreach (var subset in plInfo.Subsets)
                        {
                            sb.Append(",");
                            sb.Append(LicenseSub2HalfXStr(subset));
                        }
                    }

                    // No null check is needed because NetworkLicenseProductInfo creates its
                    // acquired list itself and never replaces it.
                    foreach (var acqLic in plInfo.AcquiredLicenses)
                    {
                        sb.Append(",");
                        sb.Append(AcqLic2HalfXStr(acqLic));
                    }
                    
                    // The borrowed list is whatever was passed to the product constructor and may
                    // be null.
                    if(plInfo.BorrowedLicenses!=null)
                    {
                        foreach (var borLic in plInfo.BorrowedLicenses)
                        {
                            sb.Append(",");
                            sb.Append(BorLic2HalfXStr(borLic, m_PLSClientVersion));
                        }
                    }
                }
            }

            return sb.ToString();
        }

        #region Lowest and Highest Version XStr transformation methods

        /// <summary>
        /// The four XStr2HalfXStr helpers strip their prefix and return null for null or empty
        /// input; they are only called after the caller has checked StartsWith for the same prefix,
        /// which Remove needs to cut the right characters.
        /// </summary>
        private static string LowestVersionXStr2HalfXStr(string xStr)
        {
            return !string.IsNullOrEmpty(xStr) ? xStr.Remove(0, LOWEST_VERSION_PREFIX.Length) : null;
        }

        private static string HighestVersionXStr2HalfXStr(string xStr)
        {
            return !string.IsNullOrEmpty(xStr) ? xStr.Remove(0, HIGHEST_VERSION_PREFIX.Length) : null;
        }

        private static string LowestVersionDescriptionXStr2HalfXStr(string xStr)
        {
            return !string.IsNullOrEmpty(xStr) ? xStr.Remove(0, LOWEST_VERSION_DESCRIPTION_PREFIX.Length) : null;
        }

        private static string HighestVersionDescriptionXStr2HalfXStr(string xStr)
        {
            return !string.IsNullOrEmpty(xStr) ? xStr.Remove(0, HIGHEST_VERSION_DESCRIPTION_PREFIX.Length) : null;
        }

        /// <summary>
        /// The HalfXStr2XStr helpers prepend the tag; a null value yields just the tag, though
        /// LicenseSub2HalfXStr only calls them for non-empty values.
        /// </summary>
        private static string LowestVersionHalfXStr2XStr(string xStr)
        {
            return string.Format("{0}{1}", LOWEST_VERSION_PREFIX, xStr);
        }

        private static string HighestVersionHalfXStr2XStr(string xStr)
        {
            return string.Format("{0}{1}", HIGHEST_VERSION_PREFIX, xStr);
        }

        private static string LowestVersionDescriptionHalfXStr2XStr(string xStr)
        {
            return string.Format("{0}{1}", LOWEST_VERSION_DESCRIPTION_PREFIX, xStr);
        }

        private static string HighestVersionDescriptionHalfXStr2XStr(string xStr)
        {
            return string.Format("{0}{1}", HIGHEST_VERSION_DESCRIPTION_PREFIX, xStr);
        }

        /// <summary>
        /// The date text comes from the base class's DateToString, and XstrToSubscriptionEndDate
        /// reads it back with ParseDate after removing the [SED] tag.
        /// </summary>
        private static string SubscriptionEndDateToXstr(DateTime date)
        {
            return string.Format("{0}{1}", SUBSCRIPTION_END_DATE_PREFIX, DateToString(date));
        }

        /// <summary>
        /// Exceptions from ParseDate are not caught here, so a malformed [SED] component makes the
        /// whole response constructor throw.
        /// </summary>
        private static DateTime XstrToSubscriptionEndDate(string xStr)
        {
            return ParseDate(xStr.Remove(0, SUBSCRIPTION_END_DATE_PREFIX.Length));
        }
        #endregion

        /// <summary>
        /// Layout is [RentalPeriod]count#start#end followed by optional #-joined tagged components;
        /// missing rental dates become empty fields, so a subset of 3 with no dates, interval or
        /// end date gives [RentalPeriod]3##.
        /// </summary>
        private static string LicenseSub2HalfXStr(LicenseSubset subset)
        {
            string startDate = !subset.RentalStartDate.HasValue ? string.Empty : DateToString(subset.RentalStartDate.Value);
            string endtDate = !subset.RentalEndDate.HasValue ? string.Empty : DateToString(subset.RentalEndDate.Value);
            StringBuilder sb = new StringBuilder();
            sb.Append(string.Format("{0}{1}#{2}#{3}", RENTAL_PERIOD_PREFIX, subset.Count, startDate, endtDate));
            // Each version value is written only when non-empty, so the reader finds them by tag
            // rather than by position.
            if (subset.VersionsInterval != null)
            {
                if (!string.IsNullOrEmpty(subset.VersionsInterval.LowestVersion))
                {
                    sb.Append("#");
                    sb.Append(LowestVersionHalfXStr2XStr(subset.VersionsInterval.LowestVersion));
                }

                if (!string.IsNullOrEmpty(subset.VersionsInterval.HighestVersion))
                {
                    sb.Append("#");
                    sb.Append(HighestVersionHalfXStr2XStr(subset.VersionsInterval.HighestVersion));
                }

                if (!string.IsNullOrEmpty(subset.VersionsInterval.LowestVersionDescription))
                {
                    sb.Append("#");
                    sb.Append(LowestVersionDescriptionHalfXStr2XStr(subset.VersionsInterval.LowestVersionDescription));
                }

                if (!string.IsNullOrEmpty(subset.VersionsInterval.HighestVersionDescription))
                {
                    sb.Append("#");
                    sb.Append(HighestVersionDescriptionHalfXStr2XStr(subset.VersionsInterval.HighestVersionDescription));
                }
            }

            if(subset.SubscriptionEndDate.HasValue)
            {
                sb.Append("#");
                sb.Append(SubscriptionEndDateToXstr(subset.SubscriptionEndDate.Value));
            }

            return sb.ToString();
        }

        /// <summary>
        /// Returns null when the prefix is absent or fewer than three #-components follow it,
        /// letting the caller try the other item kinds.
        /// </summary>
        private static LicenseSubset HalfXStr2LicenseSubset(string xStr)
        {
            if (!xStr.StartsWith(RENTAL_PERIOD_PREFIX))
                return null;
                      
            xStr = xStr.Remove(0, RENTAL_PERIOD_PREFIX.Length);                        
            string[] components = xStr.Split(new char[] { '#' });
            if(components.Length < 3)
                return null;
            
            var subset = new LicenseSubset();
            // Count must be an integer or int.Parse throws, and any exception from ParseDate on a
            // non-empty date also propagates, failing the whole response.
            subset.Count = int.Parse(components[0]);
            
            // Empty date fields mean no rental bound and leave the nullable date unset.
            if (!string.IsNullOrEmpty(components[1]))
            {
                subset.RentalStartDate = ParseDate(components[1]);
            }
            
            if (!string.IsNullOrEmpty(components[2]))
            {
                subset.RentalEndDate = ParseDate(components[2]);
            }

            // A VersionsInterval with all-null values is always attached, even when the text has
            // no version components.
            subset.VersionsInterval = new VersionsInterval(null, null, null, null);

            // Components after the third are matched by tag in any order; an untagged or unknown
            // component is ignored, and a repeated tag keeps the last value.
            for (int i = 3; i < components.Length; i++)
            {
                if (components[i].StartsWith(LOWEST_VERSION_PREFIX))
                {
                    subset.VersionsInterval.LowestVersion = LowestVersionXStr2HalfXStr(components[i]);
                    continue;
                }

                if (components[i].StartsWith(HIGHEST_VERSION_PREFIX))
                {
                    subset.VersionsInterval.HighestVersion = HighestVersionXStr2HalfXStr(components[i]);
                    continue;
                }

                if (components[i].StartsWith(LOWEST_VERSION_DESCRIPTION_PREFIX))
                {
                    subset.VersionsInterval.LowestVersionDescription = LowestVersionDescriptionXStr2HalfXStr(components[i]);
                    continue;
                }

                if (components[i].StartsWith(HIGHEST_VERSION_DESCRIPTION_PREFIX))
                {
                    subset.VersionsInterval.HighestVersionDescription = HighestVersionDescriptionXStr2HalfXStr(components[i]);
                    continue;
                }

                if(components[i].StartsWith(SUBSCRIPTION_END_DATE_PREFIX))
                {
                    subset.SubscriptionEndDate = XstrToSubscriptionEndDate(components[i]);
                    continue;
                }
            }

            return subset;
        }

        /// <summary>
        /// Writes the six fields in constructor order: application, client address, creation time,
        /// licence id, user name, machine name; null values become empty fields.
        /// </summary>
        private static string AcqLic2HalfXStr(AcquiredLicense acqLic)
        {
            return string.Format("{0}{1}#{2}#{3}#{4}#{5}#{6}", ACQUIRED_LICENSE_PREFIX, acqLic.ApplicationName 
                , acqLic.ClientAddress, acqLic.CreationTime, acqLic.LicenseId, acqLic.UserName, acqLic.MachineName);
        }

        /// <summary>
        /// V1 clients get six fields: application, serial, machine, user, start and end dates.
        /// Other clients also get the version and the four interval values, each empty when there
        /// is no interval, making eleven fields after the tag.
        /// </summary>
        private static string BorLic2HalfXStr(BorrowedLicense borLic, PLSRequestVersion clientVersion)
        { 
            if(clientVersion == PLSRequestVersion.V1)
                return String.Format("{0}{1}#{2}#{3}#{4}#{5}#{6}", BORROWED_LICENSE_PREFIX, borLic.ApplicationName
                    , borLic.LicenseSN, borLic.MachineName, borLic.UserName, PLSResponse.DateToString(borLic.StartDate), PLSResponse.DateToString(borLic.EndDate));
            
            
            return String.Format("{0}{1}#{2}#{3}#{4}#{5}#{6}#{7}#{8}#{9}#{10}#{11}", BORROWED_LICENSE_PREFIX
                    , borLic.ApplicationName, borLic.LicenseSN, borLic.MachineName, borLic.UserName, PLSResponse.DateToString(borLic.StartDate)
                    , PLSResponse.DateToString(borLic.EndDate), borLic.Version, borLic.VersionsInterval == null ? null : borLic.VersionsInterval.LowestVersion
                    , borLic.VersionsInterval == null ? null : borLic.VersionsInterval.HighestVersion
                    , borLic.VersionsInterval == null ? null : borLic.VersionsInterval.LowestVersionDescription
                    , borLic.VersionsInterval == null ? null : borLic.VersionsInterval.HighestVersionDescription);            
        }

        /// <summary>
        /// Needs at least four #-fields after the tag; user name and machine name are read from
        /// positions 4 and 5 only when present and stay null otherwise, so shorter records still
        /// parse.
        /// </summary>
        private static AcquiredLicense HalfXStr2AcqLic(String halfXstr)
        { 
            if(!halfXstr.StartsWith(ACQUIRED_LICENSE_PREFIX))
                   return null;

               halfXstr = halfXstr.Remove(0, ACQUIRED_LICENSE_PREFIX.Length);
               string[] split = halfXstr.Split(new char[]{'#'});
               
               if(split.Length < 4)
                   return null;
               
               string machineNameValue = null;
               string userNameValue = null;
               if(split.Length > 4)
               {
                   userNameValue = split[4];
               }
               if(split.Length > 5)
               { 
                   machineNameValue = split[5];
               }

               return new AcquiredLicense(split[0], split[1], split[2], split[3], userNameValue, machineNameValue);
        }

        /// <summary>
        /// Needs at least six fields, which covers the V1 layout; fields 6 to 10 add version and
        /// interval data when present. A start or end date that ParseDate rejects makes this return
        /// null instead of throwing.
        /// </summary>
        private static BorrowedLicense HalfXStr2BorLic(String halfXstr)
        {            
            if(!halfXstr.StartsWith(BORROWED_LICENSE_PREFIX))
                return null;
                            
            halfXstr = halfXstr.Remove(0, BORROWED_LICENSE_PREFIX.Length);
            string [] components = halfXstr.Split(new char[]{'#'});
            
            if(components.Length < 6)
                return null;
            string applicationName = components[0];
            string licenseSN = components[1];
            string machineName = components[2];
            string userName = components[3];

            DateTime startDate;
            try
            {
                startDate = ParseDate(components[4]);
            }
            catch (Exception )
            {
                return null;
            }
            
            DateTime endDate;
            try
            {
                endDate = ParseDate(components[5]);
            }
            catch (Exception )
            {
                return null;
            }            
            
            string version = null;            
            if(components.Length > 6)
            {
                version = components[6];
            }

            // Parsing version interval data if found
            VersionsInterval versionsInterval = null;
            string lowestVersion = null, highestVersion = null, lowestVersionDescription = null, highestVersionDescription = null;
            if(components.Length > 7)
            {
                lowestVersion = components[7];
            }

            if(components.Length > 8)
            {
                highestVersion = components[8];
            }

            if(components.Length > 9)
            {
                lowestVersionDescription = components[9];
            }

            if(components.Length > 10)
            {
                highestVersionDescription = components[10];
            }

            // An interval is built only when a lowest or highest version is non-empty;
            // descriptions alone, or the empty fields written for a missing interval, leave it
            // null.
            if(!string.IsNullOrEmpty(lowestVersion) || !string.IsNullOrEmpty(highestVersion))
            {
                versionsInterval = new VersionsInterval(lowestVersion, highestVersion, lowestVersionDescription, highestVersionDescription);
            }

            return new BorrowedLicense(applicationName, licenseSN, machineName, userName, startDate, endDate, version, versionsInterval);
        }
              
        /// <summary>
        /// Linear search by exact, case-sensitive name that returns the first match or null; a null
        /// list throws.
        /// </summary>
        private static NetworkLicenseProductInfo FindProductLicenseInfo(string productName, List<NetworkLicenseProductInfo> productsInfo)
        {
            foreach (var pInfo in productsInfo)
            {
                if (pInfo.ApplicationName == productName)
                    return pInfo;
            }

            return null;
        }
    }
}
