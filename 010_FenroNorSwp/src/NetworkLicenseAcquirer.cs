/*
 * Acquires a network license from an HTTP license server, keeps it alive with periodic confirm
 * requests and releases it on close. AcquireLicense sends a get-license request, maps the HTTP
 * status to a Status and then to a State, and on success arms a one-shot timer that OnPingTimer
 * re-arms after each confirm. Two consecutive failed confirms mark the license lost and post
 * NetworkLicenseLostEvent through the AsyncOperation created at acquire time. Close stops the
 * timer, waits up to 15 seconds for a running confirm, then sends the release request. State,
 * Pinging and Closing each have their own lock because the timer callback runs on a thread-pool
 * thread.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Threading;
using FenroNor.PlantToolsCommon;
using log4net;

namespace FenroNor.Swp
{
	public class NetworkLicenseAcquirer
	{
		private readonly string m_serverIPAddress;
		private readonly int m_serverPort;
		/// <summary>
		/// Filled from the server response on acquire, or replaced when a confirm returns 232; sent
		/// with every confirm and release request.
		/// </summary>
		private string m_licenseSN;
		private string m_masterLicence;
		private readonly string m_softwareName;
		private readonly string m_CurrentVersion;
		private State m_state = State.None;
		private readonly object m_stateSync = new object();
		private int m_timerFailures;
		private readonly System.Threading.Timer m_pingTimer;
		private bool m_pinging = false;
		private readonly object m_pingingSync = new object();
		private bool m_closing = false;
		private readonly object m_closingSync = new object();
		/// <summary>
		/// Created on a successful acquire and used once to post the lost event, after which it is
		/// set to null.
		/// </summary>
		private System.ComponentModel.AsyncOperation m_asyncOperaton;
		private const int MaxPingTimerFailures = 2;
		private const int ConfirmFreq = 5 * 1000; // 5 seconds
		public event EventHandler NetworkLicenseLostEvent;

		private enum Status
		{
			Acquired = 0,
			NoLicenseAvailable,
			ProductNotLicensed,
			ServerError,
			ServerUnreachable,
			Lost,
			NoMasterNwLicense,
			ProductVersionNotLicensed,
		}

		private enum State
		{
			None = 0,
			AcquireSucceeded,
			AcquireFailed,
			AcquireLost,
		}

		private static readonly ILog m_log = LogManager.GetLogger(typeof(NetworkLicenseAcquirer));

		public NetworkLicenseAcquirer(string serverIP, int serverPort, string appName, string currentVersion)
		{
			m_log.Debug("[NetworkLicenseAcquirer] - " + serverIP + "/" + serverPort + "/" + appName);

			m_serverIPAddress = serverIP;
			m_serverPort = serverPort;
			m_softwareName = appName;
			m_CurrentVersion = currentVersion;

			// The single-argument Timer constructor leaves the timer unarmed, so nothing fires
			// until StartTimer sets a due time.
			m_pingTimer = new System.Threading.Timer(OnPingTimer);
		}

		private State m_State
		{
			get
			{
				State value;

				lock (m_stateSync)
				{
					value = m_state;
				}

				return value;
			}

			set
			{
				lock (m_stateSync)
				{
					m_state = value;
				}
			}
		}

		/// <summary>
		/// The license acquired over the net.
		/// </summary>
		public string MasterLicense
		{
			get { return m_masterLicence; }
		}

		/// <summary>
		/// True if the license has been successfully acquired over the net protocol, false otherwise.
		/// </summary>
		public bool LicenseAcquired
		{
			get
			{
				bool acquired = (m_State == State.AcquireSucceeded);

				return acquired;
			}
		}

		/// <summary>
		/// True if closed.
		/// </summary>
		public bool Closed
		{
			get
			{
				// Also true before the first acquire, since the initial state is None.
				bool closed = (m_State == State.None);

				return closed;
			}
		}

		/// <summary>
		/// Acquired license server address.
		/// </summary>
		public string ServerAddress
		{
			get
			{
				string serverAddr = m_serverIPAddress;

				return serverAddr;
			}
		}

		/// <summary>
		/// Acquire a license over the net. If no exception is thrown, a license has been acquired.
		/// </summary>
		public void AcquireLicense()
		{
			m_log.Debug("[AcquireLicense] - state = " + m_State);
			
			// An instance that already holds a license returns at once; after a failure or a loss
			// the acquire is tried again.
			if (!LicenseAcquired)
			{
				Exception ex;
				Status status = AcquireLicenseInternal(out ex);
				// State is updated before the switch, so LicenseAcquired reflects this outcome
				// even when one of the cases below throws.
				StateFromStatus(status);

				m_log.Debug("[AcquireLicense] - new state = " + m_State);

				switch (status)
				{
					case Status.Acquired:
						{
							// OnPingTimer later posts the lost event through this operation.
							m_asyncOperaton = AsyncOperationUtils.CreateOperation(new object());
							
							// start confirm timer
							StartTimer(ConfirmFreq);
							break;
						}
						
					case Status.NoLicenseAvailable:
						{
							throw new SwpException(Resources.Swp.Msg_NoLicenseAvailable, ex);
						}
						
					case Status.ProductNotLicensed:
						{
							throw new SwpException(Resources.Swp.Msg_ProductNotLicensed, ex);
						}
						
					case Status.ServerError:
						{
							throw new SwpException(Resources.Swp.Msg_AcquireFailed, ex);
						}

					case Status.ServerUnreachable:
						{
							throw new SwpException(Resources.Swp.Msg_NwLicensesServerUnreachable, ex);
						}

					case Status.Lost:
						{
							throw new SwpException(PlantToolsCommon.Resources.PlantToolsCommon.Msg_NwLicenseLost, ex);
						}

					case Status.NoMasterNwLicense:
						{
							throw new SwpException(Resources.Swp.Msg_NoMasterNwLicense, ex);
						}

					case Status.ProductVersionNotLicensed:
						{
							throw new SwpException(string.Format(Resources.Swp.Msg_ProductVersionNotLicensed, m_CurrentVersion), ex);
						}
				}
			}
		}

		private bool Pinging
		{
			get
			{
				bool pinging;

				lock (m_pingingSync)
				{
					pinging = m_pinging;
				}

				return pinging;
			}

			set
			{
				lock (m_pingingSync)
				{
					m_pinging = value;
				}
			}
		}

		private bool Closing
		{
			get
			{
				bool closing;

				lock (m_closingSync)
				{
					closing = m_closing;
				}

				return closing;
			}

			set
			{
				lock (m_closingSync)
				{
					m_closing = value;
				}
			}
		}

		/// <summary>
		/// Release the license, if it has been acquired.
		/// </summary>
		public void Close()
		{
			m_log.Debug("[Close] - state = " + m_State);

			if (m_State == State.AcquireSucceeded)
			{
				// Stops further ticks before Closing is set; a tick already running still
				// finishes, and the loop below waits for it.
				m_pingTimer.Change(Timeout.Infinite, 0);
				Closing = true;
				long startTicks = DateTime.Now.Ticks;
				// Polls every 10 ms until no confirm is in progress or 15 seconds have passed; on
				// timeout it logs an error and still goes on to release.
				while (true)
				{
					long ticksDiff = DateTime.Now.Ticks - startTicks;
					TimeSpan span = TimeSpan.FromTicks(ticksDiff);
					bool expired = (span.TotalSeconds > 15);
					if (expired)
					{
						m_log.Error("[Close] - waiting for more the 15 seconds ...");
						break;
					}

					bool pinging = Pinging;
					if (pinging)
					{
						System.Threading.Thread.Sleep(10);
					}
					else
					{
						this.m_pingTimer.Change(Timeout.Infinite, 0);
						break;
					}
				}
				// State becomes None before the release request, so Closed reads true even if the
				// release fails.
				m_State = State.None;
				ReleaseLicense();
			}
		}

		/// <summary>
		/// Arms a single tick after dueTime milliseconds with no period; because OnPingTimer
		/// re-arms only after its confirm returns, confirms never overlap. Nothing is armed once
		/// Close has begun.
		/// </summary>
		private void StartTimer(int dueTime)
		{
			bool closing = Closing;
			if (!closing)
			{
				const int never = Timeout.Infinite; // -1
				m_pingTimer.Change(dueTime, never);
			}
		}

		/// <summary>
		/// Runs through the AsyncOperation post and skips the event if Close began after the loss
		/// was detected.
		/// </summary>
		private void OnNetworkLicenseLost(Object _)
		{
			bool closing = Closing;
			if (!closing)
			{
				bool eventRaised = (NetworkLicenseLostEvent != null);
				if (eventRaised)
				{
					this.NetworkLicenseLostEvent(this, EventArgs.Empty);
				}
			}
		}

		private void OnPingTimer(Object _)
		{
			bool closing = Closing;
			if (closing)
			{
				return;
			}

			Pinging = true;

			try
			{
				Status status = ConfirmAcquiredLicense();
				if (status != Status.Acquired)
				{
					m_log.Debug("[OnPingTimer] - cannot confirm: " + m_timerFailures);
					m_timerFailures++;
					// With MaxPingTimerFailures at 2, the first failed confirm re-arms for another
					// 5 seconds and the second marks the license lost; any success resets the
					// count to 0.
					if (m_timerFailures == MaxPingTimerFailures)
					{
						m_timerFailures = 0;
						// After a loss the timer is not re-armed, so no more confirms are sent
						// until AcquireLicense succeeds again.
						m_State = State.AcquireLost;
						// the license has been lost: signal it
						m_asyncOperaton.PostOperationCompleted(OnNetworkLicenseLost, null);
						m_asyncOperaton = null;
					}
					else
					{
						// start confirm timer
						this.StartTimer(ConfirmFreq);
					}
				}
				else
				{
					m_timerFailures = 0;
					// start confirm timer
					this.StartTimer(ConfirmFreq);
				}
			}
			finally
			{
				// Cleared in finally so Close's wait loop ends even if the confirm throws.
				Pinging = false;
			}
		}

		private Status ConfirmAcquiredLicense()
		{
			Status status;

			try
			{
				// A confirm sends the software name with the license serial stored by the last
				// acquire.
				ConfirmLicensePLSRequest req = new ConfirmLicensePLSRequest(m_softwareName, m_licenseSN);

				// The headers match the acquire request; CurrentVersion is left out when no
				// version was given.
				var addHeader = new System.Collections.Generic.Dictionary<string, string>();
				if(!String.IsNullOrEmpty(this.m_CurrentVersion))
				  addHeader.Add("CurrentVersion", this.m_CurrentVersion);
				addHeader.Add("RequestVersion", "1");
				addHeader.Add("UserName", Environment.UserName);
				addHeader.Add("MachineName", Environment.MachineName);

				System.Net.HttpWebRequest http = HttpRequestHelper.PrepareHttpRequest(ServerURI, req, addHeader);
				using (System.Net.HttpWebResponse httpResp = (System.Net.HttpWebResponse) http.GetResponse())
				{
					// Codes 200 and 232 both count as confirmed; a 232 reply also carries a
					// license in its body, which replaces the stored serial and master license.
					switch ((int) httpResp.StatusCode)
					{
						case 200: // OK
						{
							status = Status.Acquired;

							break;
						}

						case 230: // 230 -> Product not licensed
						{
							status = Status.ProductNotLicensed;

							break;
						}

						case 231: // 231 -> No suitable license found
						{
							status = Status.NoLicenseAvailable;

							break;
						}

						case 232:
						{
							string resp;
							using (System.IO.StreamReader reader = new System.IO.StreamReader(httpResp.GetResponseStream(), System.Text.Encoding.UTF8))
							{
								resp = reader.ReadToEnd();
							}
							httpResp.Close();

							GetLicensePLSResponse gl = new GetLicensePLSResponse(resp);
							m_licenseSN = gl.License;
							m_masterLicence = gl.MasterNetworkLicense;

							status = Status.Acquired;

							break;
						}
						
						case 242: //242 -> Product version not licensed
						{
							status = Status.ProductVersionNotLicensed;

							break;
						}
						default:
						{
							status = Status.ServerError;

							break;
						}
					}
				}
			}
			catch (System.Net.WebException ex)
			{
				// Only a connection failure counts as unreachable. Other web errors, including the
				// HTTP error statuses that GetResponse throws for, count as server errors, and
				// either way the confirm counts as failed.
				bool serverUnreachable = (ex.Status == System.Net.WebExceptionStatus.ConnectFailure);
				if (serverUnreachable)
				{
					m_log.Debug("[ConfirmAcquiredLicense] - web exception: " + ex.Message);
					status = Status.ServerUnreachable;
				}
				else
					status = Status.ServerError;
			}
			catch (Exception ex)
			{
				// Any other failure, such as a 232 body that does not parse, is logged and counted
				// as a server error.
				m_log.Error("[ConfirmAcquiredLicense] - exception: ", ex);
				status = Status.ServerError;
			}

			return status;
		}

		/// <summary>
		/// Returns the outcome as a Status and passes back through ex any exception, which
		/// AcquireLicense wraps in its SwpException; ex stays null for the codes 230, 231, 239 and
		/// 242.
		/// </summary>
		private Status AcquireLicenseInternal(out Exception ex)
		{
			ex = null;

			Status status;
			try
			{
				var req = new GetLicensePLSRequest(this.m_softwareName);
				
				var addHeader = new System.Collections.Generic.Dictionary<string, string>();
				if(!String.IsNullOrEmpty(this.m_CurrentVersion))
				  addHeader.Add("CurrentVersion", this.m_CurrentVersion);
				addHeader.Add("RequestVersion", "1");
				addHeader.Add("UserName", Environment.UserName);
				addHeader.Add("MachineName", Environment.MachineName);

				System.Net.HttpWebRequest acquire = HttpRequestHelper.PrepareHttpRequest(ServerURI, req, addHeader);
				using (System.Net.HttpWebResponse http = (System.Net.HttpWebResponse)acquire.GetResponse())
				{
					m_log.Debug("[AcquireLicenseInternal] - status: " + http.StatusCode);
					switch ((int) http.StatusCode)
					{
						case 200: // OK
						{
							string resp;
							using (System.IO.StreamReader reader = new System.IO.StreamReader(http.GetResponseStream(), System.Text.Encoding.UTF8))
							{
								resp = reader.ReadToEnd();
							}
							http.Close();

							// The body is parsed into the license serial and master license that
							// later confirm and release requests use.
							GetLicensePLSResponse gl = new GetLicensePLSResponse(resp);
							m_licenseSN = gl.License;
							m_masterLicence = gl.MasterNetworkLicense;

							status = Status.Acquired;

							break;
						}

						case 230:
						{
							status = Status.ProductNotLicensed;

							break;
						}

						case 231:
						{
							status = Status.NoLicenseAvailable;

							break;
						}

						case 239:
						{
							status = Status.NoMasterNwLicense;

							break;
						}

						case 242:
						{
							status = Status.ProductVersionNotLicensed;

							break;
						}

						default:
						{
							// A code not listed above comes with no exception of its own, so one
							// carrying the status code's name is created for the caller.
							ex = new Exception(http.StatusCode.ToString());
							status = Status.ServerError;

							break;
						}
					}
				}
			}
			catch (System.Net.WebException wex)
			{
				ex = wex;

				m_log.Debug("[AcquireLicenseInternal] - web exception: " + wex.Message);

				bool serverUnreachable = (wex.Status == System.Net.WebExceptionStatus.ConnectFailure);
				if (serverUnreachable)
				{
					status = Status.ServerUnreachable;				
				}
				else
				{
					status = Status.ServerError;
				}
				
			}
			catch (Exception oex)
			{
				ex = oex;
				m_log.Error("[AcquireLicenseInternal] - ex", oex);

				status = Status.ServerError;
			}

			return status;
		}

		private void ReleaseLicense()
		{
			try
			{
				ReleaseLicensePLSRequest req = new ReleaseLicensePLSRequest(m_softwareName, m_licenseSN);
				// The release sends no extra headers, and any failure is only logged as a warning,
				// so Close does not throw from here.
				System.Net.HttpWebRequest release = HttpRequestHelper.PrepareHttpRequest(ServerURI, req, null);
				using (System.Net.HttpWebResponse http = (System.Net.HttpWebResponse) release.GetResponse())
				{
					http.Close();
				}
			}
			catch (Exception ex)
			{
				m_log.Warn("[ReleaseLicense] - exception: ", ex);
			}
		}

		/// <summary>
		/// NoMasterNwLicense has no case of its own and falls to default, which leaves the state
		/// None, so Closed reads true after that failure.
		/// </summary>
		private void StateFromStatus(Status status)
		{
			switch (status)
			{
				case Status.Acquired:
				{
					m_State = State.AcquireSucceeded;

					break;
				}

				case Status.NoLicenseAvailable:
				case Status.ProductNotLicensed:
				case Status.ServerError:
				case Status.ServerUnreachable:
				case Status.ProductVersionNotLicensed:
				{
					m_State = State.AcquireFailed;

					break;
				}
				case Status.Lost:
				{
					m_State = State.AcquireLost;

					break;
				}
				default:
				{
					m_State = State.None;

					break;
				}
			}
		}

		private string serverURI = null;
		private string ServerURI
		{
			get
			{
				if (this.serverURI == null)
				{
					this.serverURI = String.Format(@"http://{0}:{1}/NetworkLicense/", this.m_serverIPAddress, this.m_serverPort);
				}

				return this.serverURI;
			}
		}
	}
}
