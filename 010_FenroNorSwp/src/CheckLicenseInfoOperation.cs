/*
 * Asks the activation server, as a background operation, for the current licence information and
 * turns the reply into a CheckLicenseInfoServerResponse. SendRequest builds the HTTP request with
 * extra headers, reads the status code and maps each failing case to an SwpException with a
 * user-facing message. The request is stored under the base class lock, so a cancel on another
 * thread can reach it. In every case, success or error, the finally block closes the response and
 * posts either the cancelled or the completed callback through the base class's async operation.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

using log4net;

using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
    /// <summary>
    /// Asks the activation server for the current license info (expiration, disabled, rental, versions) in the background.
    /// </summary>
    internal class CheckLicenseInfoOperation : Operation
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(CheckLicenseInfoOperation));

        /// <summary>
        /// Set once in the constructor; it decides whether the expiration and rental date headers
        /// are sent.
        /// </summary>
        private readonly bool m_requestDates;

        /// <param name="requestDates">Ask the server for the expiration and rental dates too.</param>
        internal CheckLicenseInfoOperation(string serverURL, ConnectionSettings connSettings, bool requestDates)
            : base(serverURL, connSettings)
        {
            m_requestDates = requestDates;
        }

        protected override ServerResponse SendRequest(ServerRequest serverRequest)
        {
            HttpWebResponse response = null;
            try
            {
                // The version header is always sent; the two date headers only when dates were
                // requested.
                var headers = new Dictionary<string, string>();
                if (m_requestDates)
                {
                    headers.Add(HttpRequestHelper.HttpHeaderExpirationDate, "1");
                    headers.Add(HttpRequestHelper.HttpHeaderRentalDates, "1");
                }
                headers.Add(HttpRequestHelper.HttpHeaderRequestVersion, "1");

                // The request is only assigned under the lock; GetResponse runs outside it, so a
                // cancel can take the lock while the call waits.
                lock (m_httpRequestLocker)
                {
                    m_httpRequest = HttpRequestHelper.PrepareHttpRequest(m_serverURL, serverRequest, m_connSettings, headers);
                }

                response = (HttpWebResponse)m_httpRequest.GetResponse();
                log.Info("[CheckLicenseInfoOperation] - response status code: " + (int)response.StatusCode);
                // 210, 211 and 213 lie in the 2xx range, so GetResponse returns them instead of
                // throwing a WebException.
                switch ((int)response.StatusCode)
                {
                    case 200:
                        using (var sr = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                        {
                            string content = sr.ReadToEnd();
                            // A 200 reply with an empty body counts as a connection error.
                            if (string.IsNullOrEmpty(content))
                                throw new SwpException(Resources.Swp.ServerConnectionError);
                            return new CheckLicenseInfoServerResponse(content);
                        }
                    case 210:
                    case 213:
                        throw new SwpException(Resources.Swp.Msg_InvalidSerialNumber);
                    case 211:
                        throw new SwpException(Resources.Swp.Msg_InvalidVersion);
                    // Any other returned code becomes a connection error that names the status
                    // code.
                    default:
                        throw new SwpException(string.Format(Resources.Swp.ServerConnectionErrorWithDetails, response.StatusCode));
                }
            }
            catch (WebException e)
            {
                log.Error("[CheckLicenseInfoOperation] - web exception", e);
                // Only a failed connect is reported as the server not being available; every other
                // web error, including 4xx and 5xx replies, becomes the general connection error.
                if (e.Status == WebExceptionStatus.ConnectFailure)
                    throw new SwpException(Resources.Swp.Msg_ServerNotAvailable, e);
                throw new SwpException(Resources.Swp.ServerConnectionError, e);
            }
            catch (SwpException)
            {
                // Lets the exceptions thrown by the switch through unchanged, so the general
                // handler below does not wrap them a second time.
                throw;
            }
            catch (Exception e)
            {
                log.Error("[CheckLicenseInfoOperation] - exception", e);
                throw new SwpException(Resources.Swp.ServerConnectionError, e);
            }
            finally
            {
                // An error while closing is swallowed so that it cannot stop the completion
                // callback below.
                try
                {
                    if (response != null)
                        response.Close();
                }
                catch
                {
                }

                // Runs after every path, including the ones that throw, so the callback is posted
                // even though the caller also gets the exception; Canceled chooses which of the
                // two delegates is posted, and null is the argument.
                m_asyncOp.PostOperationCompleted(Canceled ? m_onOperationCanceledDelegate : m_onOperationCompletedDelegate, null);
            }
        }
    }
}
