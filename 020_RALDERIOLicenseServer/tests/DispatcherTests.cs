/*
 * Unit tests of LicenseDispatcher fed by Build with in-memory licence data, with no HTTP involved.
 * They cover seats granted per client address, release and confirmation, the heartbeat of a single
 * ClientLicense, the dispatcher's periodic pass, rental periods and version intervals, borrowing
 * and returning, and how LicenseUpdate replaces products. Seats are aged by ConfirmedSecondsAgo
 * instead of by waiting, except in the timer test. LicenceFileTests checks the failure of the
 * handler's real constructor, the reason Build bypasses it.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Net;
using System.Threading;
using FenroNor.Swp;
using Xunit;
using static RALDERIO.LicenseServer.Tests.Build;

namespace RALDERIO.LicenseServer.Tests
{
    public class DispatcherTests
    {
        /// <summary>
        /// Date part of local now, taken once, matching the whole-day start and end dates the tests
        /// build.
        /// </summary>
        private static readonly DateTime Today = DateTime.Now.Date;

        [Fact]
        public void GetLicense_GrantsOneSeatPerAddressUpToTheCount()
        {
            // App has 2 seats: Client(1) and Client(2) take them and Client(3) gets AllUsed for
            // App, yet still a seat of ProductB, whose count is separate.
            LicenseDispatcher d = Dispatcher(Product(App, 2), Product("ProductB", 1));
            string first, again;
            Assert.Equal(LicenseAvailability.Available, d.GetLicense(Client(1), App, null, "u", "m", out first));
            // A granted id is a GUID string.
            Assert.True(Guid.TryParse(first, out _));
            // Another port of the same address shares its seat, with a new id.
            Assert.Equal(LicenseAvailability.Available, d.GetLicense(Client(1, 50001), App, null, "u", "m", out again));
            Assert.NotEqual(first, again);
            Assert.Equal(LicenseAvailability.Available, d.Get(Client(2)));
            Assert.Equal(LicenseAvailability.AllUsed, d.Get(Client(3)));
            Assert.Equal(LicenseAvailability.Available, d.GetLicense(Client(3), "ProductB", null, "u", "m", out _));
            // A product absent from the licence gives NotAvailableForProduct, not AllUsed.
            Assert.Equal(LicenseAvailability.NotAvailableForProduct, d.GetLicense(Client(3), "Unknown", null, "u", "m", out _));
        }

        [Fact]
        public void ReleaseLicense_FreesTheSeatOnlyWhenAllIdsOfTheAddressAreReleased()
        {
            // One seat held by two ids from one address: releasing id1 keeps it taken while id2
            // remains, and releasing id2 frees it.
            LicenseDispatcher d = Dispatcher(Product(App, 1));
            string id1, id2;
            d.GetLicense(Client(1), App, null, "u", "m", out id1);
            d.GetLicense(Client(1, 50001), App, null, "u", "m", out id2);
            d.ReleaseLicense(Client(1), App, id1);
            Assert.Equal(LicenseAvailability.AllUsed, d.Get(Client(2)));
            d.ReleaseLicense(Client(1), App, id2);
            // A release under an unknown product changes nothing and does not throw.
            d.ReleaseLicense(Client(1), "Unknown", id2);
            Assert.Equal(LicenseAvailability.Available, d.Get(Client(2)));
        }

        [Fact]
        public void ConfirmLicense_RenewsAKnownSeatOrGrantsANewOne()
        {
            // A known id confirms with no new id. An unknown id is treated as a new request:
            // AllUsed while Client(1) holds the only seat, then NewAvailable with a fresh GUID
            // once that seat is released.
            LicenseDispatcher d = Dispatcher(Product(App, 1));
            string id, response;
            d.GetLicense(Client(1), App, null, "u", "m", out id);
            Assert.Equal(LicenseAvailability.Confirmed, d.ConfirmLicense(Client(1), App, id, null, "u", "m", out response));
            Assert.Null(response);
            Assert.Equal(LicenseAvailability.AllUsed, d.ConfirmLicense(Client(2), App, "lost-id", null, "u", "m", out response));
            d.ReleaseLicense(Client(1), App, id);
            Assert.Equal(LicenseAvailability.NewAvailable, d.ConfirmLicense(Client(2), App, "lost-id", null, "u", "m", out response));
            Assert.True(Guid.TryParse(response, out _));
            Assert.Equal(LicenseAvailability.NotAvailableForProduct, d.ConfirmLicense(Client(2), "Unknown", id, null, "u", "m", out response));
        }

        [Fact]
        public void HeartbeatExpiry_SeatExpiresTenSecondsAfterItsLastConfirmation()
        {
            // Aged 9 s the seat is live, aged 11 s it has expired, so the limit lies in between;
            // ConfirmLicense resets the time to now.
            var seat = new ClientLicense(Client(1), App, "id", null, "u", "m");
            ConfirmedSecondsAgo(seat, 9);
            Assert.False(seat.Expired);
            ConfirmedSecondsAgo(seat, 11);
            Assert.True(seat.Expired);
            seat.ConfirmLicense();
            Assert.False(seat.Expired);
        }

        [Fact]
        public void Timer_DropsUnconfirmedSeatsAndBorrowedLicencesPastTheirEndDay()
        {
            // Four seats, but each of the two borrowed licences holds one, which leaves two:
            // Client(3) is refused.
            MasterNetworkLicenseData data = Data(Product(App, 4));
            data.BorrowedLicenses = new List<BorrowedLicense> { Borrowed("ENDED", Today.AddDays(-1)), Borrowed("ENDS-TODAY", Today) };
            NetworkLicenseHandler handler = Handler(data);
            LicenseDispatcher d = Dispatcher(handler);
            Assert.Equal(LicenseAvailability.Available, d.Get(Client(1)));
            Assert.Equal(LicenseAvailability.Available, d.Get(Client(2)));
            Assert.Equal(LicenseAvailability.AllUsed, d.Get(Client(3)));
            // Client(1)'s seat is aged past the heartbeat limit, so the pass treats it as
            // unconfirmed.
            ConfirmedSecondsAgo(Seats(d).First(s => s.ClientEndPoint.Equals(Client(1))), 11);

            Thread.Sleep(7000); // the first pass runs 5 s after the dispatcher is made

            // The loan that ended yesterday is dropped and the one ending today stays, so the end
            // day counts inclusively. Client(1) is dropped, while Client(2), confirmed about 7 s
            // ago, stays. That frees 4 − 1 loan − 1 seat = 2 seats for Client(3) and Client(4).
            Assert.Equal(new[] { "ENDS-TODAY" }, handler.BorrowedLicenses.Select(b => b.LicenseSN));
            Assert.Equal(new[] { Client(2) }, Seats(d).Select(s => s.ClientEndPoint));
            Assert.Equal(LicenseAvailability.Available, d.Get(Client(3)));
            Assert.Equal(LicenseAvailability.Available, d.Get(Client(4)));
            // Ends this test's dispatcher, whose periodic pass runs on a timer.
            d.Close();
        }

        [Fact]
        public void RentalPeriod_SeatsCountOnlyFromStartToEndDayInclusive()
        {
            // A rental that ended yesterday or starts tomorrow gives no seats at all, and the
            // dispatcher reports the product as not available.
            Assert.Equal(LicenseAvailability.NotAvailableForProduct, Dispatcher(Product(App, 1, Today.AddDays(-30), Today.AddDays(-1))).Get(Client(1)));
            Assert.Equal(LicenseAvailability.NotAvailableForProduct, Dispatcher(Product(App, 1, Today.AddDays(1), Today.AddDays(30))).Get(Client(1)));
            // A version held only by an ended rental is not licensed, while another version is.
            LicenseDispatcher d = Dispatcher(Product(App, 1, null, null, "2018", "2018"), Product(App, 1, Today.AddDays(-30), Today.AddDays(-1), "2019", "2019"));
            // Because 2018 still licenses the product, an ended 2019 is reported as an unlicensed
            // version.
            Assert.Equal(LicenseAvailability.ProductVersionNotLicensed, d.Get(Client(1), "2019"));
            // Start and end on the same day, today, still count, so both ends of the period are
            // inclusive.
            Assert.Equal(LicenseAvailability.Available, Dispatcher(Product(App, 1, Today, Today)).Get(Client(1)));
        }

        [Fact]
        public void Version_SeatsComeOnlyFromSubsetsWhoseIntervalHoldsTheVersion()
        {
            // Two subsets of one seat each, 2018–2019 and 2020–2021. Version 2019 takes the first.
            // Version 2018.5 falls in the first interval, now full, so it gets AllUsed. Version
            // 2021 takes the second, and 2022 fits neither.
            LicenseDispatcher d = Dispatcher(Product(App, 1, null, null, "2018", "2019"), Product(App, 1, null, null, "2020", "2021"));
            Assert.Equal(LicenseAvailability.Available, d.Get(Client(1), "2019"));
            Assert.Equal(LicenseAvailability.AllUsed, d.Get(Client(2), "2018.5"));
            Assert.Equal(LicenseAvailability.Available, d.Get(Client(2), "2021"));
            Assert.Equal(LicenseAvailability.ProductVersionNotLicensed, d.Get(Client(3), "2022"));
            // No version: any subset, here none left.
            Assert.Equal(LicenseAvailability.AllUsed, d.Get(Client(3)));
        }

        [Fact]
        public void BorrowAndReturn_BorrowTakesASeatForSixMonthsUntilReturned()
        {
            // Two seats, so the loan leaves one for Client(2) and none for Client(3).
            NetworkLicenseHandler handler = Handler(Data(Product(App, 2)));
            LicenseDispatcher d = Dispatcher(handler);
            BorrowedLicense borrowed;
            Assert.Equal(LicenseAvailability.Available, d.BorrowLicense(Client(1), App, "machine", "user", "2019", out borrowed));
            // The new serial number is upper case.
            Assert.Equal(borrowed.LicenseSN.ToUpperInvariant(), borrowed.LicenseSN);
            Assert.Equal(Today, borrowed.StartDate);
            Assert.Equal(Today.AddMonths(6), borrowed.EndDate);
            // The returned object itself is stored in the handler's list.
            Assert.Same(borrowed, handler.BorrowedLicenses.Single());

            Assert.Equal(LicenseAvailability.Available, d.Get(Client(2)));
            Assert.Equal(LicenseAvailability.AllUsed, d.Get(Client(3)));
            // Borrowing reports AllUsed too once the seats are gone.
            Assert.Equal(LicenseAvailability.AllUsed, d.BorrowLicense(Client(3), App, "machine", "user", "2019", out _));

            // The serial number is matched regardless of case.
            Assert.Equal(BorrowedLicenseStatus.Ok, d.ConfirmBorrowedLicense(Client(1), App, "machine", "user", borrowed.LicenseSN.ToLowerInvariant()));
            Assert.Equal(BorrowedLicenseStatus.Ok, d.ReturnBorrowedLicense(Client(1), App, "machine", "user", borrowed.LicenseSN));
            Assert.Empty(handler.BorrowedLicenses);
            Assert.Equal(LicenseAvailability.Available, d.Get(Client(3)));
            // After return the number is unknown to both return and confirm.
            Assert.Equal(BorrowedLicenseStatus.InvalidSN, d.ReturnBorrowedLicense(Client(1), App, "machine", "user", borrowed.LicenseSN));
            Assert.Equal(BorrowedLicenseStatus.InvalidSN, d.ConfirmBorrowedLicense(Client(1), App, "machine", "user", borrowed.LicenseSN));
        }

        [Fact]
        public void Borrow_RefusedForRentalOnlyUnknownOrUnlicensedVersion()
        {
            // App is a rental that is currently in its period, yet it cannot be borrowed; ProductB
            // allows only versions 2018–2019.
            LicenseDispatcher d = Dispatcher(Product(App, 2, Today.AddDays(-1), Today.AddDays(30)), Product("ProductB", 1, null, null, "2018", "2019"));
            Assert.Equal(LicenseAvailability.ProductHasNoLicensesToBorrow, d.BorrowLicense(Client(1), App, "m", "u", null, out _));
            Assert.Equal(LicenseAvailability.NotAvailableForProduct, d.BorrowLicense(Client(1), "Unknown", "m", "u", null, out _));
            Assert.Equal(LicenseAvailability.ProductVersionNotLicensed, d.BorrowLicense(Client(1), "ProductB", "m", "u", "2020", out _));
        }

        [Fact]
        public void ConfirmBorrowed_LicenceThatFitsNoSubsetIsRevoked()
        {
            MasterNetworkLicenseData data = Data(Product(App, 1));
            // App has a single seat but two loans: FIRST fits, and ORPHAN finds no seat left.
            data.BorrowedLicenses = new List<BorrowedLicense> { Borrowed("FIRST", Today.AddDays(9)), Borrowed("ORPHAN", Today.AddDays(9)) };
            NetworkLicenseHandler handler = Handler(data);
            LicenseDispatcher d = Dispatcher(handler);
            Assert.Equal(BorrowedLicenseStatus.Ok, d.ConfirmBorrowedLicense(Client(1), App, "m", "u", "FIRST"));
            // Confirming the loan that fits nowhere answers InvalidSN and also removes it from the
            // handler's list.
            Assert.Equal(BorrowedLicenseStatus.InvalidSN, d.ConfirmBorrowedLicense(Client(1), App, "m", "u", "ORPHAN"));
            Assert.Equal(new[] { "FIRST" }, handler.BorrowedLicenses.Select(b => b.LicenseSN));
        }

        [Fact]
        public void LicenseUpdate_KeepsSeatsDropsRemovedProductsAndListsBorrowedOnlyProducts()
        {
            LicenseDispatcher d = Dispatcher(Product(App, 1), Product("ProductB", 1));
            var client = new IPEndPoint(IPAddress.Loopback, 50000); // the status report looks its name up
            string id, response;
            d.GetLicense(client, App, null, "u", "m", out id);
            var borrowedOnly = new BorrowedLicense("ProductC", "SN", "m", "u", Today, Today.AddMonths(6), null, null);
            // The update keeps App, drops ProductB and names ProductC only through a borrowed
            // licence.
            d.LicenseUpdate(new List<ProductData> { Product(App, 1) }.AsReadOnly(), new List<BorrowedLicense> { borrowedOnly }.AsReadOnly());

            // A seat taken before the update survives it: the same id still confirms.
            Assert.Equal(LicenseAvailability.Confirmed, d.ConfirmLicense(client, App, id, null, "u", "m", out response));
            Assert.Equal(LicenseAvailability.NotAvailableForProduct, d.GetLicense(Client(1), "ProductB", null, "u", "m", out response));
            // A product known only from a borrowed licence grants no seats.
            Assert.Equal(LicenseAvailability.NotAvailableForProduct, d.GetLicense(Client(1), "ProductC", null, "u", "m", out response));
            // It is still listed in the product info, after the licensed products.
            Assert.Equal(new[] { App, "ProductC" }, d.GetProductsLicensesInfo().Select(p => p.ApplicationName));
        }
    }

    public class LicenceFileTests
    {
        [Fact]
        public void Start_CannotCreateTheLicenceFileWithTheRedactedKeys()
        {
            // The real constructor tries to write the licence file and throws a plain Exception
            // carrying this message prefix.
            var ex = Assert.Throws<Exception>(() => new NetworkLicenseHandler());
            Assert.StartsWith("Failed to create license file: ", ex.Message);
        }
    }
}
