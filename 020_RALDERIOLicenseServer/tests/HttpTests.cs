/*
 * End-to-end tests of the HTTP API. Each test starts a Server on the fixed port, sends requests
 * built from the client library's PLS types, and checks the status codes and parsed responses.
 * Besides 200 and 400, the tests expect 230 for an unknown or dropped product, 231 when seats are
 * used up, 232 for a confirmation answered with a new id, 239 while the master licence status is
 * ExpiredLicense and 240 for an unknown borrowed serial number. Tests share the port, so each
 * server is disposed when its test ends.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using FenroNor.Swp;
using Xunit;
using static RALDERIO.LicenseServer.Tests.Build;

namespace RALDERIO.LicenseServer.Tests
{
    /// <summary>The service's HTTP API on :19801/NetworkLicense/, called on loopback as 010's clients call it.</summary>
    public class HttpTests
    {
        /// <summary>
        /// Header name and value pairs for Send: version, user and machine. Release, status and
        /// borrowed-licence requests are sent without them.
        /// </summary>
        private static readonly string[] ClientHeaders = { "CurrentVersion", "2019", "UserName", "user", "MachineName", "machine" };

        [Fact]
        public void Seats_GetConfirmAndRelease()
        {
            using (new Server(Data(Product(App, 1))))
            {
                string body;
                Assert.Equal(200, Server.Send(new GetLicensePLSRequest(App), out body, ClientHeaders));
                var granted = new GetLicensePLSResponse(body);
                Assert.Equal(MasterSN, granted.MasterNetworkLicense);

                // The id from the grant confirms with plain 200.
                Assert.Equal(200, Server.Send(new ConfirmLicensePLSRequest(App, granted.License), out body, ClientHeaders));
                // An id the server no longer knows gets a new one.
                Assert.Equal(232, Server.Send(new ConfirmLicensePLSRequest(App, "lost"), out body, ClientHeaders));
                // The 232 body holds the new id and the master serial number, separated by '|'.
                Assert.True(Guid.TryParse(body.Split('|')[0], out _));
                Assert.EndsWith("|" + MasterSN, body);

                Assert.Equal(200, Server.Send(new ReleaseLicensePLSRequest(App, granted.License), out body));
                // An unknown product gets 230.
                Assert.Equal(230, Server.Send(new GetLicensePLSRequest("Unknown"), out body, ClientHeaders));
            }
        }

        [Fact]
        public void Borrow_ConfirmBorrowedAndReturn()
        {
            using (new Server(Data(Product(App, 1))))
            {
                string body;
                Assert.Equal(200, Server.Send(new BorrowLicensePLSRequest(App, "user", "machine"), out body, ClientHeaders));
                var borrowed = new BorrowLicensePLSResponse(body);
                Assert.Equal(MasterSN, borrowed.MasterNetworkLicense);
                // The loan ends six months from today, as in the dispatcher tests.
                Assert.Equal(DateTime.Now.Date.AddMonths(6), borrowed.EndDate);
                // The only seat is now on loan, so a plain request gets 231.
                Assert.Equal(231, Server.Send(new GetLicensePLSRequest(App), out body, ClientHeaders));

                Assert.Equal(200, Server.Send(new ConfirmBorrowedLicensePLSRequest(App, borrowed.BorrowedLicense, "machine", "user"), out body));
                Assert.Equal(200, Server.Send(new ReturnBorrowedLicensePLSRequest(App, borrowed.BorrowedLicense, "machine", "user"), out body));
                // After return the serial number is unknown: 240. The seat is then free again.
                Assert.Equal(240, Server.Send(new ConfirmBorrowedLicensePLSRequest(App, borrowed.BorrowedLicense, "machine", "user"), out body));
                Assert.Equal(200, Server.Send(new GetLicensePLSRequest(App), out body, ClientHeaders));
            }
        }

        [Fact]
        public void Status_HostName_AndLicenceChangedNotification()
        {
            using (new Server(Data(Product(App, 2))))
            {
                string body;
                // Takes one seat so the status reports 1 of 2 acquired.
                Server.Send(new GetLicensePLSRequest(App), out body, ClientHeaders);
                Assert.Equal(200, Server.Send(new GetProductsLicensesStatusPLSRequest(), out body));
                var status = new GetProductsLicensesStatusPLSResponse(body);
                Assert.Equal(MasterSN, status.MasterNetworkLicese);
                Assert.Equal(MasterNwLicenseStatus.Activated, status.MasterNetworkLiceseStatus);
                NetworkLicenseProductInfo product = status.ProductsLicensesInfo.Single();
                Assert.Equal(new object[] { App, 2, 1 }, new object[] { product.ApplicationName, product.TotalLicenses, product.AcquiredLicensesCount });

                Assert.Equal(200, Server.Send(new GetServiceHostNamePLSRequest(), out body));
                // The host name comes back as the plain body.
                Assert.Equal(Dns.GetHostName(), body);

                // The notification carries new data with ProductB only: afterwards App gets 230
                // and ProductB is granted.
                Assert.Equal(200, Server.Send(new LicenseChangedNotificationPLSRequest(Data(Product("ProductB", 1))), out body));
                Assert.Equal(230, Server.Send(new GetLicensePLSRequest(App), out body, ClientHeaders));
                Assert.Equal(200, Server.Send(new GetLicensePLSRequest("ProductB"), out body, ClientHeaders));
            }
        }

        [Fact]
        public void Errors_UnknownTypeBadBodyAndRefusedMasterLicence()
        {
            MasterNetworkLicenseData data = Data(Product(App, 1));
            // Only the status differs from otherwise valid data.
            data.Status = MasterNwLicenseStatus.ExpiredLicense;
            using (new Server(data))
            {
                string body;
                // An unknown RequestType and a body without the expected separator are both
                // rejected with 400.
                Assert.Equal(400, Server.Send("Nonsense", "", out body));
                Assert.Equal(400, Server.Send(PLSRequestType.ReleaseLicense.ToString(), "no separator", out body));
                // Both seat and borrow requests are refused with 239 while the master licence is
                // expired.
                Assert.Equal(239, Server.Send(new GetLicensePLSRequest(App), out body, ClientHeaders));
                Assert.Equal(239, Server.Send(new BorrowLicensePLSRequest(App, "user", "machine"), out body, ClientHeaders));
            }
        }
    }
}
