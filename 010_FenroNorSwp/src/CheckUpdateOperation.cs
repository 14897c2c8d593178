/*
 * Runs the update check against the server. It builds an HTTP request from the ServerRequest under
 * the shared request lock and turns a 200 reply body into a CheckUpdateServerResponse. Every
 * failure is logged and leaves as an SwpException with a resource message. The finally block
 * closes any response obtained, then posts the canceled or completed callback through m_asyncOp,
 * whether the call returns or throws.
 */
using System;
using System.Net;
using System.Windows.Forms;

using log4net;

using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
    using FenroNor.Swp.Resources;

    internal class CheckUpdateOperation : Operation
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(CheckUpdateOperation));

        internal CheckUpdateOperation(string serverURL, ConnectionSettings connSettings)
            : base(serverURL, connSettings)
        {
        }

        protected override ServerResponse SendRequest(ServerRequest serverRequest)
        {
            HttpWebResponse response = null;

            try
            {
                // Canceled is checked and m_httpRequest is assigned under one lock, so a cancel
                // seen under that lock stops the request before it is created.
                lock (m_httpRequestLocker)
                {
                    if (Canceled)
                        throw new SwpException(Resources.Swp.CheckUpdateCanceled);

                    m_httpRequest = HttpRequestHelper.PrepareHttpRequest(
                        m_serverURL, serverRequest, m_connSettings);
                }

                response = (HttpWebResponse)m_httpRequest.GetResponse();

                log.Info("[CheckUpdateOperation] - response status code: " + (int)response.StatusCode);

                // GetResponse returns normally for 2xx codes, so the custom 210, 211 and 213
                // values reach this switch; statuses HttpWebRequest treats as errors arrive as
                // WebException instead.
                switch ((int)response.StatusCode)
                {
                    case (int)HttpStatusCode.OK:
                        using (var responseReader = new System.IO.StreamReader(
                                response.GetResponseStream(), System.Text.Encoding.UTF8))
                        {
                            var responseContent = responseReader.ReadToEnd();

                            if (string.IsNullOrEmpty(responseContent))
                                throw new SwpException(Resources.Swp.CheckUpdateError);

                            // A body the CheckUpdateServerResponse constructor cannot parse throws
                            // there and is wrapped as CheckUpdateError by the general catch below.
                            return new CheckUpdateServerResponse(responseContent);
                        }

                    case 210:
                    case 213:
                        throw new SwpException(Resources.Swp.Msg_LicenseDisabled);

                    case 211:
                        throw new SwpException(Resources.Swp.Msg_InvalidVersion);

                    default:
                        // Example: a 202 reply with description "Accepted" gives the detail text
                        // "Accepted Accepted".
                        string errStatusCode = response.StatusCode.ToString();
                        if (!string.IsNullOrEmpty(response.StatusDescription))
                            errStatusCode += " " + response.StatusDescription;
                        throw new SwpException(String.Format(Resources.Swp.CheckUpdateErrorWithDetails, errStatusCode));
                }
            }
            catch (WebException e)
            {
                log.Error("[CheckUpdateOperation] -  exception", e);

                if (e.Status == WebExceptionStatus.ConnectFailure)
                    throw new SwpException(Resources.Swp.Msg_ServerNotAvailable, e);

                if (e.Response != null)
                {
                    var httpResponse = e.Response as HttpWebResponse;
                    // Storing the error response in response lets the finally block close it.
                    response = httpResponse;
                    if (httpResponse != null)
                    {
                        if (httpResponse.StatusCode == HttpStatusCode.ProxyAuthenticationRequired)
                            throw new SwpException(Resources.Swp.Msg_ProxyAuthenticationRequired, e);
                    }
                }

                throw new SwpException(Resources.Swp.CheckUpdateError, e);
            }
            catch (SwpException e)
            {
                log.Error("[CheckUpdateOperation] -  exception", e);
                // Rethrown unchanged so specific messages raised in the try, such as the license
                // or version ones, are not replaced by the generic error.
                throw;
            }
            catch (Exception e)
            {
                log.Error("[CheckUpdateOperation] -  exception", e);
                throw new SwpException(Resources.Swp.CheckUpdateError, e);
            }
            finally
            {
                // Close failures are swallowed so they cannot replace the result or exception
                // already leaving the method, and the completion post below still runs.
                try
                {
                    if (response != null)
                        response.Close();
                }
                catch
                {
                }

                if (Canceled)
                    m_asyncOp.PostOperationCompleted(m_onOperationCanceledDelegate, null);
                else
                    m_asyncOp.PostOperationCompleted(m_onOperationCompletedDelegate, null);
            }
        }
    }
}
