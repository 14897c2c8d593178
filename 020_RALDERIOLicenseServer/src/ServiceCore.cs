/*
 * Hosts a network license service on an HttpListener and turns each HTTP request into a call on
 * LicenseDispatcher, answering with HTTP status codes and, for some requests, a serialized body.
 * Start only arms a one-shot timer, whose callback runs Initialize: it sets up logging, builds
 * NetworkLicenseHandler and LicenseDispatcher, and opens the listener with a pool of pending
 * accept calls. Each completed accept runs RequestHandler, which picks a handler from the
 * RequestType header and queues one new accept. A failed listener start is retried by a second
 * timer. Stop closes the listener and dispatcher, then polls flags shared under one lock until
 * in-flight callbacks clear.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using FenroNor.Swp;
using RALDERIO.LicenseServer.Properties;
using log4net;
using log4net.Appender;
using log4net.Layout;
using log4net.Repository.Hierarchy;
using FenroNor.PlantToolsCommon;

namespace RALDERIO.LicenseServer
{
    /// <summary>
    /// Owns the listener, both timers and the license objects for the service lifetime. Start and
    /// Stop are its only public entry points besides the constructor, while its callbacks run on
    /// thread-pool threads.
    /// </summary>
    internal class ServiceCore
    {
        /// <summary>
        /// Set by Stop so that RequestHandler and OnRetryStartTimer return at once; it is read and
        /// written only inside the lock on m_stoppingJanitor. Stop clears it again once no flagged
        /// callback is running, but leaves it set if its wait loop runs out.
        /// </summary>
        private bool m_stopping;
        /// <summary>
        /// Lock object for m_stopping, m_insideRequestHandler and m_insideRetryStart, so Stop and
        /// the callbacks see the three flags consistently.
        /// </summary>
        private readonly object m_stoppingJanitor = new object();
        /// <summary>
        /// Set on entry to RequestHandler and cleared in its finally; Stop polls it to wait for a
        /// running handler.
        /// </summary>
        private bool m_insideRequestHandler;
        /// <summary>
        /// Same role for OnRetryStartTimer, so Stop can wait for a retry that is in the middle of
        /// opening the listener.
        /// </summary>
        private bool m_insideRetryStart;

        //  Timer object for retry start
        private readonly Timer m_retryStartTimer;
        /// <summary>
        /// Delay in milliseconds before a failed StartHttpListener is tried again; the timer is
        /// armed one-shot each time.
        /// </summary>
        private const int RetryStartInterval = 3000;

        //  A timer to simulate the delay we used to have
        private readonly Timer m_serviceStartTimer;
        /// <summary>
        /// Milliseconds between the Start call and the first Initialize.
        /// </summary>
        private const int ServiceStartInterval = 1000;

        /// <summary>
        /// Source of the master license state: Status, MasterSerialNumber, the product and
        /// borrowed-license lists, and the LicenseChanged event that refreshes the dispatcher.
        /// </summary>
        private NetworkLicenseHandler m_networkLicenseHandler;
        //  License management object
        private LicenseDispatcher m_licenseDispatcher;

        //  http server object
        private HttpListener m_httpListener;
        /// <summary>
        /// Number of BeginGetContext calls kept outstanding, which caps how many requests can be
        /// accepted at once; RequestHandler queues one new accept per completed request to keep the
        /// count.
        /// </summary>
        private const int MaxRequestHandlers = 30;
        /// <summary>
        /// The plus sign is HttpListener's strong wildcard, so the prefix binds port 19801 under
        /// the NetworkLicense path for every host name.
        /// </summary>
        private const string HttpListenerAddress = "http://+:19801/NetworkLicense/";
        
        /// <summary>
        /// Shared log4net logger; its output reaches the file only after ConfigureLog has run in
        /// Initialize.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(ServiceCore));

        /// <summary>
        /// Both timers are created without a due time, so neither fires until Start or
        /// StartHttpListener arms it with Change.
        /// </summary>
        public ServiceCore()
        {
            m_retryStartTimer     = new Timer(OnRetryStartTimer);
            m_serviceStartTimer   = new Timer(OnServiceStartTimer);
        }

        //  Start the processing
        public void Start()
        {
            //  Start the dispatcher and http listener after the configured delay
            m_serviceStartTimer.Change(ServiceStartInterval, Timeout.Infinite);
        }

        //  Stop the service
        public void Stop()
        {
            // Order matters: the listener is aborted first so no new contexts arrive, then
            // m_stopping makes late callbacks return early, then the dispatcher is closed and the
            // retry timer disarmed. Every step sits inside a try, so Stop itself does not throw.
            try
            {
                Log.Info("[Stop] - Service STOPPING");

                //  Close the http listener, making sure there are no more clients
                try
                {
                    // If the service start timer has not yet reached StartHttpListener,
                    // m_httpListener is null and this throws; the catch logs it and Stop goes on
                    // with the remaining steps.
                    m_httpListener.Prefixes.Remove(HttpListenerAddress);
                    // After Abort, pending accepts whose RequestHandler runs before m_stopping is
                    // set fail in EndGetContext, and their finally finds IsListening false, so no
                    // replacement accept is queued.
                    m_httpListener.Abort();
                    ((IDisposable)m_httpListener).Dispose();
                }
                catch (Exception ex)
                {
                    Log.Error("[Stop] - exception while closing the listener: ", ex);
                }
                    
                //  Indicate that the server is stopping 
                lock (m_stoppingJanitor)
                {
                    // From here on RequestHandler and OnRetryStartTimer return before touching the
                    // listener.
                    m_stopping = true;
                }

                //  Stop the license server
                if (m_licenseDispatcher != null)
                {
                    m_licenseDispatcher.Close();
                    // Setting the field to null makes a second Stop call skip this close through
                    // the null check above.
                    m_licenseDispatcher = null;
                }

                //  Stop de timer
                m_retryStartTimer.Change(Timeout.Infinite, Timeout.Infinite);

                //  Wait if there are requestHandlers or TimerCallback still running
                for (int i = 0; i < 10; i++)
                {
                    // Polls at most 10 times, 300 ms apart, so Stop waits about 3 seconds at most;
                    // for example, a handler that clears its flag after 500 ms is seen as finished
                    // on the third check, at 600 ms.
                    var waiting = false;

                    lock (m_stoppingJanitor)
                    {
                        if (m_insideRequestHandler || m_insideRetryStart) 
                            waiting = true;
                    }

                    if (waiting)
                    {
                        Log.Debug("[Stop] - wait for the RequestHandler to finish");
                        Thread.Sleep(300);
                    }
                    else
                    {
                        lock (m_stoppingJanitor)
                        {
                            // Reset only when nothing flagged is running; if all 10 checks find a
                            // flag set, m_stopping stays true and later callbacks keep returning
                            // early.
                            m_stopping = false;
                        }
                        break;
                    }
                }

                Log.Info("[Stop] - Service STOPPED");
            }
            catch (Exception ex)
            {
                Log.Error("[Stop] - ex", ex);
            }
        }
        #region Private methods

        /// <summary>
        /// Creates a fresh listener on every call, so a retry never reuses one that failed. After
        /// Start succeeds it queues MaxRequestHandlers accepts, each completing into RequestHandler
        /// on a thread-pool thread.
        /// </summary>
        private void StartHttpListener()
        {
            try
            {
                Log.Debug("[StartHttpListener] - about to start http listener");

                m_httpListener = new HttpListener();
                m_httpListener.Prefixes.Add(HttpListenerAddress);
                m_httpListener.Start();

                for (var i = 0; i < MaxRequestHandlers; i++)
                {
                    // Thirty independent accepts: each completion handles one request, then
                    // RequestHandler queues a replacement.
                    m_httpListener.BeginGetContext(RequestHandler, new object());
                }

                Log.Debug("[StartHttpListener] - http listener started");
            }
            catch (Exception ex)
            {
                // A failure in Add, Start or BeginGetContext lands here; the listener is torn down
                // and a one-shot retry is scheduled.
                Log.Error("[StartHttpListener] - exception: ", ex);
                try
                {
                    // Cleanup errors are swallowed so that the retry timer below is still armed.
                    m_httpListener.Prefixes.Remove(HttpListenerAddress);
                    m_httpListener.Abort();
                    ((IDisposable)m_httpListener).Dispose();
                }
                catch
                {
                }
                // Initiate a new attempt to initialize the service
                m_retryStartTimer.Change(RetryStartInterval, Timeout.Infinite);
            }
        }

        /// <summary>
        /// Runs once, from the service start timer. The initial LicenseUpdate is pushed only when
        /// the master status is Activated; otherwise the dispatcher starts without license data
        /// until LicenseChanged fires. An exception before StartHttpListener is only logged, and no
        /// retry timer is armed for it.
        /// </summary>
        private void Initialize()
        {
            // Written before ConfigureLog adds the file appender.
            Log.Debug("[Initialize] -- enter");

            try
            {
                // Attaches the file appender to the root logger; see ConfigureLog.
                ConfigureLog();

                m_networkLicenseHandler = new NetworkLicenseHandler();
                // OnLicenseUpdated forwards each later license change to the dispatcher.
                m_networkLicenseHandler.LicenseChanged += OnLicenseUpdated;

                m_licenseDispatcher = new LicenseDispatcher(m_networkLicenseHandler);
                if (m_networkLicenseHandler.Status == MasterNwLicenseStatus.Activated)
                {
                    m_licenseDispatcher.LicenseUpdate(m_networkLicenseHandler.NetworkLicensedProducts, 
                                                      m_networkLicenseHandler.BorrowedLicenses);
                }

                // Opened last, so no request can reach a handler before the license handler and
                // dispatcher exist.
                StartHttpListener();
            }
            catch(Exception ex)
            {
                Log.Error("[Initialize] - exception", ex);
            }

            Log.Debug("[Initialize] -- leave");
        }

        /// <summary>
        /// Completion callback for one accept. It registers itself under the lock, ends the accept
        /// to get the context, and dispatches on the RequestType header. In finally it queues one
        /// new accept while the listener is still listening. The handlers close their own
        /// responses, so this method touches the response only through them.
        /// </summary>
        private void RequestHandler(IAsyncResult result)
        {
            lock (m_stoppingJanitor)
            {
                // Returning here skips the finally below, so during a stop no replacement accept
                // is queued and this accept is never ended.
                if (m_stopping) 
                    return;

                m_insideRequestHandler = true;
            }

            try
            {
                // Throws once the listener has been aborted; the outer catch logs it, and the
                // finally finds IsListening false, so this accept chain ends.
                HttpListenerContext context = m_httpListener.EndGetContext(result);

                // Headers.Get returns null when the header is absent.
                string requestType = context.Request.Headers.Get("RequestType");

                PLSRequestType type;
                // The enum's TypeConverter parses the header text into PLSRequestType. A missing
                // or unrecognized value throws and is answered with 400 through
                // HandleUnknownRequest. A numeric string that converts but matches no case reaches
                // the default branch below, which also answers 400.
                try
                {
                    //  For 1.x servers and clients
                    type = (PLSRequestType)TypeDescriptor.GetConverter(typeof(PLSRequestType)).ConvertFrom(requestType);
                }
                catch (Exception ex)
                {
                    Log.Error("[RequestHandler] - request type exception: " + requestType, ex);
                    HandleUnknownRequest(context);
                    // This return still runs the finally, so the accept is queued again.
                    return;
                }

                switch (type)
                {
                    case PLSRequestType.GetLicense:
                        HandleGetLicenseRequest(context);
                        break;

                    case PLSRequestType.ConfirmLicense:
                        HandleConfirmLicenseRequest(context);
                        break;

                    case PLSRequestType.ReleaseLicense:
                        HandleReleaseLicenseRequest(context);
                        break;
                    
                    case PLSRequestType.BorrowLicense:
                        HandleBorrowLicenseRequest(context);
                        break;

                    case PLSRequestType.ReturnBorrowedLicense:
                        HandleReturnBorrowedLicenseRequest(context);
                        break;

                    case PLSRequestType.ConfirmBorrowedLicense:
                        HandleConfirmBorrowedLicenseRequest(context);
                        break;

                    case PLSRequestType.LicenseChangedNotification:
                        HandleLicenseChangedNotification(context);
                        break;

                    case PLSRequestType.GetProductsLicensesStatus:
                        HandleGetProductsLicensesStatus(context);
                        break;
                    case PLSRequestType.GetServiceHostName: 
                        HandleGetServiceHostName(context);
                        break;
                    default:
                        Log.WarnFormat("[HandleUnknownRequest] - {0}", requestType);
                        HandleUnknownRequest(context);
                        break;
                }
                return;
            }
            catch (Exception ex)
            {
                Log.Error("[RequestHandler] - exception: ", ex);
                return;
            }
            finally 
            {
                // Create a recursive call to RequestHandler to make sure there are always 
                // MaxRequestHandlers requests queued in HttpListener.
                try
                {
                    // IsListening is false after Stop or after a failed start, which ends this
                    // chain instead of throwing.
                    if (m_httpListener.IsListening)
                    {
                        // Keeps the pool of pending accepts at MaxRequestHandlers: one completed,
                        // one queued.
                        m_httpListener.BeginGetContext(RequestHandler, new object());
                    }
                }
                catch (Exception ex)
                {
                    Log.Error("[RequestHandler] - exception2: ", ex);
                }

                lock (m_stoppingJanitor)
                {
                    // Cleared even when the handler threw, so Stop's wait loop does not keep
                    // waiting on a failed request.
                    m_insideRequestHandler = false;
                }
            }
        }

        /// <summary>
        /// Takes license data from the body and hands it to
        /// NetworkLicenseHandler.MergeLicenseDataFromMonitorApp. An unparsable body gets 400. The
        /// 200 status is set before the merge, so if the merge throws the error is only logged and
        /// the client still receives 200 when the finally closes the response.
        /// </summary>
        private void HandleLicenseChangedNotification(HttpListenerContext context)
        {
            try
            {
                LicenseChangedNotificationPLSRequest pLSRequest;
                try
                {
                    //  Read body request to a string
                    using (var sr = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                    {
                        string bodyRequest = sr.ReadToEnd();
                        pLSRequest = new LicenseChangedNotificationPLSRequest(bodyRequest);
                    }
                }
                catch(Exception ex)
                {
                    Log.Error("[HandleGetLicenseRequest] - exception: ", ex);
                    context.Response.StatusCode = (int)HttpStatusCode.BadRequest;
                    return;
                }

                //  Set content type (by default the same of the request)
                context.Response.ContentType     = "text/html";
                //  Set the Content Encoding to UTF8
                context.Response.ContentEncoding = Encoding.UTF8; 

                context.Response.StatusCode = (int)HttpStatusCode.OK;

                m_networkLicenseHandler.MergeLicenseDataFromMonitorApp(pLSRequest.LicenseData);

                return;
            }
            catch (Exception ex)
            {
                Log.Error("[HandleLicenseChangedNotification] - exception: ", ex);
                return;
            }
            finally
            {
                try
                {
                    // Closing sends the status set above; only the response is closed because
                    // nothing is written to the output stream.
                    context.Response.Close();
                }
                catch
                {
                }
            }
        }


        /// <summary>
        /// Reports the master serial number, the master status and the per-product license info
        /// from the dispatcher, serialized in the format chosen by the RequestVersion header. It
        /// answers whatever the master status is, unlike the get and borrow handlers.
        /// </summary>
        private void HandleGetProductsLicensesStatus(HttpListenerContext context)
        {
            try
            {
                // Defaults to 1.0 when the header is missing or not a number; see
                // GetRequestVersion.
                PLSRequestVersion version = GetRequestVersion(context);

                context.Response.ContentType     = "text/html";
                context.Response.ContentEncoding = Encoding.UTF8; 

                context.Response.StatusCode = (int)HttpStatusCode.OK;

                List<NetworkLicenseProductInfo> productsLicensesInfo = m_licenseDispatcher.GetProductsLicensesInfo();

                //  Build response
                var plsResponse = new GetProductsLicensesStatusPLSResponse(version, 
                                                                           m_networkLicenseHandler.MasterSerialNumber,
                                                                           m_networkLicenseHandler.Status,
                                                                           productsLicensesInfo);

                // Serializing for the debug log is guarded on its own, so a failure there cannot
                // stop the real write below; the body is serialized a second time for the
                // response.
                try
                {
                    Log.Debug("[HandleGetProductsLicensesStatus]: " + plsResponse.GetAsString());
                }
                catch(Exception)
                {
                    // Do nothing with this exception
                }

                // Disposing the writer also closes the response stream; the finally closes it
                // again inside its own try.
                using (var sw = new StreamWriter(context.Response.OutputStream, Encoding.UTF8))
                {
                    sw.Write(plsResponse.GetAsString());
                    sw.Flush();
                    sw.Close();
                }

                return;
            }
            catch (Exception ex)
            {
                Log.Error("[HandleGetProductsLicensesStatus] - exception: ", ex);
                context.Response.StatusCode = (int)HttpStatusCode.InternalServerError;
                context.Response.StatusDescription = ExceptionTraceHelper.GetExceptionMessages(ex, ".", 2);
                return;
            }
            finally
            {
                try
                {
                    context.Response.OutputStream.Close();
                    context.Response.Close();
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Static because it needs no license state: it answers 200 with this machine's DNS host
        /// name wrapped in GetServiceHostNamePLSResponse.
        /// </summary>
        private static void HandleGetServiceHostName(HttpListenerContext context)
        {
            try
            {
                string hostName = Dns.GetHostName();
                Log.DebugFormat("[HandleGetServiceHostName] - HostName: {0}", hostName);

                //  Set content type (by default the same of the request)
                context.Response.ContentType     = "text/html";
                //  Set the Content Encoding to UTF8
                context.Response.ContentEncoding = Encoding.UTF8;

                context.Response.StatusCode = (int)HttpStatusCode.OK;
                var plsResponse = new GetServiceHostNamePLSResponse(hostName);

                using (var sw = new StreamWriter(context.Response.OutputStream, Encoding.UTF8))
                {
                    sw.Write(plsResponse.GetAsString());
                    sw.Flush();
                    sw.Close();
                }

                return;
            }
            catch (Exception ex)
            {
                Log.Error("[HandleGetServiceHostName] - exception: ", ex);
                context.Response.StatusCode = (int)HttpStatusCode.InternalServerError;
                context.Response.StatusDescription = ExceptionTraceHelper.GetExceptionMessages(ex, ".", 2);
                return;
            }
            finally
            {
                try
                {
                    context.Response.OutputStream.Close();
                    context.Response.Close();
                }
                catch
                {
                }
            }
        }


        /// <summary>
        /// Answers 400 with no body. It has no try of its own, so an exception here is logged by
        /// the catch in RequestHandler.
        /// </summary>
        private static void HandleUnknownRequest(HttpListenerContext context)
        {
            //  Set content type (by default the same of the request)
            context.Response.ContentType     = "text/html";
            //  Set the Content Encoding to UTF8
            context.Response.ContentEncoding = Encoding.UTF8; 

            context.Response.StatusCode = (int)HttpStatusCode.BadRequest;

            context.Response.Close();
        }

        /// <summary>
        /// Grants one license for the product named in the body. The caller is identified by its
        /// remote endpoint plus the CurrentVersion, UserName and MachineName headers, any of which
        /// may be null when absent. The dispatcher returns the product key through its out
        /// parameter. Only Available produces a body; the other outcomes are signalled by status
        /// code alone.
        /// </summary>
        private void HandleGetLicenseRequest(HttpListenerContext context)
        {
            try
            {                
                GetLicensePLSRequest pLSRequest;
                string currentVersion = null;
                string userName       = null;
                string machineName    = null;
                try
                {
                    //  Read body request to a string
                    using (var sr = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                    {
                        // The whole body is read before parsing; a parse failure yields 400, and
                        // the finally still closes the response.
                        string bodyRequest = sr.ReadToEnd();
                        pLSRequest = new GetLicensePLSRequest(bodyRequest);
                    }
                    
                    //  Read the header parameters
                    currentVersion = context.Request.Headers.Get("CurrentVersion");
                    userName       = context.Request.Headers.Get("UserName");
                    machineName    = context.Request.Headers.Get("MachineName");
                }        
                catch(Exception ex)
                {
                    Log.Error("[HandleGetLicenseRequest] - exception: ", ex);
                    context.Response.StatusCode = (int)HttpStatusCode.BadRequest;
                    return;
                }

                // While the master is in one of these three states, every grant is refused with
                // the custom status 239 before the dispatcher is asked. Like 230 to 242 below, it
                // is a code of this protocol, not a standard HTTP status.
                if (m_networkLicenseHandler.Status == MasterNwLicenseStatus.ServerHasDuplicatedLicenses
                 || m_networkLicenseHandler.Status == MasterNwLicenseStatus.LicenseHasDifferentDongles
                 || m_networkLicenseHandler.Status == MasterNwLicenseStatus.ExpiredLicense)
                {
                    context.Response.StatusCode = 239;
                    return;
                }

                // The client's IP endpoint is passed to the dispatcher along with the names.
                IPEndPoint requestor = context.Request.RemoteEndPoint;
                string productKey;
                LicenseAvailability available = m_licenseDispatcher.GetLicense(requestor, pLSRequest.ProductName, currentVersion, userName, machineName, out productKey);

                //  Set content type (by default the same of the request)
                context.Response.ContentType     = "text/html";
                //  Set the Content Encoding to UTF8
                context.Response.ContentEncoding = Encoding.UTF8; 

                // Status mapping shared with the confirm and borrow handlers: 230 not available
                // for the product, 231 all used, 242 version not licensed. Confirmed, NewAvailable
                // and ProductHasNoLicensesToBorrow fall to 500 here.
                switch(available)
                {
                    case LicenseAvailability.Available:
                        context.Response.StatusCode = (int)HttpStatusCode.OK;
                        // The body carries the granted product key and the master serial number.
                        var plsResponse = new GetLicensePLSResponse(productKey, m_networkLicenseHandler.MasterSerialNumber);
                        using (var sw = new StreamWriter(context.Response.OutputStream, Encoding.UTF8))
                        {
                            sw.Write(plsResponse.GetAsString());
                            sw.Flush();
                            sw.Close();
                        }
                        break;
                    case LicenseAvailability.AllUsed:
                        context.Response.StatusCode = 231;
                        break;
                    case LicenseAvailability.NotAvailableForProduct:
                        context.Response.StatusCode = 230;
                        break;
                    case LicenseAvailability.ProductVersionNotLicensed:
                        context.Response.StatusCode = 242;
                        break;
                    default:
                        context.Response.StatusCode = (int)HttpStatusCode.InternalServerError; // 500
                        break;
                }

                return;
            }
            catch(Exception ex)
            {
                Log.Error("[HandleGetLicenseRequest] - exception: ", ex);
                context.Response.StatusCode        = (int)HttpStatusCode.InternalServerError;
                context.Response.StatusDescription = ExceptionTraceHelper.GetExceptionMessages(ex, ".", 2);
                return;
            }
            finally
            {
                try
                {
                    context.Response.OutputStream.Close();
                    context.Response.Close();
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Gives back a granted license named in the body for the calling endpoint. There is no
        /// master status check and no result from the dispatcher, so any parsed request gets 200
        /// unless ReleaseLicense throws, which gives 500.
        /// </summary>
        private void HandleReleaseLicenseRequest(HttpListenerContext context)
        {
            try
            {                
                ReleaseLicensePLSRequest pLSRequest;
                try
                {
                    //  Read body request to a string
                    using (var sr = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                    {
                        string bodyRequest = sr.ReadToEnd();
                        pLSRequest = new ReleaseLicensePLSRequest(bodyRequest);
                    }
                }        
                catch(Exception ex)
                {
                    Log.Error("[HandleReleaseLicenseRequest] - exception: ", ex);
                    context.Response.StatusCode = (int)HttpStatusCode.BadRequest;
                    return;
                }

                IPEndPoint requestor = context.Request.RemoteEndPoint;
                m_licenseDispatcher.ReleaseLicense(requestor, pLSRequest.ProductName, pLSRequest.License);

                //  Set content type (by default the same of the request)
                context.Response.ContentType     = "text/html";
                //  Set the Content Encoding to UTF8
                context.Response.ContentEncoding = Encoding.UTF8; 

                context.Response.StatusCode = (int)HttpStatusCode.OK;
                
                return;
            }
            catch(Exception ex)
            {
                Log.Error("[HandleReleaseLicenseRequest] - exception: ", ex);
                context.Response.StatusCode        = (int)HttpStatusCode.InternalServerError;
                context.Response.StatusDescription = ExceptionTraceHelper.GetExceptionMessages(ex, ".", 2);
                return;
            }
            finally
            {
                try
                {
                    // Only the response is closed because no body is written.
                    context.Response.Close();
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Asks the dispatcher whether a license the client already holds, sent in the body, still
        /// holds for the given version, user and machine. Confirmed gives 200 with no body;
        /// NewAvailable gives the custom status 232 with a body carrying the replacement license
        /// from the out parameter and the master serial number. No master status check runs before
        /// the dispatcher here.
        /// </summary>
        private void HandleConfirmLicenseRequest(HttpListenerContext context)
        {
            try
            {                
                ConfirmLicensePLSRequest pLSRequest;
                string currentVersion = null;
                string userName       = null;
                string machineName    = null;
                try
                {
                    //  Read body request to a string
                    using (var sr = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                    {
                        string bodyRequest = sr.ReadToEnd();
                        pLSRequest = new ConfirmLicensePLSRequest(bodyRequest);
                    }
                    
                    //  Read the header parameters
                    currentVersion = context.Request.Headers.Get("CurrentVersion");
                    userName       = context.Request.Headers.Get("UserName");
                    machineName    = context.Request.Headers.Get("MachineName");
                }        
                catch(Exception ex)
                {
                    Log.Error("[HandleGetLicenseRequest] - exception: ", ex);
                    context.Response.StatusCode = (int)HttpStatusCode.BadRequest;
                    return;
                }

                IPEndPoint requestor = context.Request.RemoteEndPoint;
                string newLicense;
                LicenseAvailability confirmed = m_licenseDispatcher.ConfirmLicense(requestor, pLSRequest.ProductName, pLSRequest.License, currentVersion, userName, machineName, out newLicense);

                //  Set content type (by default the same of the request)
                context.Response.ContentType     = "text/html";
                //  Set the Content Encoding to UTF8
                context.Response.ContentEncoding = Encoding.UTF8; 

                // Available is not listed in this switch and falls to 500, like any other unlisted
                // value.
                switch(confirmed)
                {
                    case LicenseAvailability.AllUsed:
                        context.Response.StatusCode = 231;
                        break;
                    case LicenseAvailability.NotAvailableForProduct:
                        context.Response.StatusCode = 230;
                        break;
                    case LicenseAvailability.ProductVersionNotLicensed:
                        context.Response.StatusCode = 242;
                        break;
                    case LicenseAvailability.Confirmed:
                        context.Response.StatusCode = (int)HttpStatusCode.OK;
                        break;
                    case LicenseAvailability.NewAvailable:
                        context.Response.StatusCode = 232;
                        // newLicense is read only on this branch; the other branches ignore it.
                        var plsResponse = new ConfirmLicensePLSResponse(newLicense, m_networkLicenseHandler.MasterSerialNumber);
                        using (var sw = new StreamWriter(context.Response.OutputStream, Encoding.UTF8))
                        {
                            sw.Write(plsResponse.GetAsString());
                            sw.Flush();
                            sw.Close();
                        }
                        break;
                    default:
                        context.Response.StatusCode = (int)HttpStatusCode.InternalServerError; // 500
                        break;
                }
                return;
            }
            catch(Exception ex)
            {
                Log.Error("[HandleConfirmLicenseRequest] - exception: ", ex);
                context.Response.StatusCode        = (int)HttpStatusCode.InternalServerError;
                context.Response.StatusDescription = ExceptionTraceHelper.GetExceptionMessages(ex, ".", 2);
                return;
            }
            finally
            {
                try
                {
                    context.Response.OutputStream.Close();
                    context.Response.Close();
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Lends a license to a machine and user that are both taken from the body rather than from
        /// headers; only CurrentVersion comes from a header. On success the body carries the
        /// borrowed serial number, the master serial number, the start and end dates and the
        /// optional version range. ProductHasNoLicensesToBorrow gets the custom status 241.
        /// </summary>
        private void HandleBorrowLicenseRequest(HttpListenerContext context)
        {
            try
            {
                BorrowLicensePLSRequest pLSRequest;
                string currentVersion = null;
                try
                {
                    //  Read body request to a string
                    using (var sr = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                    {
                        string bodyRequest = sr.ReadToEnd();
                        pLSRequest = new BorrowLicensePLSRequest(bodyRequest);
                    }

                    //  Read the header parameter
                    currentVersion = context.Request.Headers.Get("CurrentVersion");
                }        
                catch(Exception ex)
                {
                    Log.Error("[HandleBorrowLicenseRequest] - exception: ", ex);
                    context.Response.StatusCode = (int)HttpStatusCode.BadRequest;
                    return;
                }

                if (m_networkLicenseHandler.Status == MasterNwLicenseStatus.ServerHasDuplicatedLicenses
                 || m_networkLicenseHandler.Status == MasterNwLicenseStatus.LicenseHasDifferentDongles
                 || m_networkLicenseHandler.Status == MasterNwLicenseStatus.ExpiredLicense)
                {
                    context.Response.StatusCode = 239;
                    return;
                }

                IPEndPoint requestor = context.Request.RemoteEndPoint;
                BorrowedLicense borrowedLicense;
                LicenseAvailability available = m_licenseDispatcher.BorrowLicense(requestor, pLSRequest.ProductName, 
                                                                                  pLSRequest.MachineName, pLSRequest.UserName, 
                                                                                  currentVersion, out borrowedLicense);

                //  Set content type (by default the same of the request)
                context.Response.ContentType     = "text/html";
                //  Set the Content Encoding to UTF8
                context.Response.ContentEncoding = Encoding.UTF8; 

                switch(available)
                {
                    case LicenseAvailability.Available:
                        context.Response.StatusCode = (int)HttpStatusCode.OK;

                        // A borrowed license without a VersionsInterval sends all four version
                        // fields as null instead of throwing.
                        string lowestVersion            = borrowedLicense.VersionsInterval == null ? null : borrowedLicense.VersionsInterval.LowestVersion;
                        string highestVersion           = borrowedLicense.VersionsInterval == null ? null : borrowedLicense.VersionsInterval.HighestVersion;
                        string lowestVersionDescription = borrowedLicense.VersionsInterval == null ? null : borrowedLicense.VersionsInterval.LowestVersionDescription;
                        string highestVersionDescription= borrowedLicense.VersionsInterval == null ? null : borrowedLicense.VersionsInterval.HighestVersionDescription;

                        var plsResponse = new BorrowLicensePLSResponse(borrowedLicense.LicenseSN, 
                                                                       m_networkLicenseHandler.MasterSerialNumber,
                                                                       borrowedLicense.StartDate, 
                                                                       borrowedLicense.EndDate,
                                                                       lowestVersion,
                                                                       highestVersion,
                                                                       lowestVersionDescription,
                                                                       highestVersionDescription);
                        using (var sw = new StreamWriter(context.Response.OutputStream, Encoding.UTF8))
                        {
                            sw.Write(plsResponse.GetAsString());
                            sw.Flush();
                            sw.Close();
                        }
                        break;
                    case LicenseAvailability.AllUsed:
                        context.Response.StatusCode = 231;
                        break;
                    case LicenseAvailability.NotAvailableForProduct:
                        context.Response.StatusCode = 230;
                        break;
                    case LicenseAvailability.ProductVersionNotLicensed:
                        context.Response.StatusCode = 242;
                        break;
                    case LicenseAvailability.ProductHasNoLicensesToBorrow:
                        context.Response.StatusCode = 241;
                        break;
                    default:
                        context.Response.StatusCode = (int)HttpStatusCode.InternalServerError; // 500
                        break;
                }

                return;
            }
            catch(Exception ex)
            {
                Log.Error("[HandleBorrowLicenseRequest] - exception: ", ex);
                context.Response.StatusCode        = (int)HttpStatusCode.InternalServerError;
                context.Response.StatusDescription = ExceptionTraceHelper.GetExceptionMessages(ex, ".", 2);
                return;
            }
            finally
            {
                try
                {
                    context.Response.OutputStream.Close();
                    context.Response.Close();
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Returns a borrowed license identified by product, machine, user and serial number. Both
        /// Ok and InvalidSN answer 200, so returning a license the dispatcher does not find still
        /// looks like success to the client; only an exception gives 500.
        /// </summary>
        private void HandleReturnBorrowedLicenseRequest(HttpListenerContext context)
        {
            try
            {
                ReturnBorrowedLicensePLSRequest pLSRequest;
                try
                {
                    //  Read body request to a string
                    using (var sr = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                    {
                        string bodyRequest = sr.ReadToEnd();
                        pLSRequest = new ReturnBorrowedLicensePLSRequest(bodyRequest);
                    }
                }
                catch(Exception ex)
                {
                    Log.Error("[HandleReturnBorrowedLicenseRequest] - exception: ", ex);
                    context.Response.StatusCode = (int)HttpStatusCode.BadRequest;
                    return;
                }

                // Even a return is refused with 239 while the master is in one of these states.
                if (m_networkLicenseHandler.Status == MasterNwLicenseStatus.ServerHasDuplicatedLicenses
                 || m_networkLicenseHandler.Status == MasterNwLicenseStatus.LicenseHasDifferentDongles
                 || m_networkLicenseHandler.Status == MasterNwLicenseStatus.ExpiredLicense)
                {
                    context.Response.StatusCode = 239;
                    return;
                }

                IPEndPoint requestor = context.Request.RemoteEndPoint;
                BorrowedLicenseStatus status = m_licenseDispatcher.ReturnBorrowedLicense(requestor, pLSRequest.ProductName, 
                                                                                         pLSRequest.MachineName, pLSRequest.UserName, 
                                                                                         pLSRequest.LicenseSN);

                //  Set content type (by default the same of the request)
                context.Response.ContentType     = "text/html";
                //  Set the Content Encoding to UTF8
                context.Response.ContentEncoding = Encoding.UTF8; 

                switch(status)
                {
                    case BorrowedLicenseStatus.InvalidSN:
                    case BorrowedLicenseStatus.Ok:
                        context.Response.StatusCode = (int)HttpStatusCode.OK;
                        break;
                    default:
                        context.Response.StatusCode = (int)HttpStatusCode.InternalServerError; // 500
                        break;
                }
                
                return;
            }
            catch (Exception ex)
            {
                Log.Error("[HandleReturnBorrowedLicenseRequest] - exception: ", ex);
                context.Response.StatusCode        = (int)HttpStatusCode.InternalServerError;
                context.Response.StatusDescription = ExceptionTraceHelper.GetExceptionMessages(ex, ".", 2);
                return;
            }
            finally
            {
                try
                {
                    context.Response.OutputStream.Close();
                    context.Response.Close();
                }
                catch
                {
                }
            }
        }
        
        /// <summary>
        /// Asks the dispatcher whether a borrowed license is still on record for the product,
        /// machine, user and serial number. Unlike the return handler, InvalidSN is reported with
        /// the custom status 240. No body is written, so the finally only closes the response.
        /// </summary>
        private void HandleConfirmBorrowedLicenseRequest(HttpListenerContext context)
        {
            try
            {
                ConfirmBorrowedLicensePLSRequest pLSRequest;
                try
                {
                    //  Read body request to a string
                    using (var sr = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                    {
                        string bodyRequest = sr.ReadToEnd();
                        pLSRequest = new ConfirmBorrowedLicensePLSRequest(bodyRequest);
                    }
                }
                catch(Exception ex)
                {
                    Log.Error("[HandleConfirmBorrowedLicenseRequest] - exception: ", ex);
                    context.Response.StatusCode = (int)HttpStatusCode.BadRequest;
                    return;
                }
                
                if (m_networkLicenseHandler.Status == MasterNwLicenseStatus.ServerHasDuplicatedLicenses
                 || m_networkLicenseHandler.Status == MasterNwLicenseStatus.LicenseHasDifferentDongles
                 || m_networkLicenseHandler.Status == MasterNwLicenseStatus.ExpiredLicense)
                {
                    context.Response.StatusCode = 239;
                    return;
                }

                IPEndPoint requestor = context.Request.RemoteEndPoint;
                BorrowedLicenseStatus status = m_licenseDispatcher.ConfirmBorrowedLicense(requestor, pLSRequest.ProductName, 
                                                                                          pLSRequest.MachineName, pLSRequest.UserName, 
                                                                                          pLSRequest.LicenseSN);

                //  Set content type (by default the same of the request)
                context.Response.ContentType     = "text/html";
                //  Set the Content Encoding to UTF8
                context.Response.ContentEncoding = Encoding.UTF8; 

                switch(status)
                {
                    case BorrowedLicenseStatus.Ok:
                        context.Response.StatusCode = (int)HttpStatusCode.OK;

                        break;
                    case BorrowedLicenseStatus.InvalidSN:
                        context.Response.StatusCode = 240;
                        break;
                    default:
                        context.Response.StatusCode = (int)HttpStatusCode.InternalServerError; // 500
                        break;
                }
                
                return;
            }
            catch (Exception ex)
            {
                Log.Error("[HandleConfirmBorrowedLicenseRequest] - exception: ", ex);
                context.Response.StatusCode        = (int)HttpStatusCode.InternalServerError;
                context.Response.StatusDescription = ExceptionTraceHelper.GetExceptionMessages(ex, ".", 2);
                return;
            }
            finally
            {
                try
                {
                    context.Response.Close();
                }
                catch
                {
                }
            }
        }
        
        /// <summary>
        /// Reads the RequestVersion header as a decimal integer and casts it to PLSRequestVersion.
        /// A missing, empty or non-numeric header keeps Request_1_0; a number such as 2 is cast as
        /// it is, whether or not the enum defines that value.
        /// </summary>
        private static PLSRequestVersion GetRequestVersion(HttpListenerContext context)
        {
            // Set version to the default -> 1.0
            var version = PLSRequestVersion.Request_1_0;
            string header = context.Request.Headers.Get("RequestVersion");
            int versionNumber;
            
            if (!string.IsNullOrEmpty(header) && Int32.TryParse(header, out versionNumber))
            {
                try
                {
                    version = (PLSRequestVersion) versionNumber;
                }
                catch(Exception ex)
                {
                    Log.Error("[GetRequestVersion] - version not valid", ex);
                }
            }

            return version;
        }

        /// <summary>
        /// Builds a size-rolling file appender under the common application data folder. With
        /// AppendToFile false, an existing Log.txt is not appended to when the appender starts. At
        /// 1MB the file rolls to numbered backups, at most 10 kept, while StaticLogFileName keeps
        /// the active file named Log.txt.
        /// </summary>
        private static RollingFileAppender GetFileAppender()
        {
            //  Set up a simple file appender.
            var fileAppender = new RollingFileAppender {Name = "File", AppendToFile = false};
            string commonApplicationDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
            string fullPath = Path.Combine(commonApplicationDataPath, @"RALDERIO\CyvoRa\Log\Log.txt");
            fileAppender.File            = fullPath;
            fileAppender.RollingStyle    = RollingFileAppender.RollingMode.Size;
            fileAppender.MaxSizeRollBackups = 10;
            fileAppender.MaximumFileSize     = "1MB";
            fileAppender.StaticLogFileName   = true;
            // Each line holds the level padded to 6, a timestamp with milliseconds, the last four
            // segments of the logger name padded to 50, the thread in brackets, then the message.
            fileAppender.Layout          = new PatternLayout("%-6p %d{dd/MM/yyyy HH:mm:ss,fff}  %-50c{4} ==>  [%t] %m%n");
            fileAppender.Threshold = log4net.Core.Level.All;
            // log4net applies the properties set above only when ActivateOptions runs, so it must
            // come last.
            fileAppender.ActivateOptions();

            return fileAppender;
        }

        /// <summary>
        /// Adds the file appender to the root logger of the default repository in code and marks
        /// the repository configured, so that the static Log fields start writing. Errors go to the
        /// console because no log output exists yet. Each call adds one more appender; Initialize
        /// is its only caller.
        /// </summary>
        private static void ConfigureLog()
        {
            try
            {
                // The cast expects log4net's default Hierarchy repository; any other type throws
                // and is reported by the catch.
                var hierarchy = (Hierarchy) LogManager.GetRepository();
                
                Logger root   = hierarchy.Root;
                var fileLogAppender = GetFileAppender();

                root.AddAppender(fileLogAppender);

                root.Repository.Configured = true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }
        }
        #endregion

        /// <summary>
        /// Fires once, one second after Start, on a thread-pool thread; Start returns without
        /// waiting for it.
        /// </summary>
        private void OnServiceStartTimer(Object sender)
        {
            Initialize();
        }

        /// <summary>
        /// Retries the listener start that StartHttpListener scheduled. It returns under the lock
        /// when stopping and otherwise flags itself so Stop can wait. If StartHttpListener fails
        /// again it arms the timer again, so retries repeat every 3 seconds until the listener
        /// opens.
        /// </summary>
        private void OnRetryStartTimer(object sender)
        {
            Log.Debug("[OnRetryStartTimer] -- enter");

            lock (m_stoppingJanitor)
            {
                if (m_stopping)
                {
                    Log.Debug("[OnRetryStartTimer] -- leave on stopping");
                    return;
                }

                m_insideRetryStart = true;
            }

            try
            {
                StartHttpListener();
            }
            finally
            {
                lock (m_stoppingJanitor)
                {
                    m_insideRetryStart = false;
                }

                Log.Debug("[OnRetryStartTimer] -- leave");
            }

        }

        /// <summary>
        /// Handler for NetworkLicenseHandler.LicenseChanged: it passes the current product list and
        /// borrowed licenses to the dispatcher, the same call Initialize makes for an activated
        /// master.
        /// </summary>
        private void OnLicenseUpdated(object sender, EventArgs e)
        {
            Log.Debug("[OnLicenseUpdated]");
            m_licenseDispatcher.LicenseUpdate(m_networkLicenseHandler.NetworkLicensedProducts, 
                                              m_networkLicenseHandler.BorrowedLicenses);
        }
    }
}
