/*
 * Tracks network license seats for one application, split into subsets that each get a nested
 * handler recording which client IP addresses hold client licenses and which borrowed licenses are
 * placed there. Product-wide counts are sums over the handlers, and a seat is one IP address with
 * at least one client license, so several endpoints on the same IP share a seat. GetLicense and
 * BorrowLicense take the first handler whose subset accepts the version and still has room.
 * UpdateLicenseData rebuilds every handler from fresh subsets, re-places borrowed licenses and
 * re-seats the client licenses already held. ReleaseLicense and RemoveExpiredClientLicenses delete
 * client entries and then drop IP keys left with empty lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using FenroNor.Swp;
using log4net;

namespace RALDERIO.LicenseServer {

	internal class ProductLicense {
		private const int BorrowPeriodInMonths = 6;
		private static readonly ILog Log = LogManager.GetLogger(typeof( ProductLicense ));
		private readonly string _applicationName;
		/// <summary>
		/// One handler per subset, in the order the subsets were supplied; every lookup takes the
		/// first matching handler, so this order decides where seats and borrows land.
		/// </summary>
		private List<LicenseSubsetHandler> _subsetHandlers = new List<LicenseSubsetHandler>();
		/// <summary>
		/// Borrowed licenses that fit no subset during UpdateLicenseData; they are kept but left
		/// out of BorrowedLicensesCount, and IsValidBorrowLicense rejects them.
		/// </summary>
		private List<BorrowedLicense> _orphanBorrowedLicenses = new List<BorrowedLicense>();

		public ProductLicense(string applicationName, List<LicenseSubset> subsets, List<BorrowedLicense> borrowedLicenses) {
			Log.Debug("[ProductLicense] - appName: " + applicationName);
			if( subsets == null ) {
				throw new ArgumentNullException();
			}
			_applicationName = applicationName;
			// No handlers exist yet, so there are no client licenses to carry over and only
			// subsets and borrows are placed.
			UpdateLicenseData(subsets, borrowedLicenses);
		}

		public string Application {
			get { return _applicationName; }
		}

		/// <summary>
		/// List of unique endpoints - number of used licenses
		/// </summary>
		public int AcquiredLicensesCount {
			get {
				// Sums distinct IPs per handler, so an IP holding seats in two handlers is counted
				// twice.
				int count = 0;
				foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
					count += handler.AcquiredLicensesCount;
				}
				return count;
			}
		}

		public int BorrowedLicensesCount {
			get {
				int count = 0;
				foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
					count += handler.BorrowedLicensesCount;
				}
				return count;
			}
		}

		public int TotalValidLicenses {
			get {
				int count = 0;
				// Rental subsets outside their rental dates contribute zero here.
				foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
					count += handler.TotalValidLicenses;
				}
				return count;
			}
		}

		public int TotalNonRentalLicenses {
			get {
				int count = 0;
				foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
					count += handler.TotalNonRentalLicenses;
				}
				return count;
			}
		}

		internal NetworkLicenseProductInfo GetInfo() {
			// AcquiredLicenses gets one entry per client license rather than per IP, so the list
			// can be longer than AcquiredLicensesCount.
			NetworkLicenseProductInfo result = new NetworkLicenseProductInfo( Application, TotalValidLicenses, AcquiredLicensesCount,
				BorrowedLicensesCount, CollectLicenseSubsets(), CollectBorrowedLicenses());
			foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
				foreach( var pair in handler.AcquiringIPs ) {
					if( pair.Value != null ) {
						for( int i = 0; i < pair.Value.Count; i++ ) {
							ClientLicense client = pair.Value[i];
							// Runs a DNS lookup for every client license listed.
							string userDisplayHostname = GenerateUserDisplayHostname(client.ClientEndPoint, client.MachineName);
							AcquiredLicense license = new AcquiredLicense(
								_applicationName,
								userDisplayHostname,
								client.CreationTime.ToString(),
								client.License,
								client.UserName,
								client.MachineName);
							result.AcquiredLicenses.Add(license);
						}
					}
				}
			}
			return result;
		}

		/// <param name="address">IP address of client</param>
		internal LicenseAvailability GetLicense(IPAddress address, IPEndPoint clientEndPoint, string version,
			string userName, string machineName, out ClientLicense clientLicense) {

			clientLicense = null;

			// With a version given, a zero total over in-period subsets that accept it means no
			// subset covers the version at all; an empty or null version skips this check.
			int versionValidLicensesCount = 0;
			if( !string.IsNullOrEmpty(version) ) {
				foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
					if( handler.LicenseSubset.IsWithinRentalPeriod() && handler.LicenseSubset.IsVersionValid(version) ) {
						versionValidLicensesCount += handler.LicenseSubset.Count;
					}
				}
				if( versionValidLicensesCount == 0 ) {
					return LicenseAvailability.ProductVersionNotLicensed;
				}
			}

			// An IP that already holds a seat in a matching handler is accepted there even if the
			// handler is full, because its new license does not add a seat.
			LicenseSubsetHandler availableSubsetHandler = null;
			foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
				if( handler.LicenseSubset.IsWithinRentalPeriod() &&
					handler.LicenseSubset.IsVersionValid(version) ) {
					// endpoints from one ip can only acquire one license pro application
					if( handler.AcquiringIPs.ContainsKey(address) && handler.AcquiringIPs[address] != null && handler.AcquiringIPs[address].Count > 0 ) {
						availableSubsetHandler = handler;
						break;
					}
					// Room check: with Count 5, 2 borrowed and 3 IPs holding seats, 3 < 5 - 2 is
					// false and the next handler is tried.
					if( handler.AcquiredLicensesCount < handler.TotalValidLicenses - handler.BorrowedLicensesCount ) {
						availableSubsetHandler = handler;
						break;
					}
				}
			}

			if( availableSubsetHandler != null ) {
				// The caller must send this id back to ConfirmLicense and ReleaseLicense.
				string licenseId = GenerateClientLicenseGuid();
				clientLicense = new ClientLicense(clientEndPoint, _applicationName, licenseId, version, userName, machineName);
				availableSubsetHandler.AddClientLicense(clientLicense);
				Log.Debug("[GetLicense] - granted license: " + licenseId);
				return LicenseAvailability.Available;
			}

			// Also returned when an empty version skipped the coverage check and then no handler
			// matched.
			return LicenseAvailability.AllUsed;
		}

		internal bool HasLicenseToBorrow() {
			// Uses product-wide totals: with 10 non-rental licenses and 10 placed borrows the
			// result is false even if rental seats are free.
			if( TotalNonRentalLicenses <= 0 ) {
				return false;
			}
			if( TotalNonRentalLicenses - BorrowedLicensesCount <= 0 ) {
				return false;
			}
			// Seats held by client licenses are measured against every valid license, rental ones
			// included.
			return AcquiredLicensesCount < TotalValidLicenses - BorrowedLicensesCount;
		}

		internal void ReleaseLicense(IPEndPoint clientEndPoint, string licenseId) {
			Log.Debug("[ReleaseLicense]: " + licenseId + " " + clientEndPoint.ToString());
			// The break leaves only the list scan, so every other IP and handler is still searched
			// for the same id; an address mismatch is only logged and the license is still
			// removed.
			foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
				foreach( var pair in handler.AcquiringIPs ) {
					if( pair.Value != null ) {
						for( int i = 0; i < pair.Value.Count; i++ ) {
							ClientLicense client = pair.Value[i];
							if( client.License == licenseId ) {
								if( !client.ClientEndPoint.Address.Equals(clientEndPoint.Address) ) {
									Log.Warn("[ReleaseLicense]: - address different " + client.ClientEndPoint.ToString());
								}
								pair.Value.RemoveAt(i);
								break;
							}
						}
					}
				}
			}

			//clean non-used ips
			bool removed;
			// Removing from a Dictionary while enumerating it breaks the enumerator, so each
			// removal ends that scan and the passes repeat until one removes nothing.
			do {
				removed = false;
				foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
					foreach( var pair in handler.AcquiringIPs ) {
						if( pair.Value == null || pair.Value.Count == 0 ) {
							removed = true;
							handler.AcquiringIPs.Remove(pair.Key);
							break; //need to redo the loop
						}
					}
				}
			} while( removed );
		}

		//-----------------------------------------------
		internal void UpdateLicenseData(List<LicenseSubset> subsets, List<BorrowedLicense> borrowedProductLicenses) {
			// Client licenses live only inside the handlers, so they must be collected before the
			// handlers are cleared.
			var existingClientLicenses = CollectClientLicenses();

			// Borrowed licenses held by the old handlers are discarded; only the list passed in is
			// placed again.
			_subsetHandlers.Clear();
			_orphanBorrowedLicenses.Clear();
			if( subsets != null ) {
				foreach( LicenseSubset updatedSubset in subsets ) {
					LicenseSubsetHandler subsetHandler = new LicenseSubsetHandler(updatedSubset);
					_subsetHandlers.Add(subsetHandler);
				}
			}

			if( borrowedProductLicenses != null ) {
				foreach( BorrowedLicense borrowed in borrowedProductLicenses ) {
					bool placedBorrow = false;
					// First pass: place the borrow in a non-rental subset whose valid version
					// interval equals the interval stored with the borrow.
					if (borrowed.VersionsInterval != null && borrowed.VersionsInterval.IsIntervalValid) {
						foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
							if( handler.IsNonRental ) {
								if( handler.LicenseSubset.VersionsInterval != null && handler.LicenseSubset.VersionsInterval.IsIntervalValid ) {
									if( handler.LicenseSubset.VersionsInterval.Equals( borrowed.VersionsInterval ) ) {
										// Client licenses are re-added only after all borrows, so
										// acquired is zero here and this test means Count is
										// greater than the borrows already placed.
										if( handler.AcquiredLicensesCount < handler.TotalValidLicenses - handler.BorrowedLicensesCount ) {
											handler.AddBorrowedLicense(borrowed);
											placedBorrow = true;
											break;
										}
									}
								}
							}
						}
					}

					// Second pass: any non-rental subset that accepts the borrowed version and
					// still has room.
					if (!placedBorrow) {
						foreach (LicenseSubsetHandler handler in _subsetHandlers) {
							if (handler.IsNonRental && handler.LicenseSubset.IsVersionValid(borrowed.Version)) {
								if (handler.AcquiredLicensesCount < handler.TotalValidLicenses - handler.BorrowedLicensesCount) {
									handler.AddBorrowedLicense(borrowed);
									placedBorrow = true;
									break;
								}
							}
						}
					}

					if (!placedBorrow) {
						//NOTE: all borrowed licenses have to be preserved
						// Orphan borrowed licenses are those that cannot be placed in any subset,
						// e.g. due to an insufficient number of licenses.
						_orphanBorrowedLicenses.Add(borrowed);
					}
				}
			}

			// Add valid client licenses
			if( existingClientLicenses != null && existingClientLicenses.Count > 0 ) {
				// Re-seated with the same rules as GetLicense, in collection order; a client
				// license that fits no handler is dropped.
				foreach( ClientLicense client in existingClientLicenses ) {
					LicenseSubsetHandler availableSubsetHandler = null;
					foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
						if( handler.LicenseSubset.IsWithinRentalPeriod() && handler.LicenseSubset.IsVersionValid(client.Version) ) {
							IPAddress address = client.ClientEndPoint.Address;
							// endpoints from one ip can only acquire one license pro application
							if( handler.AcquiringIPs.ContainsKey(address) && handler.AcquiringIPs[address] != null && handler.AcquiringIPs[address].Count > 0 ) {
								availableSubsetHandler = handler;
								break;
							}
							if( handler.AcquiredLicensesCount < handler.TotalValidLicenses - handler.BorrowedLicensesCount ) {
								availableSubsetHandler = handler;
								break;
							}
						}
					}
					if( availableSubsetHandler != null ) {
						availableSubsetHandler.AddClientLicense(client);
					}
				}
			}
		}

		internal LicenseAvailability BorrowLicense(string version, string machineName, string userName, out BorrowedLicense borrowedLicense) {
			borrowedLicense = null;

			int versionValidLicensesCount = 0;
			// Same coverage check as GetLicense, but only non-rental subsets can lend.
			if( !string.IsNullOrEmpty(version) ) {
				foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
					if( handler.IsNonRental && handler.LicenseSubset.IsVersionValid(version) ) {
						versionValidLicensesCount += handler.LicenseSubset.Count;
					}
				}
				if( versionValidLicensesCount == 0 ) {
					return LicenseAvailability.ProductVersionNotLicensed;
				}
			}

			LicenseSubsetHandler availableSubsetHandler = null;
			foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
				if( handler.IsNonRental &&
					handler.LicenseSubset.IsVersionValid(version) &&
					handler.AcquiredLicensesCount < handler.TotalValidLicenses - handler.BorrowedLicensesCount ) {
						availableSubsetHandler = handler;
						break;
				}
			}

			if( availableSubsetHandler != null ) {
				string license = GenerateBorrowedLicenseSN();
				// AddMonths clamps to the month's last day, so a borrow made on 31 August ends on
				// the last day of the following February.
				DateTime validFrom = DateTime.Now.Date;
				DateTime validTo = DateTime.Now.Date.AddMonths(BorrowPeriodInMonths);
				// The subset's version interval is stored with the borrow so UpdateLicenseData's
				// first pass can place it back in a subset with the same interval.
				borrowedLicense = new BorrowedLicense(_applicationName, license, machineName, userName,
					validFrom, validTo, version, availableSubsetHandler.LicenseSubset.VersionsInterval);
				availableSubsetHandler.AddBorrowedLicense(borrowedLicense);
				Log.Debug("[BorrowLicense] - granted license: " + license);
				return LicenseAvailability.Available;
			}

			return LicenseAvailability.AllUsed;
		}

		internal bool IsValidBorrowLicense(string licenseSN) {
			// Orphans are checked first, so a serial number found among both orphans and placed
			// borrows is reported invalid; matching ignores case.
			foreach( var license in _orphanBorrowedLicenses ) {
				if( license.LicenseSN.Equals(licenseSN, StringComparison.OrdinalIgnoreCase) ) {
					return false; // orphan borrowed licenses are not valid
				}
			}

			foreach( var handler in _subsetHandlers ) {
				foreach( var borrowedLicense in handler.BorrowedLicenses ) {
					if( borrowedLicense.LicenseSN.Equals(licenseSN, StringComparison.OrdinalIgnoreCase) ) {
						return true;
					} 
				}
			}
			return false;
		}

		internal bool ConfirmLicense(IPEndPoint clientEndPoint, string licenseId) {
			// Confirms the first client license with this id; an address mismatch is only logged,
			// and false means no handler holds the id.
			foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
				foreach( var pair in handler.AcquiringIPs ) {
					if( pair.Value != null ) {
						for( int i = 0; i < pair.Value.Count; i++ ) {
							ClientLicense client = pair.Value[i];
							if( client.License == licenseId ) {
								if( !client.ClientEndPoint.Address.Equals(clientEndPoint.Address) ) {
									Log.Warn("[ConfirmLicense]: - client address different: " + client.ClientEndPoint.ToString());
								}
								client.ConfirmLicense();
								return true;
							}
						}
					}
				}
			}
			return false;
		}

		internal void RemoveExpiredClientLicenses() {
			foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
				foreach( var pair in handler.AcquiringIPs ) {
					if( pair.Value != null ) {
						for( int i = 0; i < pair.Value.Count; i++ ) {
							ClientLicense client = pair.Value[i];
							if( client.Expired ) {
								Log.Debug("[RemoveExpiredClientLicenses] - license expired: " + client.ApplicationName + ";" + client.License.ToString());
								// Stepping i back after RemoveAt keeps the element that shifted
								// into slot i from being skipped.
								pair.Value.RemoveAt(i);
								i--;
							}
						}
					}
				}
			}

			//clean non-used ips
			foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
				// Same restart-after-removal pass as in ReleaseLicense, run one handler at a time.
				bool removed;
				do {
					removed = false;
					foreach( var pair in handler.AcquiringIPs ) {
						if( pair.Value == null || pair.Value.Count == 0 ) {
							removed = true;
							handler.AcquiringIPs.Remove(pair.Key);
							break; //need to redo the loop
						}
					}
				} while( removed );
			}
		}

		private static string GenerateClientLicenseGuid() {
			return Guid.NewGuid().ToString();
		}

		private static string GenerateUserDisplayHostname(IPEndPoint endPoint, string machineName) {
			string displayName = null;
			try {
				// A reverse lookup whose host name differs from the client-reported machine name
				// is shown as host(address); the comparison is case-sensitive, so a name differing
				// only in case also gets this form, while a matching name, an empty name or any
				// lookup failure yields just the address.
				IPHostEntry entry = Dns.GetHostEntry(endPoint.Address.ToString());
				if (!string.IsNullOrEmpty(entry.HostName) && entry.HostName != machineName)
				{
					displayName = entry.HostName + "(" + endPoint.Address + ")";
				}
			} catch (Exception ex) {
				Log.Error("[GenerateUserDisplayHostname] - caught away exception", ex);
			}
			if (string.IsNullOrEmpty(displayName)) {
				displayName = endPoint.Address.ToString();
			}
			return displayName;
		}

		private static string GenerateBorrowedLicenseSN() {
			// Borrowed serial numbers are upper-case GUIDs, unlike client license ids.
			return Guid.NewGuid().ToString().ToUpper();
		}

		private List<LicenseSubset> CollectLicenseSubsets() {
			List<LicenseSubset> result = new List<LicenseSubset>();
			foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
				result.Add(handler.LicenseSubset);
			}
			return result;
		}

		private List<BorrowedLicense> CollectBorrowedLicenses() {
			List<BorrowedLicense> result = new List<BorrowedLicense>();
			foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
				foreach( var license in handler.BorrowedLicenses ) {
					result.Add(license);
				}
			}
			return result;
		}

		private List<ClientLicense> CollectClientLicenses() {
			List<ClientLicense> result = new List<ClientLicense>();
			foreach( LicenseSubsetHandler handler in _subsetHandlers ) {
				result.AddRange(handler.ClientLicenses);
			}
			return result;
		}

		/// <summary>
		/// Holds one subset's state: the seats held per IP address and the borrowed licenses placed
		/// in that subset.
		/// </summary>
		private class LicenseSubsetHandler {
			private readonly LicenseSubset _licenseSubset;
			/// <summary>
			/// Keyed by client IP; each list holds that IP's client licenses, and a key with a null
			/// or empty list is not a seat.
			/// </summary>
			private Dictionary<IPAddress, List<ClientLicense>> _acquiringIPs = new Dictionary<IPAddress, List<ClientLicense>>();
			private List<BorrowedLicense> _borrowedLicenses = new List<BorrowedLicense>();

			public LicenseSubsetHandler(LicenseSubset subset) {
				_licenseSubset = subset;
			}

			/// <summary>
			/// List of unique endpoints - number of used licenses
			/// </summary>
			public int AcquiredLicensesCount {
				get {
					int result = 0;
					foreach( var pair in _acquiringIPs ) {
						if (pair.Value != null && pair.Value.Count > 0) {
							result++;
						}
					}
					return result;
				}
			}

			/// <summary>
			/// Count of valid licenses of the subset
			/// </summary>
			public int TotalValidLicenses {
				get {
					// Only a subset with both rental dates is date-limited, with inclusive bounds
					// compared against today's date; if either date is missing the full Count is
					// valid.
					if( _licenseSubset.RentalStartDate.HasValue && _licenseSubset.RentalEndDate.HasValue ) {
						var now = DateTime.Now.Date;
						if( now <= _licenseSubset.RentalEndDate.Value && now >= _licenseSubset.RentalStartDate.Value ) {
							return _licenseSubset.Count;
						}
					} else {
						return _licenseSubset.Count;
					}
					return 0;
				}
			}

			public int TotalNonRentalLicenses {
				get {
					// Non-rental depends on the start date alone, so a subset with only an end
					// date counts as non-rental.
					if( !_licenseSubset.RentalStartDate.HasValue ) {
						return _licenseSubset.Count;
					}
					return 0;
				}
			}

			public LicenseSubset LicenseSubset {
				get { return _licenseSubset; }
			}

			public Dictionary<IPAddress, List<ClientLicense>> AcquiringIPs {
				get { return _acquiringIPs; }
			}

			public int BorrowedLicensesCount {
				get {
					if( _borrowedLicenses != null ) {
						return _borrowedLicenses.Count;
					}
					return 0;
				}
			}

			public bool IsNonRental {
				get {
					return !_licenseSubset.RentalStartDate.HasValue;
				}
			}

			public List<BorrowedLicense> BorrowedLicenses {
				get { return _borrowedLicenses; }
			}

			public List<ClientLicense> ClientLicenses {
				get {
					List<ClientLicense> result = new List<ClientLicense>();
					foreach( KeyValuePair<IPAddress, List<ClientLicense>> pair in _acquiringIPs ) {
						result.AddRange(pair.Value);
					}
					return result;
				}
			}

			public void AddClientLicense(ClientLicense usedLicense) {
				// Creates the IP's list on first use, or replaces a null list, before adding.
				if( !_acquiringIPs.ContainsKey(usedLicense.ClientEndPoint.Address) ) {
					_acquiringIPs.Add(usedLicense.ClientEndPoint.Address, new List<ClientLicense>());
				}
				if( _acquiringIPs[usedLicense.ClientEndPoint.Address] == null ) {
					_acquiringIPs[usedLicense.ClientEndPoint.Address] = new List<ClientLicense>();
				}
				_acquiringIPs[usedLicense.ClientEndPoint.Address].Add(usedLicense);
			}

			public void AddBorrowedLicense(BorrowedLicense borrowedLicense) {
				_borrowedLicenses.Add(borrowedLicense);
			}
		}
	}
}
