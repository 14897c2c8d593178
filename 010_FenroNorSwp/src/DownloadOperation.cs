/*
 * Downloads the product update installer to <productName>Update.exe in local application data and
 * reports progress. For a Download request, the 200 reply body is the file itself; for any other
 * request type, the 200 body is a URL that is fetched with a second request. DoDownload streams
 * the body to disk in 64 KB chunks and posts ProgressInfo through the AsyncOperation, so
 * OnOperationProgress raises OperationProgressEvent on the operation's context. Errors are logged
 * and surface as SwpException. The finally block deletes the partial file unless the download
 * succeeded, then posts the canceled or completed callback.
 */
using System;
using System.Windows.Forms;
using System.Net;
using System.ComponentModel;
using System.Threading;
using System.IO;
using System.Text;

using log4net;

using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
    using FenroNor.Swp.Resources;

    internal class DownloadOperation : Operation
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(DownloadOperation));

        private readonly string m_productName;

        /// <summary>
        /// Bound once in the constructor and passed to DoDownload, so each progress post invokes
        /// OnOperationProgress.
        /// </summary>
        protected SendOrPostCallback m_onOperationProgressDelegate;

        internal DownloadOperation(string serverURL, ConnectionSettings connSettings, string productName)
            : base(serverURL, connSettings)
        {
            m_productName = productName;
            m_onOperationProgressDelegate = OnOperationProgress;
        }

        internal event EventHandler<ProgressEventArgs> OperationProgressEvent;


        protected override ServerResponse SendRequest(ServerRequest serverRequest)
        {
            // Set only after DoDownload finishes without throwing; the finally block deletes
            // destinationFile while this is still false.
            bool downloadOK = false;
            string destinationFile = null;

            try
            {
                lock (m_httpRequestLocker)
                {
                    if (Canceled)
                        throw new SwpException(Resources.Swp.DownloadCanceled);

                    m_httpRequest = HttpRequestHelper.PrepareHttpRequest(
                        m_serverURL, serverRequest, m_connSettings);
                }

                // setup file path in local application data
                var tempInstallDir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData);
                // Example: product name "Foo" gives "FooUpdate.exe" under the local application
                // data folder.
                destinationFile = Path.Combine(tempInstallDir, string.Format("{0}Update.exe", m_productName));

                if (serverRequest.RequestType == RequestType.Download)
                {
                    // The using block closes the response whether the switch returns or throws.
                    using (var response = (HttpWebResponse)m_httpRequest.GetResponse())
                    {
                        log.Info("[DownloadOperation] - response status code: " + (int)response.StatusCode);

                        switch ((int)response.StatusCode)
                        {
                            case (int)HttpStatusCode.OK:
                                DoDownload(response, destinationFile, m_asyncOp, m_onOperationProgressDelegate);
                                downloadOK = true;
                                return new DownloadServerResponse(destinationFile);

                            case 210:
                            case 213:
                                throw new SwpException(Resources.Swp.Msg_LicenseDisabled);

                            case 211:
                                throw new SwpException(Resources.Swp.Msg_InvalidVersion);

                            default:
                                throw new SwpException(String.Format(Resources.Swp.DownloadErrorCode, response.StatusCode));
                        }
                    }
                }
                else
                {
                    // request returns the download url
                    HttpWebResponse response = null;
                    try
                    {
                        response = (HttpWebResponse)m_httpRequest.GetResponse();

                        string downloadURL;
                        switch ((int)response.StatusCode)
                        {
                            case (int)HttpStatusCode.OK:
                                using (var responseReader = new StreamReader(
                                        response.GetResponseStream(), System.Text.Encoding.UTF8))
                                {
                                    downloadURL = responseReader.ReadToEnd();
                                    
                                    // An empty body gives no URL to follow, so it is reported as
                                    // DownloadError.
                                    if (string.IsNullOrEmpty(downloadURL))
                                        throw new SwpException(Resources.Swp.DownloadError);
                                }
                                break;

                            case 210:
                            case 213:
                                throw new SwpException(Resources.Swp.Msg_InvalidSerialNumber);

                            case 211:
                                throw new SwpException(Resources.Swp.Msg_InvalidVersion);

                            default:
                                throw new SwpException(String.Format(Resources.Swp.DownloadErrorCode, response.StatusCode));
                        }

                        // The first response is closed and nulled before the second request, so
                        // the inner finally closes only the second one.
                        response.Close();
                        response = null;
                        
                        // Canceled is checked again under the lock, so a cancel that arrived while
                        // the URL was being read stops before the second request is prepared.
                        lock (m_httpRequestLocker)
                        {
                            if (Canceled)
                                throw new SwpException(Resources.Swp.DownloadCanceled);

                            // The second request passes null in place of a ServerRequest and uses
                            // the URL read from the first body as is.
                            m_httpRequest = HttpRequestHelper.PrepareHttpRequest(
                                downloadURL, null, m_connSettings);
                        }

                        response = (HttpWebResponse)m_httpRequest.GetResponse();
                        log.Info("[DownloadOperation] - response status code: " + (int)response.StatusCode);

                        // Only 200 is accepted here; the custom 210, 211 and 213 codes handled for
                        // the first request fall to the default case.
                        switch (response.StatusCode)
                        {
                            case HttpStatusCode.OK:
                                DoDownload(response, destinationFile, m_asyncOp, m_onOperationProgressDelegate);
                                downloadOK = true;
                                return new DownloadServerResponse(destinationFile);

                            default:
                                throw new SwpException(String.Format(Resources.Swp.DownloadErrorCode, response.StatusCode));
                        }
                    }
                    finally
                    {
                        try
                        {
                            if (response != null)
                                response.Close();
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch (WebException e)
            {
                log.Error("[DownloadOperation] - web exception", e);

                if (e.Status == WebExceptionStatus.ConnectFailure)
                    throw new SwpException(Resources.Swp.Msg_ServerNotAvailable, e);

                using (var httpResponse = e.Response as HttpWebResponse)
                {
                    if (httpResponse != null)
                    {
                        if (httpResponse.StatusCode == HttpStatusCode.ProxyAuthenticationRequired)
                            throw new SwpException(Resources.Swp.Msg_ProxyAuthenticationRequired, e);
                    }
                }

                throw new SwpException(Resources.Swp.DownloadError, e);
            }
            catch (SwpException e)
            {
                log.Error("[DownloadOperation] - swp exception", e);
                throw;
            }
            catch (Exception e)
            {
                log.Error("[DownloadOperation] -  exception", e);
                throw new SwpException(Resources.Swp.DownloadError, e);
            }
            finally
            {
                // m_asyncOp is read and cleared under m_asyncOpJanitor, and the completion is
                // posted through the local copy.
                AsyncOperation asyncOp;
                lock (m_asyncOpJanitor)
                {
                    asyncOp = m_asyncOp;
                    m_asyncOp = null;
                }

                // Covers failures after the path is set, including a throw from DoDownload; a
                // failure before the path is computed leaves destinationFile null and skips this.
                if (!downloadOK && !string.IsNullOrEmpty(destinationFile))
                {
                    try
                    {
                        if (File.Exists(destinationFile))
                            File.Delete(destinationFile);
                    }
                    catch
                    {
                    }
                }

                if (Canceled)
                    asyncOp.PostOperationCompleted(m_onOperationCanceledDelegate, null);
                else
                    asyncOp.PostOperationCompleted(m_onOperationCompletedDelegate, null);
            }
        }

        /// <summary>
        /// Copies the response body to localFile. It succeeds only when the received byte count
        /// equals ContentLength; otherwise, including when ContentLength is -1, the finally block
        /// deletes the file and throws DownloadError, which replaces any exception already escaping
        /// the loop.
        /// </summary>
        private static void DoDownload(HttpWebResponse response, string localFile,
                                AsyncOperation asyncOp, SendOrPostCallback onProgressDelegate)
        {
            long length = response.ContentLength;

            long receivedBytes = 0;
            // Progress is posted about every 1/200 of the length. Example: length 1,000,000 gives
            // progressTick 5,000, so posts happen at 5,000, 10,000 and so on; under 200 bytes,
            // progressTick is 0 and only the initial report is sent.
            long progressTick = length / 200;
            int lastProgressTick = 0;

            try
            {
                asyncOp.Post(onProgressDelegate, new ProgressInfo(length, 0));

                using (var fileStream = new FileStream(localFile, FileMode.Create, FileAccess.Write))
                using (var binaryWriter = new BinaryWriter(fileStream))
                using (var binaryReader = new BinaryReader(response.GetResponseStream()))
                {
                    bool eof;
                    byte[] buffer = new byte[65536];

                    do
                    {
                        try
                        {
                            int read = binaryReader.Read(buffer, 0, 65536);
                            receivedBytes += read;
                            if (read > 0)
                            {
                                binaryWriter.Write(buffer, 0, read);
                            }

                            // Reading stops once the expected length is reached or a read returns
                            // 0 bytes; the finally block then judges the outcome by the total.
                            eof = (receivedBytes == length) || read == 0;

                            if (progressTick > 0 &&
                                receivedBytes >= (lastProgressTick + 1) * progressTick)
                            {
                                // Jumps to the tick reached, so one read crossing several ticks
                                // gives one post. Example: with progressTick 5,000, going from
                                // 4,000 to 69,536 bytes sets lastProgressTick to 13.
                                lastProgressTick = (int)(receivedBytes / progressTick);
                                asyncOp.Post(onProgressDelegate, new ProgressInfo(length, receivedBytes));
                            }
                        }
                        catch (EndOfStreamException)
                        {
                            // Treated as end of data; the length check in the finally block
                            // decides whether the download is complete.
                            eof = true;
                        }
                    } while (!eof);
                }
            }
            finally
            {
                if (receivedBytes != length)
                {
                    try
                    {
                        if (File.Exists(localFile))
                            File.Delete(localFile);
                    }
                    catch
                    {
                    }

                    log.Error("[HandleBinaryStreamHttpResponse] - receivedBytes != length");
                    throw new SwpException(Resources.Swp.DownloadError);
                }
            }
        }

        protected void OnOperationProgress(object operationState)
        {
            // Runs on the context AsyncOperation posts to; the state is the ProgressInfo built in
            // DoDownload.
            ProgressInfo opProgressInfo = (ProgressInfo)operationState;
            if (OperationProgressEvent != null)
                OperationProgressEvent(this, new ProgressEventArgs(opProgressInfo));
        }
    }
}
