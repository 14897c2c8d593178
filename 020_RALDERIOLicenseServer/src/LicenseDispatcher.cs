/*
 * Keeps one ProductLicense per product name in memory and runs client requests and the periodic
 * cleanup through a single lock. LicenseUpdate rebuilds that list from the product rows and
 * borrowed licenses that NetworkLicenseHandler supplies: it groups rows by product name and drops
 * products that are gone. Borrowing goes through NetworkLicenseHandler, which adds the borrowed
 * license and saves it to the license file. Returning a borrowed license also saves and then
 * triggers a full LicenseUpdate. A one-shot timer, rearmed at the end of each run, clears expired
 * client seats and expired borrowed licenses 5 seconds after the previous run finishes.
 */
using System;
using System.Collections.Generic;
using System.Net;
using log4net;
using FenroNor.Swp;
using System.Threading;
using System.Collections.ObjectModel;

namespace RALDERIO.LicenseServer
{
    internal class LicenseDispatcher
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(LicenseDispatcher));
        /// <summary>
        /// Armed one-shot (period -1) by the constructor and rearmed by OnLicenseCheckTimer only
        /// after its work is done, so two checks never run at once.
        /// </summary>
        private readonly Timer _licenseCheckTimer;
        /// <summary>
        /// In milliseconds: the delay before the first check and between the end of one check and
        /// the start of the next.
        /// </summary>
        private const int LicenseCheckTimerInterval = 5000;

        /// <summary>
        /// Holds at most one entry per product name: LicenseUpdate updates a matching entry instead
        /// of adding a second one, and the borrowed-license pass adds only when
        /// FindPlantToolLicense finds nothing.
        /// </summary>
        private readonly List<ProductLicense> _availableLicenses = new List<ProductLicense>();
        private readonly NetworkLicenseHandler _networkLicenseHandler;
        /// <summary>
        /// Guards _availableLicenses and every ProductLicense in it. Monitor locks are reentrant,
        /// so ConfirmLicense calling GetLicense, or ReturnBorrowedLicense calling LicenseUpdate,
        /// while holding this lock does not deadlock.
        /// </summary>
        private readonly object _singleOperationLocker = new object();

        public LicenseDispatcher(NetworkLicenseHandler networkLicenseHandler)
        {
            Log.Debug("[LicenseDispatcher]");
            // This Timer overload starts disabled and passes the Timer itself to the callback as
            // its state.
            _licenseCheckTimer = new Timer(OnLicenseCheckTimer);
            // Fires once after 5 seconds. A period of -1 stops it repeating on its own.
            _licenseCheckTimer.Change(LicenseCheckTimerInterval, -1);
            _networkLicenseHandler = networkLicenseHandler;
        }

        public void Close()
        {
            Log.Debug("[Close]");
            // A due time and period of -1 stop the timer without disposing it.
            _licenseCheckTimer.Change(-1, -1);
        }

        /// <summary>
        /// Brings _availableLicenses in line with licensedProducts. Each product name gets one
        /// ProductLicense holding all its ProductData rows as LicenseSubsets, plus its borrowed
        /// licenses. Names missing from licensedProducts are removed, then products that appear
        /// only in borrowedLicenses are added back with no subsets. licensedProducts must not be
        /// null, but borrowedLicenses may be.
        /// </summary>
        public void LicenseUpdate(ReadOnlyCollection<ProductData> licensedProducts, ReadOnlyCollection<BorrowedLicense> borrowedLicenses)
        {
            Log.Debug("[LicenseUpdate]");
            lock (_singleOperationLocker)
            {
                // Records the names already handled, so several rows for the same product are
                // grouped once instead of being processed again.
                List<string> addedProductNames = new List<string>();

                //update the available application licenses
                foreach (ProductData productData in licensedProducts)
                {
                    string productName = productData.ProductName;
                    if (!addedProductNames.Contains(productName))
                    {
                        addedProductNames.Add(productName);
                        List<LicenseSubset> licenseSubsets = new List<LicenseSubset>();
                        // This inner pass over the whole collection gathers every row with this
                        // name. Example: rows A(5), B(2), A(3) give product A two subsets with
                        // counts 5 and 3, and product B one subset.
                        foreach (ProductData pd in licensedProducts)
                        {
                            if (pd.ProductName == productName)
                            {
                                var info = new LicenseSubset();
                                info.Count = pd.Count;
                                info.RentalStartDate = pd.RentalStartDate;
                                info.RentalEndDate = pd.RentalEndDate;
                                info.VersionsInterval = new VersionsInterval(pd.LowestVersion, pd.HighestVersion, pd.LowestVersionDescription, pd.HighestVersionDescription);
                                info.SubscriptionEndDate = pd.SubscriptionEndDate;
                                licenseSubsets.Add(info);
                            }
                        }

                        bool found = false;
                        foreach (ProductLicense license in _availableLicenses)
                        {
                            if (license.Application == productName)
                            {
                                // Updates the existing entry in place, so the same ProductLicense
                                // object stays in the list.
                                license.UpdateLicenseData(licenseSubsets, GetBorrowedLicensesForProduct(productName, borrowedLicenses));
                                found = true;
                                break;
                            }
                        }
                        if (!found)
                        {
                            _availableLicenses.Add(new ProductLicense(productName, licenseSubsets, GetBorrowedLicensesForProduct(productName, borrowedLicenses)));
                        }
                    }
                }

                //remove obsolete license data
                bool repeat;
                // Removing from a List inside its foreach would break the enumerator. So each pass
                // removes at most one obsolete entry and breaks out, and the do-while restarts
                // until a full pass removes nothing.
                do
                {
                    repeat = false;
                    foreach (ProductLicense license in _availableLicenses)
                    {
                        bool found = false;
                        foreach (string productName in addedProductNames)
                        {
                            if (license.Application == productName)
                            {
                                found = true;
                                break;
                            }
                        }
                        if (!found)
                        {
                            Log.Debug("[LicenseUpdate] - remove product license and all granted licenses for application type: " + license.Application);
                            _availableLicenses.Remove(license);
                            repeat = true;
                            break;
                        }
                    }
                } while (repeat);

                //make sure they will exist in product info even if there are no available licenses for them
                if (borrowedLicenses != null)
                {
                    foreach (BorrowedLicense borrowedLicense in borrowedLicenses)
                    {
                        // A product removed above but still holding borrowed licenses comes back
                        // here with an empty subset list, so it still appears in
                        // GetProductsLicensesInfo. A product with several borrowed licenses is
                        // created once, because later turns of the loop find it.
                        ProductLicense pl = FindPlantToolLicense(borrowedLicense.ApplicationName);
                        if (pl == null)
                        {
                            pl = new ProductLicense(borrowedLicense.ApplicationName, new List<LicenseSubset>(), GetBorrowedLicensesForProduct(borrowedLicense.ApplicationName, borrowedLicenses));
                            _availableLicenses.Add(pl);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// returns product infos for each PlantTools product that has either a masterserial or client seral license assigned
        /// </summary>
        public List<NetworkLicenseProductInfo> GetProductsLicensesInfo()
        {
            // Filled under the lock into a new list, so callers can walk the result without
            // holding the lock. Entries follow the order of _availableLicenses.
            var result = new List<NetworkLicenseProductInfo>();
            lock (_singleOperationLocker)
            {
                foreach (ProductLicense aLicense in _availableLicenses)
                {
                    NetworkLicenseProductInfo p = aLicense.GetInfo();
                    result.Add(p);
                }
            }
            return result;
        }

        internal void ReleaseLicense(IPEndPoint clientEndPoint, string applicationName, string licenseIDAsString)
        {
            Log.Debug("[ReleaseLicense] - " + clientEndPoint.Address.ToString() + ";" + applicationName + ";" + licenseIDAsString);
            lock (_singleOperationLocker)
            {
                // An unknown product is only logged. The caller gets no sign of whether anything
                // was released.
                ProductLicense license = FindPlantToolLicense(applicationName);
                if (license == null)
                {
                    Log.Debug("[ReleaseLicense] - product not licensed");
                    return;
                }
                license.ReleaseLicense(clientEndPoint, licenseIDAsString);
            }
        }

        /// <summary>
        /// First tries to refresh the caller's existing seat. If ProductLicense.ConfirmLicense
        /// rejects it, falls back to GetLicense for a fresh seat and reports success as
        /// NewAvailable, with response set to the new license ID. response stays null for Confirmed
        /// and NotAvailableForProduct, but becomes an empty string when GetLicense runs and fails.
        /// </summary>
        internal LicenseAvailability ConfirmLicense(IPEndPoint clientEndPoint, string applicationName, string license, string version, string userName, string machineName, out string response)
        {
            lock (_singleOperationLocker)
            {
                response = null;
                ProductLicense productLicense = FindPlantToolLicense(applicationName);
                if (productLicense == null)
                {
                    return LicenseAvailability.NotAvailableForProduct;
                }

                if (productLicense.ConfirmLicense(clientEndPoint, license))
                {
                    return LicenseAvailability.Confirmed;
                }

                // Re-enters the lock already held here. GetLicense looks the product up again and
                // also returns NotAvailableForProduct when TotalValidLicenses is 0.
                LicenseAvailability availability = GetLicense(clientEndPoint, applicationName, version, userName, machineName, out response);
                if (availability == LicenseAvailability.Available)
                {
                    Log.Debug("[ConfirmLicense] - new license generated");
                    return LicenseAvailability.NewAvailable;
                }
                Log.Debug("[ConfirmLicense] - cannot generate new license: " + availability.ToString());
                return availability;
            }
        }

        internal LicenseAvailability GetLicense(IPEndPoint clientEndPoint, string applicationName, string version, string userName, string machineName, out string response)
        {
            Log.Debug("[GetLicense] - " + clientEndPoint.Address.ToString() + ";" + applicationName);
            response = string.Empty;
            lock (_singleOperationLocker)
            {
                ProductLicense license = FindPlantToolLicense(applicationName);
                // A missing product and a product with zero valid licenses both give
                // NotAvailableForProduct, so the caller cannot tell them apart.
                if (license == null || license.TotalValidLicenses == 0)
                {
                    Log.Debug("[GetLicense] - product not licensed");
                    return LicenseAvailability.NotAvailableForProduct;
                }

                ClientLicense client;
                // client is read only when the result is Available. Its ToString gives the license
                // ID sent back in response.
                LicenseAvailability result = license.GetLicense(clientEndPoint.Address, clientEndPoint, version, userName, machineName, out client);
                if (result == LicenseAvailability.Available)
                {
                    response = client.ToString();
                }
                return result;
            }
        }
        internal LicenseAvailability BorrowLicense(IPEndPoint clientEndPoint, string applicationName, string machineName, string userName, string version, out BorrowedLicense borrowedLicense)
        {
            Log.Debug("[BorrowLicense] - " + clientEndPoint.Address.ToString() + ";" + applicationName + ";" + userName);
            lock (_singleOperationLocker)
            {
                borrowedLicense = null;
                ProductLicense license = FindPlantToolLicense(applicationName);
                if (license == null)
                {
                    Log.Debug("[BorrowLicense] - product not licensed");
                    return LicenseAvailability.NotAvailableForProduct;
                }
                // Checked before asking ProductLicense, so a product with no non-rental licenses
                // returns ProductHasNoLicensesToBorrow without calling
                // ProductLicense.BorrowLicense.
                if (license.TotalNonRentalLicenses == 0)
                {
                    Log.Debug("[BorrowLicense] - no license to borrow available");
                    return LicenseAvailability.ProductHasNoLicensesToBorrow;
                }

                LicenseAvailability la = license.BorrowLicense(version, machineName, userName, out borrowedLicense);
                if (la == LicenseAvailability.Available)
                {
                    if (borrowedLicense == null)
                    {
                        // Throws instead of passing a null entry on to the handler's borrowed
                        // list.
                        throw (new Exception("Error: borrowed license must not be null."));
                    }
                    // Adds the license to the handler's list and saves the license file at once.
                    // This call does not rebuild _availableLicenses.
                    _networkLicenseHandler.AddBorrowedLicense(borrowedLicense);
                    _networkLicenseHandler.Save();
                }
                return la;
            }
        }

        /// <summary>
        /// Matches the license by licenseSN alone; RemoveBorrowedLicense ignores case. The file is
        /// saved and LicenseUpdate rebuilds the products from the handler's current data even when
        /// no license matched.
        /// </summary>
        internal BorrowedLicenseStatus ReturnBorrowedLicense(IPEndPoint callerEndPoint, string productName, string machineName, string userName, string licenseSN)
        {
            Log.Debug("[ReturnBorrowedLicense] - " + callerEndPoint.Address.ToString() + ";" + productName + ";" + userName);
            lock (_singleOperationLocker)
            {
                bool removed = _networkLicenseHandler.RemoveBorrowedLicense(licenseSN);
                _networkLicenseHandler.Save();
                LicenseUpdate(_networkLicenseHandler.NetworkLicensedProducts, _networkLicenseHandler.BorrowedLicenses);
                return removed ? BorrowedLicenseStatus.Ok : BorrowedLicenseStatus.InvalidSN;
            }
        }


        /// <summary>
        /// A borrowed license stays valid only while its product is still known and ProductLicense
        /// accepts the serial. Otherwise the serial is removed from the handler's list and the
        /// products are rebuilt. With no borrowed list at all the answer is InvalidSN and nothing
        /// changes.
        /// </summary>
        internal BorrowedLicenseStatus ConfirmBorrowedLicense(IPEndPoint callerEndPoint, string productName, string machineName, string userName, string licenseSN)
        {
            lock (_singleOperationLocker)
            {
                if (_networkLicenseHandler.BorrowedLicenses != null)
                {
                    ProductLicense license = FindPlantToolLicense(productName);
                    if (license == null)
                    {
                        _networkLicenseHandler.RemoveBorrowedLicense(licenseSN);
                        LicenseUpdate(_networkLicenseHandler.NetworkLicensedProducts, _networkLicenseHandler.BorrowedLicenses);
                        return BorrowedLicenseStatus.InvalidSN;
                    }
                    if (license.IsValidBorrowLicense(licenseSN))
                    {
                        return BorrowedLicenseStatus.Ok;
                    }
                    _networkLicenseHandler.RemoveBorrowedLicense(licenseSN);
                    LicenseUpdate(_networkLicenseHandler.NetworkLicensedProducts, _networkLicenseHandler.BorrowedLicenses);
                    return BorrowedLicenseStatus.InvalidSN;

                }
                return BorrowedLicenseStatus.InvalidSN;
            }
        }

        #region privates
        /// <summary>
        /// The timer is rearmed only after the lock is released, so the next check starts 5 seconds
        /// after this one ends.
        /// </summary>
        private void OnLicenseCheckTimer(object sender)
        {
            lock (_singleOperationLocker)
            {
                foreach (ProductLicense license in _availableLicenses)
                {
                    license.RemoveExpiredClientLicenses();
                }

                if (_networkLicenseHandler.BorrowedLicenses != null)
                {
                    // The handler drops borrowed licenses past their end date, saves, and raises
                    // LicenseChanged. _availableLicenses is not rebuilt here.
                    _networkLicenseHandler.CheckBorrowedLicensesForExpiration();
                }
            }
            _licenseCheckTimer.Change(LicenseCheckTimerInterval, -1);
        }

        /// <summary>
        /// A linear search by exact, case-sensitive name. Callers must hold _singleOperationLocker.
        /// </summary>
        private ProductLicense FindPlantToolLicense(string applicationName)
        {
            foreach (ProductLicense license in _availableLicenses)
            {
                if (license.Application == applicationName)
                {
                    return license;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns a new list on every call, empty when borrowedLicenses is null, so ProductLicense
        /// gets a list and not null. Names are matched exactly and case-sensitively.
        /// </summary>
        private static List<BorrowedLicense> GetBorrowedLicensesForProduct(string productName, ReadOnlyCollection<BorrowedLicense> borrowedLicenses)
        {
            List<BorrowedLicense> result = new List<BorrowedLicense>();
            if (borrowedLicenses == null)
            {
                return result;
            }
            foreach (BorrowedLicense borrowedLicense in borrowedLicenses)
            {
                if (borrowedLicense.ApplicationName == productName)
                {
                    result.Add(borrowedLicense);
                }
            }
            return result;
        }

        #endregion
    }
}
