/*
 * Keeps a master network license in a local file and moves it between states by talking to the
 * license server over HTTP. The constructor loads or creates the MasterNetworkLicenseData, which
 * every other member reads and changes in place. Activate, ImportAndActivate and LicenseCheck each
 * send a request built from a RequestCode and map the HTTP status either to new license data or to
 * an SwpException. Export encrypts the data to a file and marks the local copy Swapped.
 * ImportAndActivate, Export and LicenseCheck first consult the static status tables, and only
 * LicenseCheck leaves saving to the caller through SaveLicenseToFile.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Net;
using System.Text;
using FenroNor.PlantToolsCommon;
using FenroNor.Swp.Resources;
using log4net;

namespace FenroNor.Swp
{
	/// <summary>
	/// This class allows to communicate with server for master node locked license key using PTS. 
	/// </summary>
	public class MasterNetworkLicensePTSCommunicator
	{
		#region Private fields
		private static readonly ILog Logger = LogManager.GetLogger(typeof (MasterNetworkLicensePTSCommunicator));
		/// <summary>
		/// Path the license data is loaded from and written back to on every save.
		/// </summary>
		private readonly string m_licenseFile;
		/// <summary>
		/// Single instance created once in the constructor; operations mutate it in place, except
		/// Export, which replaces its Products list.
		/// </summary>
		private readonly MasterNetworkLicenseData m_licenseData;
		private readonly string m_licenseServerUrl;
		/// <summary>
		/// Not readonly: the ConnectionSettings setter can replace it, and each request reads the
		/// current value when it is prepared.
		/// </summary>
		private ConnectionSettings m_connectionSettings;

		#endregion Private fields

		#region Constructors

		/// <param name="serverUrl">License server URL</param>
		public MasterNetworkLicensePTSCommunicator(string serverUrl, string fileName, ConnectionSettings connectionSettings)
		{
			m_licenseServerUrl = serverUrl;
			m_connectionSettings = connectionSettings;
			m_licenseFile = fileName;

			// If the file is missing, or LoadFromFile returns null, a default license is created
			// and written at once so the file exists from then on. An exception from LoadFromFile
			// escapes the constructor.
			if (File.Exists(fileName))
			{
				m_licenseData = MasterNetworkLicenseData.LoadFromFile(fileName);
			}

			if (m_licenseData == null)
			{
				m_licenseData = new MasterNetworkLicenseData();
				m_licenseData.SaveToFile(m_licenseFile);
			}
		}
		#endregion Constructors

		#region Public methods
		public string SerialNumber
		{
			get { return m_licenseData.SerialNumber; }
		}

		public MasterNwLicenseStatus Status
		{
			get { return m_licenseData.Status; }
		}

		public ReadOnlyCollection<ProductData> LicensedProducts
		{
			// Read-only wrapper over the live list, so later clear-and-refill updates show through
			// it. A wrapper taken before Export keeps showing the old list, because Export
			// replaces the list object.
			get { return m_licenseData.Products.AsReadOnly(); }
		}

		public ConnectionSettings ConnectionSettings
		{
			get { return m_connectionSettings; }
			set { m_connectionSettings = value; }
		}

		public MasterNetworkLicenseData LicenseData
		{
			// Returns the live object, not a copy; changes made through it reach the file on the
			// next save.
			get { return m_licenseData; }
		}

		public void ImportAndActivate(string importPath)
		{
			MasterNetworkLicenseData packagedData;

			// Checked before the try blocks, so a refused status surfaces as a plain Exception
			// rather than an SwpException. Activated is the only status that blocks import.
			if (!IsImportAllowedForStatus(m_licenseData.Status))
			{
				throw new Exception("Import not allowed in current state: " + m_licenseData.Status);
			}

			try
			{
				// The package is license data as written by Export, decrypted with the same shared
				// key pair. Any failure is logged and rethrown unwrapped.
				packagedData = (MasterNetworkLicenseData)CryptoHelper.SymDecrypt(importPath, typeof(MasterNetworkLicenseData),
					SymmetricKeys.ExportImportSymKey, SymmetricKeys.ExportImportSymIV);
			}
			catch (Exception e)
			{
				Logger.Error("[ImportAndActivate] - exception when importing", e);
				throw;
			}

			// This format check also runs outside the wrapping try, so a bad serial comes out as a
			// plain Exception.
			if (!LicensePattern.IsValidSerialNumberFormat(packagedData.SerialNumber))
			{
				throw new Exception(Resources.Swp.Msg_InvalidSerialNumber);
			}

			try
			{
				// The new request code is built from the packaged serial, so its hardware ID is
				// generated on this machine. The old request and activation codes are taken from
				// the package unchanged.
				var productInfo = new RequestCode(packagedData.SerialNumber, "RALDERIOLicenseManager", "0.0.0.0");
				var requestCode = new RequestCode(packagedData.RequestCode);
				var activationCode = new ActivationCode(packagedData.ActivationCode);

				var serverRequest = new NetworkSwappedActivationServerRequest(productInfo, requestCode, activationCode);

				HttpWebRequest request = HttpRequestHelper.PrepareHttpRequest(m_licenseServerUrl, serverRequest, m_connectionSettings,
					new Dictionary<string, string>
					{
						{"RentalDates", "1"},
                        {"RequestVersion", "1"}
					});

				using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
				{
					Logger.Info("[ImportAndActivate] - activation status code: " + (int) response.StatusCode);
					// Only 2xx codes reach this switch, because HttpWebRequest.GetResponse throws
					// WebException for error statuses. Only 200 updates the license; 210/213 and
					// 214/215 map to fixed messages, and any other code reports its status and
					// description.
					switch ((int)response.StatusCode)
					{
						case 200:
							string responseContent;
							using (var sr = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
							{
								responseContent = sr.ReadToEnd();
							}
							response.Close();

							SwappedNetworkActivationServerResponse serverResponse;

							try
							{
								serverResponse = new SwappedNetworkActivationServerResponse(responseContent);
							}
							catch (Exception e)
							{
								Logger.Warn("[ImportAndActivate] - exception when creating server response", e);
								throw new SwpException(Resources.Swp.Msg_FailedToImportLicense, e);
							}
                            
							// Fields are overwritten before saving. If SaveToFile throws, memory
							// already shows Activated, and the outer catch wraps the error as an
							// import failure.
							m_licenseData.ActivationCode = serverResponse.ActivationCode.GetAsString();
							m_licenseData.RequestCode = serverRequest.RequestCode.GetAsString();
							m_licenseData.SerialNumber = serverRequest.RequestCode.SerialNumber;
							m_licenseData.Status = MasterNwLicenseStatus.Activated;

							// The product list is cleared and refilled rather than merged, so it
							// matches the reply exactly; a reply with no products leaves the list
							// empty.
							m_licenseData.Products.Clear();
                            
							foreach (ProductData productData in serverResponse.LicensedProducts)
							{
								m_licenseData.Products.Add(productData);
							}

							m_licenseData.SaveToFile(m_licenseFile);
							break;                            
						case 210:
						case 213:
							throw new SwpException(Resources.Swp.Msg_InvalidSerialNumber);
						case 214:
						case 215:
							throw new SwpException(Resources.Swp.Msg_LicenseActivatedForAnotherHwd);
						default:
							// An undefined code such as 216 with description "X" becomes "216:X";
							// with an empty description only "216" is used.
							var message = string.IsNullOrEmpty(response.StatusDescription) ? response.StatusCode.ToString() : string.Format("{0}:{1}", response.StatusCode, response.StatusDescription);
							throw new SwpException(message);
					}
				}
			}
			catch(WebException e)
			{
				Logger.Warn("[ImportAndActivate] - web exception", e);

				// A refused connection gives the server-unavailable message and a proxy 407 gets
				// its own message. Every other web error is reported as a failed import.
				if (e.Status == WebExceptionStatus.ConnectFailure)
				{
					throw new SwpException(Resources.Swp.Msg_ServerNotAvailable, e);
				}

				if(e.Response != null)
				{
					var resp = e.Response as HttpWebResponse;

					if(resp != null)
					{
						if(resp.StatusCode == HttpStatusCode.ProxyAuthenticationRequired)
						{
							throw new SwpException(Resources.Swp.Msg_ProxyAuthenticationRequired, e);
						}
					}	
				}
				
				throw new SwpException(Resources.Swp.Msg_FailedToImportLicense, e);
			}
			catch (SwpException e)
			{
				// SwpExceptions thrown inside the try, including the status mappings, pass through
				// after logging without being rewrapped. Those thrown from the WebException
				// handler are not caught by this sibling clause.
				Logger.Error("[ImportAndActivate] - swp exception", e);
				throw;                
			}
			catch (Exception e)
			{
				Logger.Error("[ImportAndActivate] - exception", e);
				throw new SwpException(Resources.Swp.Msg_FailedToImportLicense, e);
			}
		}

		public void Export(string exportFile)
		{
			// Only Activated allows export. This check and the borrowed-license check both throw
			// plain Exceptions outside the try.
			if (!IsExportAllowedForStatus(m_licenseData.Status))
			{
				throw new Exception("Export not allowed in current state");
			}

			// Null and empty BorrowedLicenses both allow export; any borrowed entry blocks it.
			if (m_licenseData.BorrowedLicenses != null && m_licenseData.BorrowedLicenses.Count > 0)
			{
				throw new Exception(Resources.Swp.Msg_ExportWithBorrowedLicensesNotAllowed);
			}

			try
			{
				// The full license, still marked Activated and holding its products, is encrypted
				// first. The local status becomes Swapped only after that succeeds, so a failed
				// encryption leaves the local license as it was.
				CryptoHelper.SymEncrypt(exportFile, m_licenseData, SymmetricKeys.ExportImportSymKey,
					SymmetricKeys.ExportImportSymIV);

				m_licenseData.Status = MasterNwLicenseStatus.Swapped;
				m_licenseData.Products = new List<ProductData>();

				m_licenseData.SaveToFile(m_licenseFile);
			}
			catch (Exception e)
			{
				Logger.Error("[Export] - exception", e);				
				throw new SwpException(Resources.Swp.Msg_FailedToExportLicense, e);
			}
		}

		public void Activate(string serialNumber)
		{
			// No status-table gate applies here; the only state rule is the swapped-serial check
			// below.
			if (!LicensePattern.IsValidSerialNumberFormat(serialNumber))
			{
				throw new SwpException(Resources.Swp.Msg_InvalidSerialNumber);
			}

			// A serial exported from this file cannot be activated again directly. With status
			// Swapped and serial S, Activate(S) is rejected, while another serial is accepted; any
			// other status accepts S.
			if (m_licenseData.Status == MasterNwLicenseStatus.Swapped &&
				m_licenseData.SerialNumber == serialNumber)
			{
				throw new SwpException(Resources.Swp.Msg_SNAlreadyExported);
			}

			try
			{
				// Builds a fresh request code carrying this machine's hardware ID, with the same
				// product name and version strings that ImportAndActivate uses.
				var request = new RequestCode(serialNumber, "RALDERIOLicenseManager", "0.0.0.0");

				var serverRequest = new NetworkActivationServerRequest(request);

				HttpWebRequest httpRequest = HttpRequestHelper.PrepareHttpRequest(m_licenseServerUrl, serverRequest, m_connectionSettings,
					new Dictionary<string, string>
					{
						{"RentalDates", "1"},
                        {"RequestVersion", "1"}
					});

				using (HttpWebResponse response = (HttpWebResponse) httpRequest.GetResponse())
				{
					Logger.Info("[Activate] - activation status code: " + (int) response.StatusCode);
					
					switch((int) response.StatusCode)
					{
						case 200:
							string responseContent;

							using (var sr = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
							{
								responseContent = sr.ReadToEnd();
							}
							response.Close();
                            
							NetworkActivationServerResponse serverResponse;

							try
							{
								serverResponse = new NetworkActivationServerResponse(responseContent);
							}
							catch (Exception e)
							{
								Logger.Error("[Activate] - invalid server response", e);
								throw new SwpException(Resources.Swp.Msg_ActivationProblem, e);
							}
                            
							// Same update as after import: identity fields, status Activated and
							// products are replaced from the reply, then the license is saved.
							m_licenseData.SerialNumber = serverRequest.RequestCode.SerialNumber;
							m_licenseData.ActivationCode = serverResponse.ActivationCode.GetAsString();
							m_licenseData.RequestCode = serverRequest.RequestCode.GetAsString();
							m_licenseData.Status = MasterNwLicenseStatus.Activated;

							m_licenseData.Products.Clear();
                            
							foreach (ProductData productData in serverResponse.LicensedProducts)
							{
								m_licenseData.Products.Add(productData);
							}

							m_licenseData.SaveToFile(m_licenseFile);
							break;                            
						case 210:
						case 213:
							throw new SwpException(Resources.Swp.Msg_InvalidSerialNumber);
						case 214:
						case 215:
							throw new SwpException(Resources.Swp.Msg_LicenseActivatedForAnotherHwd);
						default:
							var message = string.IsNullOrEmpty(response.StatusDescription) ? response.StatusCode.ToString() : string.Format("{0}:{1}", response.StatusCode, response.StatusDescription);
							throw new SwpException(message);
					}
				}
			}
			catch (WebException e)
			{
				Logger.Warn("[Activation] - web exception", e);

				if (e.Status == WebExceptionStatus.ConnectFailure)
				{
					throw new SwpException(Resources.Swp.Msg_ServerNotAvailable, e);
				}

				if (e.Response != null)
				{
					var resp = e.Response as HttpWebResponse;

					if (resp != null)
					{
						if (resp.StatusCode == HttpStatusCode.ProxyAuthenticationRequired)
						{
							throw new SwpException(Resources.Swp.Msg_ProxyAuthenticationRequired, e);
						}
					}
				}
				
				throw new SwpException(Resources.Swp.Msg_ActivationProblem, e);
			}
			catch (SwpException e)
			{
				Logger.Error("[Activate] - swp exception", e);
				throw;
			}
			catch (Exception e)
			{
				Logger.Error("[Activate] - exception", e);
				throw new SwpException(Resources.Swp.Msg_ActivationProblem, e);
			}
		}

		public void LicenseCheck()
		{
			if (!IsUpdateLicenseAllowedForStatus(m_licenseData.Status))
			{
				throw new Exception("License update not allowed in current state: " + m_licenseData.Status);
			}

			try
			{
				// Re-parses the stored request code string, which must still hold four non-empty
				// ';'-separated parts. Otherwise the RequestCode constructor throws, and the final
				// catch reports it as an update problem.
				var requestCode = new RequestCode(m_licenseData.RequestCode);
				var serverRequest = new NetworkLicenseCheckServerRequest(requestCode);

				// Adds ResetBorrowedLicenses to the pairs Activate sends; the reply's
				// BorrowedLicensesToReset is stored on the license data.
				HttpWebRequest httpRequest = HttpRequestHelper.PrepareHttpRequest(m_licenseServerUrl, serverRequest,
					m_connectionSettings, new Dictionary<string, string>
					{
						{"RentalDates", "1"},
						{"ResetBorrowedLicenses", "1"},
                        {"RequestVersion", "1"}
					});

				using (HttpWebResponse response = (HttpWebResponse) httpRequest.GetResponse())
				{
					Logger.InfoFormat("[LicenseCheck] - StatusCode: {0}", (int)response.StatusCode);

					switch ((int)response.StatusCode)
					{
						case 200:
							string responseContent;

							using (var sr = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
							{
								responseContent = sr.ReadToEnd();
							}
							response.Close();

							NetworkLicenseUpdateServerResponse serverResponse;

							try
							{
								serverResponse = new NetworkLicenseUpdateServerResponse(responseContent);
							}
							catch (Exception e)
							{
								Logger.Error("[LicenseCheck] - invalid server response", e);
								throw new SwpException(Resources.Swp.Msg_LicenseUpdateProblem, e);
							}
	                        
							// Unlike activation, this keeps the serial, request code and
							// activation code. Only products, status and BorrowedLicensesToReset
							// change, and nothing is written to the file here.
							m_licenseData.Products.Clear();
							m_licenseData.Status = MasterNwLicenseStatus.Activated;

							foreach (ProductData productData in serverResponse.LicensedProducts)
							{
								m_licenseData.Products.Add(productData);
							}

							m_licenseData.BorrowedLicensesToReset = serverResponse.BorrowedLicensesToReset;
							break;                            
						case 210:
						case 213:
							// For 210 and 213 the license is disabled in memory before throwing:
							// Status becomes Disabled and products are emptied. The file keeps the
							// old state until SaveLicenseToFile runs.
							m_licenseData.Products.Clear();
							m_licenseData.Status = MasterNwLicenseStatus.Disabled;
							throw new SwpException(Resources.Swp.Msg_InvalidSerialNumber);
						case 214:
							// 214 and 217 throw without touching the license data.
							throw new SwpException(Resources.Swp.Msg_LicenseCheckInvalidHwdId);
						case 217:
							throw new SwpException(Resources.Swp.Msg_NwLicenseNotActivated);
						default:
							var message = string.IsNullOrEmpty(response.StatusDescription) ? response.StatusCode.ToString() : string.Format("{0}:{1}", response.StatusCode, response.StatusDescription);
							throw new SwpException(message);
					}
				}
			}
			catch (WebException e)
			{
				Logger.Warn("[LicenseCheck] - web exception", e);

				if (e.Status == WebExceptionStatus.ConnectFailure)
				{
					throw new SwpException(Resources.Swp.Msg_ServerNotAvailable, e);
				}

				if (e.Response != null)
				{
					var resp = e.Response as HttpWebResponse;

					if (resp != null)
					{
						if (resp.StatusCode == HttpStatusCode.ProxyAuthenticationRequired)
						{
							throw new SwpException(Resources.Swp.Msg_ProxyAuthenticationRequired, e);
						}
					}
				}

				throw new SwpException(Resources.Swp.Msg_LicenseUpdateProblem, e);
			}
			catch (SwpException e)
			{
				Logger.Error("[LicenseCheck] - swp exception", e);
				throw;
			}
			catch (Exception e)
			{
				Logger.Error("[LicenseCheck] - exception", e);
				throw new SwpException(Resources.Swp.Msg_LicenseUpdateProblem, e);
			}
		}

		/// <summary>
		/// Writes the current in-memory state, which is needed after LicenseCheck or after changes
		/// made through LicenseData.
		/// </summary>
		public void SaveLicenseToFile()
		{
			m_licenseData.SaveToFile(m_licenseFile);
		}

		#endregion Public methods

		#region Public static methods
		/// <summary>
		/// Import accepts NotActivated, Swapped and Disabled; a status not listed in the switch
		/// falls through to false.
		/// </summary>
		public static bool IsImportAllowedForStatus(MasterNwLicenseStatus status)
		{
			switch (status)
			{
				case MasterNwLicenseStatus.NotActivated:
					return true;
				case MasterNwLicenseStatus.Activated:
					return false;
				case MasterNwLicenseStatus.Swapped:
					return true;
				case MasterNwLicenseStatus.Disabled:
					return true;
			}

			return false;
		}

		/// <summary>
		/// Mirror of the import table: export needs the Activated state that import refuses.
		/// </summary>
		public static bool IsExportAllowedForStatus(MasterNwLicenseStatus status)
		{
			switch (status)
			{
				case MasterNwLicenseStatus.NotActivated:
					return false;
				case MasterNwLicenseStatus.Activated:
					return true;
				case MasterNwLicenseStatus.Swapped:
					return false;
				case MasterNwLicenseStatus.Disabled:
					return false;
			}

			return false;
		}

		/// <summary>
		/// Same table as export: a license check requires a completed activation.
		/// </summary>
		public static bool IsUpdateLicenseAllowedForStatus(MasterNwLicenseStatus status)
		{
			switch (status)
			{
				case MasterNwLicenseStatus.NotActivated:
					return false;
				case MasterNwLicenseStatus.Activated:
					return true;
				case MasterNwLicenseStatus.Swapped:
					return false;
				case MasterNwLicenseStatus.Disabled:
					return false;
			}

			return false;
		}

		/// <summary>
		/// Same table as IsImportAllowedForStatus; Activated is the only listed status that returns
		/// false.
		/// </summary>
		public static bool IsActivateAllowedForStatus(MasterNwLicenseStatus status)
		{
			switch (status)
			{
				case MasterNwLicenseStatus.NotActivated:
					return true;
				case MasterNwLicenseStatus.Activated:
					return false;
				case MasterNwLicenseStatus.Swapped:
					return true;
				case MasterNwLicenseStatus.Disabled:
					return true;
			}

			return false;
		}
		#endregion
	}
}
