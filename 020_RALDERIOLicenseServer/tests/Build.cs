/*
 * Helpers that build licence data, a handler and a dispatcher in memory, plus a running
 * ServiceCore for the HTTP tests. Data wraps ProductData from Product into an activated master
 * licence. Handler skips the handler's constructor and sets only its data and lock fields by
 * reflection. Dispatcher wires LicenseChanged to LicenseUpdate and then pushes the current lists
 * once. Seats, Field and Set reach private state so tests can age seats and inspect what the
 * dispatcher holds. Server repeats the same wiring inside a ServiceCore and starts its listener,
 * and Send posts raw requests and returns the status code even for error responses.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using FenroNor.Swp;

namespace RALDERIO.LicenseServer.Tests
{
    /// <summary>
    /// Licence data built in code. The service reads it from license.lic, which needs the redacted
    /// keys (LicenceFileTests shows the refusal), so the handler is made here without its
    /// constructor and handed the data; everything after that runs through the service's code.
    /// </summary>
    internal static class Build
    {
        /// <summary>
        /// Application name that Borrowed and Get always use, so a test asking for any other
        /// product calls GetLicense directly.
        /// </summary>
        public const string App = "ProductA";
        /// <summary>
        /// Serial number on every master licence made by Data; the HTTP tests expect it echoed back
        /// in responses.
        /// </summary>
        public const string MasterSN = "MASTER-SN";

        /// <summary>
        /// Passes lowest and highest twice to the ProductData constructor, so both pairs of version
        /// bounds it takes get the same values; the last argument is always null.
        /// </summary>
        public static ProductData Product(string name, int count, DateTime? rentalStart = null, DateTime? rentalEnd = null,
                                          string lowest = null, string highest = null)
        {
            return new ProductData(name, count, rentalStart, rentalEnd, lowest, highest, lowest, highest, null);
        }

        /// <summary>
        /// Start is six months before end, the same span BorrowLicense gives a new loan in the
        /// tests; machine and user are fixed.
        /// </summary>
        public static BorrowedLicense Borrowed(string sn, DateTime end, string version = null)
        {
            return new BorrowedLicense(App, sn, "machine", "user", end.AddMonths(-6), end, version, null);
        }

        /// <summary>
        /// Products are copied into a new list, so the params array stays separate from the data;
        /// HttpTests overwrites Status afterwards to see requests refused.
        /// </summary>
        public static MasterNetworkLicenseData Data(params ProductData[] products)
        {
            return new MasterNetworkLicenseData
            {
                SerialNumber = MasterSN,
                Status = MasterNwLicenseStatus.Activated,
                Products = new List<ProductData>(products)
            };
        }

        public static NetworkLicenseHandler Handler(MasterNetworkLicenseData data)
        {
            // GetUninitializedObject runs no constructor and no field initializer, so every field
            // starts null or zero; the locker therefore needs its own fresh object.
            var handler = (NetworkLicenseHandler)FormatterServices.GetUninitializedObject(typeof(NetworkLicenseHandler));
            Set(handler, "m_networkLicenseData", data);
            Set(handler, "m_networkLicenseDataLocker", new object());
            return handler;
        }

        /// <summary>Joined as ServiceCore.Initialize and OnLicenseUpdated join them.</summary>
        public static LicenseDispatcher Dispatcher(NetworkLicenseHandler handler)
        {
            var dispatcher = new LicenseDispatcher(handler);
            // Subscribed before the first push, so any later LicenseChanged feeds the dispatcher
            // the handler's current products and borrowed licences again.
            handler.LicenseChanged += (s, e) => dispatcher.LicenseUpdate(handler.NetworkLicensedProducts, handler.BorrowedLicenses);
            // First feed; the event only covers changes made after this point.
            dispatcher.LicenseUpdate(handler.NetworkLicensedProducts, handler.BorrowedLicenses);
            return dispatcher;
        }

        /// <summary>
        /// Shortcut for tests that never need the handler itself.
        /// </summary>
        public static LicenseDispatcher Dispatcher(params ProductData[] products)
        {
            return Dispatcher(Handler(Data(products)));
        }

        /// <summary>
        /// Client n is 10.0.0.n; seats are counted per address, so Client(1, 50001) shares
        /// Client(1)'s seat.
        /// </summary>
        public static IPEndPoint Client(int n, int port = 50000)
        {
            return new IPEndPoint(IPAddress.Parse("10.0.0." + n), port);
        }

        /// <summary>
        /// Extension for the common call: product App, fixed user and machine, and the granted id
        /// thrown away.
        /// </summary>
        public static LicenseAvailability Get(this LicenseDispatcher d, IPEndPoint client, string version = null)
        {
            string id;
            return d.GetLicense(client, App, version, "user", "machine", out id);
        }

        /// <summary>Every seat the dispatcher holds, to set back their last confirmation.</summary>
        public static IEnumerable<ClientLicense> Seats(LicenseDispatcher d)
        {
            // Walks three private levels: the dispatcher's products, each product's subset
            // handlers, and each handler's ClientLicenses, read by reflection because the handlers
            // are held as object. Results are yielded lazily, as the lists stand while
            // enumerating.
            foreach (ProductLicense product in (List<ProductLicense>)Field(d, "_availableLicenses"))
                foreach (object handler in (System.Collections.IEnumerable)Field(product, "_subsetHandlers"))
                    foreach (ClientLicense seat in (List<ClientLicense>)handler.GetType().GetProperty("ClientLicenses").GetValue(handler))
                        yield return seat;
        }

        public static void ConfirmedSecondsAgo(ClientLicense seat, int seconds)
        {
            // Stores local time minus the given seconds as ticks; with the ten-second limit tested
            // in DispatcherTests, 9 leaves a seat live and 11 expires it.
            Set(seat, "m_lastConfirmTime", DateTime.Now.AddSeconds(-seconds).Ticks);
        }

        public static object Field(object o, string name)
        {
            // Finds only instance non-public fields visible on the runtime type, so private fields
            // of a base class are not found; a missing name yields null and the GetValue call then
            // throws.
            return o.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(o);
        }

        public static void Set(object o, string name, object value)
        {
            o.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).SetValue(o, value);
        }
    }

    /// <summary>
    /// ServiceCore with its listener on :19801 and the handler and dispatcher set as Initialize
    /// sets them, but with data built in the test.
    /// </summary>
    internal sealed class Server : IDisposable
    {
        /// <summary>
        /// Initialize is never called on this core; the fields it would fill are set below by
        /// reflection.
        /// </summary>
        private readonly ServiceCore m_core = new ServiceCore();
        public readonly NetworkLicenseHandler Handler;

        public Server(MasterNetworkLicenseData data)
        {
            Handler = Build.Handler(data);
            Build.Set(m_core, "m_networkLicenseHandler", Handler);
            // OnLicenseUpdated is private, so the delegate is bound by name; without this, a
            // licence change would not reach the dispatcher stored below.
            Handler.LicenseChanged += (EventHandler<EventArgs>)Delegate.CreateDelegate(typeof(EventHandler<EventArgs>), m_core, "OnLicenseUpdated");
            var dispatcher = new LicenseDispatcher(Handler);
            Build.Set(m_core, "m_licenseDispatcher", dispatcher);
            // First feed of the dispatcher, as in Build.Dispatcher.
            dispatcher.LicenseUpdate(Handler.NetworkLicensedProducts, Handler.BorrowedLicenses);
            // StartHttpListener is private and invoked by reflection. The loop below polls at most
            // 200 times at 300 ms, about 60 s, and does not fail if the listener is still down;
            // the first Send would then fail instead.
            typeof(ServiceCore).GetMethod("StartHttpListener", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(m_core, null);
            // While another program holds the port, ServiceCore retries every 3 s by itself.
            for (int i = 0; i < 200 && !((HttpListener)Build.Field(m_core, "m_httpListener")).IsListening; i++)
                System.Threading.Thread.Sleep(300);
        }

        /// <summary>
        /// Extra headers come as name, value pairs, so their count must be even. Returns the HTTP
        /// status as an int and puts the body in response, for success and error codes alike.
        /// </summary>
        public static int Send(string requestType, string body, out string response, params string[] headers)
        {
            var request = (HttpWebRequest)WebRequest.Create("http://127.0.0.1:19801/NetworkLicense/");
            request.Method = "POST";
            // No proxy, so the loopback request goes straight to the listener.
            request.Proxy = null;
            request.Headers.Add("RequestType", requestType);
            request.Headers.Add("RequestVersion", "1");
            for (int i = 0; i < headers.Length; i += 2)
                request.Headers.Add(headers[i], headers[i + 1]);
            // A null body is sent as empty.
            byte[] bytes = Encoding.UTF8.GetBytes(body ?? string.Empty);
            using (Stream s = request.GetRequestStream())
                s.Write(bytes, 0, bytes.Length);
            HttpWebResponse http;
            try
            {
                // Any non-success status, such as 230 or 400, makes GetResponse throw
                // WebException. Failures with no response at all, such as nothing listening, are
                // not caught and fail the test.
                http = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException ex) when (ex.Response != null)
            {
                // The exception still carries the response, so its code and body are read like any
                // other.
                http = (HttpWebResponse)ex.Response;
            }
            using (http)
            using (var reader = new StreamReader(http.GetResponseStream(), Encoding.UTF8))
            {
                response = reader.ReadToEnd();
                return (int)http.StatusCode;
            }
        }

        public static int Send(PLSRequest request, out string response, params string[] headers)
        {
            // Header RequestType is the enum name, and the body is the request's own string form.
            return Send(request.RequestType.ToString(), request.GetAsString(), out response, headers);
        }

        public void Dispose()
        {
            // Every Server binds the same port, so each must be disposed before the next one
            // starts.
            m_core.Stop();
        }
    }
}
