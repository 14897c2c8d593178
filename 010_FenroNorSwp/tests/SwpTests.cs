/*
 * Exercises the licensing library from outside. It covers manager and dialog behaviour when no
 * licence can be found, and how the activation, network licence, licence-info and update clients
 * react when a RefusingListener answers with a chosen status. It also checks the version range
 * rules and the message formats. Asynchronous operations report through events or state, which
 * WaitFor polls; each test gets its own temporary directory and registry path.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using FenroNor.Swp;
using Xunit;
using Strings = FenroNor.Swp.Resources.Swp;

// The storage keys are redacted placeholders, so no licence can be read or written: the checks refuse and
// these tests begin behind them (messages, servers' refusals, rules).
public class SwpTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for every test, so each test gets a fresh directory that Dispose
    /// deletes with its contents.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "SwpTests-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// A new key path per instance keeps tests from seeing each other's stored data; it is passed
    /// to LicenseManager and InitializeLicense.
    /// </summary>
    readonly string reg = @"HKEY_CURRENT_USER\Software\FenroNorSwpTests\" + Guid.NewGuid().ToString("N");

    public SwpTests() => Directory.CreateDirectory(dir);

    public void Dispose() => Directory.Delete(dir, true);

    /// <summary>
    /// Polls up to 200 times at 50 ms intervals, about ten seconds, then returns the value once
    /// more whether or not it is done. A timeout therefore surfaces as a failing assertion on that
    /// value rather than as an exception.
    /// </summary>
    static T WaitFor<T>(Func<T> value, Func<T, bool> done)
    {
        for (int i = 0; i < 200 && !done(value()); i++)
            Thread.Sleep(50);
        return value();
    }

    [Fact]
    public void LicenseCheck_FailsClosed_WhenNoLicenceCanBeRead()
    {
        // The constructor must throw Msg_AppCannotStart instead of returning a manager when no
        // licence is found at the given file and key.
        var ex = Assert.Throws<SwpException>(() =>
            new LicenseManager("http://127.0.0.1:1/", "Prod", "1.0.0.0", Path.Combine(dir, "lic.dll"), null, reg));
        Assert.Equal(Strings.Msg_AppCannotStart, ex.Message);
    }

    [Fact]
    public void TrialInitialisation_FailsClosed_AndWritesNoLicence()
    {
        string file = Path.Combine(dir, "lic.dll");
        var ex = Assert.Throws<SwpException>(() => LicenseManager.InitializeLicense("Prod", file, reg, 30, false));
        Assert.Equal(Strings.Msg_AppCannotStart, ex.Message);
        // Besides the refusal, no licence file may be left at the path after the failed
        // initialisation.
        Assert.False(File.Exists(file));
    }

    [Fact]
    public void UninitializedManager_RefusesLicensingJobs()
    {
        // Every licensing call on a manager built with the parameterless constructor must throw
        // SwpException.
        var lm = new LicenseManager();
        Assert.Throws<SwpException>(() => lm.CheckLicense(true));
        Assert.Throws<SwpException>(() => lm.Activate());
        Assert.Throws<SwpException>(() => lm.ExportLicense(Path.Combine(dir, "x.lic")));
        Assert.Throws<SwpException>(() => lm.ImportLicense(Path.Combine(dir, "x.lic")));
        Assert.Throws<SwpException>(() => lm.BorrowLicense("127.0.0.1"));
        Assert.Throws<SwpException>(() => lm.ReturnBorrowedLicense("127.0.0.1"));
        Assert.Throws<SwpException>(() => lm.ReleaseNetworkLicenseIfUsed());
    }

    [Fact]
    public void LicensingForm_WithoutLicenceManager_OffersNoLicensingAction()
    {
        using (var form = new LicensingForm(null))
        {
            // Find searches child controls recursively, and indexing [0] throws if a name is
            // missing, so the test also pins these control names.
            foreach (string name in new[] { "_activateBtn", "_importLicenseBtn", "_exportLicenseBtn", "_borrowLicenseBtn", "_returnBorrowedLicenseBtn" })
                Assert.False(form.Controls.Find(name, true)[0].Enabled);
        }
    }

    [Fact]
    public void Activation_RejectsSerialNumbersOfWrongForm()
    {
        // An empty serial number and one of the wrong form get distinct messages.
        Assert.Equal(Strings.Msg_EmptySerialNumber, Assert.Throws<SwpException>(() => new LicenseManager().Activate("")).Message);
        Assert.Equal(Strings.Msg_InvalidSerialNumber, Assert.Throws<SwpException>(() => new LicenseManager().Activate("12-34")).Message);
    }

    [Fact]
    public void ActivationRequest_ReachesServer_WhichRefuses()
    {
        // Status 214 is in the 2xx range, so GetResponse returns instead of throwing WebException
        // and the status code can be read.
        using (var server = new RefusingListener(214))
        {
            var request = new ActivationServerRequest(new RequestCode("SN", "Prod", "1.0.0.0"));
            var http = HttpRequestHelper.PrepareHttpRequest(server.Url, request, null, new Dictionary<string, string> { { "RequestVersion", "1" } });
            using (var response = (System.Net.HttpWebResponse)http.GetResponse())
                Assert.Equal(214, (int)response.StatusCode);
            // The request type travels in the RequestType header. The body begins with serial,
            // product and version joined by ';'.
            Assert.Equal("Activation", server.RequestTypes[0]);
            Assert.StartsWith("SN;Prod;1.0.0.0;", server.Bodies[0]); // hardware id: empty where WMI is missing
        }
    }

    [Theory]
    [InlineData(230, "Msg_ProductNotLicensed")]
    [InlineData(231, "Msg_NoLicenseAvailable")]
    [InlineData(239, "Msg_NoMasterNwLicense")]
    [InlineData(242, "Msg_ProductVersionNotLicensed")]
    [InlineData(500, "Msg_AcquireFailed")]
    public void NetworkLicense_AcquireRefused_GivesReasonAndNoLicence(int status, string message)
    {
        // Each refusal status maps to its own resource message, formatted with the product
        // version; for example, 239 gives Msg_NoMasterNwLicense filled with "1.0".
        using (var server = new RefusingListener(status))
        {
            var acquirer = new NetworkLicenseAcquirer("127.0.0.1", server.Port, "Prod", "1.0");
            var ex = Assert.Throws<SwpException>(() => acquirer.AcquireLicense());
            Assert.Equal(string.Format(Strings.ResourceManager.GetString(message), "1.0"), ex.Message);
            Assert.False(acquirer.LicenseAcquired);
            Assert.Equal("GetLicense", server.RequestTypes[0]);
            Assert.Equal("Prod", server.Bodies[0]);
            acquirer.Close();
            Assert.Single(server.Bodies); // nothing acquired, so nothing to release
        }
    }

    [Fact]
    public void NetworkLicense_ServerUnreachable()
    {
        // FreePort releases the port it found, so nothing listens there and the connection fails.
        var acquirer = new NetworkLicenseAcquirer("127.0.0.1", RefusingListener.FreePort(), "Prod", "1.0");
        Assert.Equal(Strings.Msg_NwLicensesServerUnreachable, Assert.Throws<SwpException>(() => acquirer.AcquireLicense()).Message);
    }

    [Fact]
    public void UpdateLicenseInfo_ServerRefusesSerial()
    {
        using (var server = new RefusingListener(210))
        {
            SwpException failure = null;
            // The operation runs in the background and reports the refusal through
            // OperationFailed; status 210 maps to Msg_InvalidSerialNumber.
            var op = new CheckLicenseInfoOperation(server.Url, null, true);
            op.OperationFailed += (s, e) => failure = e.Exception;
            op.Start(new CheckLicenseInfoServerRequest("SN", "Prod"));
            Assert.Equal(Strings.Msg_InvalidSerialNumber, WaitFor(() => failure, f => f != null)?.Message);
            Assert.Equal("LicenseInfo", server.RequestTypes[0]);
            // Serial number and product are joined by '#'.
            Assert.Equal("SN#Prod", server.Bodies[0]);
        }
    }

    [Fact]
    public void AutoUpdate_CheckRefused_EndsInCheckUpdateFailed()
    {
        using (var server = new RefusingListener(211))
        using (var manager = new UpdateManager(server.Url, "Prod", new Version(1, 0, 0, 0)))
        {
            // CheckUpdate returns before the request completes, so the manager's State is polled
            // until it reaches CheckUpdateFailed.
            manager.CheckUpdate();
            Assert.Equal(UpdateState.CheckUpdateFailed, WaitFor(() => manager.State, s => s == UpdateState.CheckUpdateFailed));
            Assert.Equal("CheckUpdate", server.RequestTypes[0]);
            // The body starts with an empty field before the product and version.
            Assert.Equal("#Prod#1.0.0.0", server.Bodies[0]);
            Assert.False(manager.IsNewVersionAvailable);
        }
    }

    [Fact]
    public void AutoUpdate_DownloadRefused_LeavesNoFile()
    {
        using (var server = new RefusingListener(210))
        {
            SwpException failure = null;
            var op = new DownloadOperation(server.Url, null, "SwpTestsProd");
            op.OperationFailed += (s, e) => failure = e.Exception;
            op.Start(new DownloadServerRequest(null, "SwpTestsProd", new Version(1, 0), new Version(1, 1), true));
            Assert.Equal(Strings.Msg_InvalidSerialNumber, WaitFor(() => failure, f => f != null)?.Message);
            Assert.Equal("DownloadURL", server.RequestTypes[0]);
            // The download target is the product name plus "Update.exe" in the local application
            // data folder; a refused download must not create it.
            Assert.False(File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SwpTestsProdUpdate.exe")));
        }
    }

    [Fact]
    public void AutoUpdate_Download_ReplacesTheFileOfAnEarlierLargerDownload()
    {
        // Seeds a non-empty file at the download target. The listener's 200 reply has an empty
        // body, so a zero length afterwards shows the old content was replaced rather than
        // appended to.
        string file = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SwpTestsProdUpdate.exe");
        Directory.CreateDirectory(Path.GetDirectoryName(file));
        File.WriteAllText(file, "an earlier update");
        // the server answers OK with an empty file
        using (var server = new RefusingListener(200))
        {
            OperationCompletedEventArgs done = null;
            var op = new DownloadOperation(server.Url, null, "SwpTestsProd");
            op.OperationCompleted += (s, e) => done = e;
            op.Start(new DownloadServerRequest(null, "SwpTestsProd", new Version(1, 0), new Version(1, 1), false));
            Assert.Equal(file, ((DownloadServerResponse)WaitFor(() => done, d => d != null)?.ServerResponse)?.FileName);
            Assert.Equal(0, new FileInfo(file).Length);
        }
        // The file lies outside the test directory, so Dispose would not remove it.
        File.Delete(file);
    }

    [Fact]
    public void MasterNetworkLicenseAdmin_RefusesWithoutActivatedLicence()
    {
        // With no licence file at the given path, the communicator reports NotActivated and its
        // export, check and import calls fail.
        var communicator = new MasterNetworkLicensePTSCommunicator("http://127.0.0.1:1/", Path.Combine(dir, "license.lic"), null);
        Assert.Equal(MasterNwLicenseStatus.NotActivated, communicator.Status);
        Assert.Equal(Strings.Msg_InvalidSerialNumber, Assert.Throws<SwpException>(() => communicator.Activate("12-34")).Message);
        Assert.ThrowsAny<Exception>(() => communicator.Export(Path.Combine(dir, "export.lic")));
        Assert.ThrowsAny<Exception>(() => communicator.LicenseCheck());
        Assert.ThrowsAny<Exception>(() => communicator.ImportAndActivate(Path.Combine(dir, "missing.lic")));
        Assert.False(MasterNetworkLicensePTSCommunicator.IsExportAllowedForStatus(MasterNwLicenseStatus.ExpiredLicense));
    }

    [Fact]
    public void LicenseChangedNotification_CarriesBorrowedLicencesAsXml()
    {
        var data = new MasterNetworkLicenseData { SerialNumber = "M1", Status = MasterNwLicenseStatus.Activated };
        data.Products.Add(new ProductData("Prod", 5, null, null, "1.0", "2.0", null, null, null));
        data.BorrowedLicenses.Add(new BorrowedLicense("Prod", "B1", "m", "u", new DateTime(2026, 12, 1), new DateTime(2027, 6, 1), "1.5",
            new VersionsInterval("1.0", "2.0", null, null)));
        // Writes the data with GetAsString and parses it back with the string constructor.
        // VersionsInterval is compared with its Equals override over all four fields.
        var read = new LicenseChangedNotificationPLSRequest(new LicenseChangedNotificationPLSRequest(data).GetAsString()).LicenseData;
        Assert.Equal(MasterNwLicenseStatus.Activated, read.Status);
        Assert.Equal("2.0", read.Products[0].HighestVersion);
        Assert.Equal("B1", read.BorrowedLicenses[0].LicenseSN);
        Assert.Equal(new VersionsInterval("1.0", "2.0", null, null), read.BorrowedLicenses[0].VersionsInterval);
    }

    /// <summary>
    /// Traced example: "2.0.1" against highest "2.0" compares 2=2 and 0=0, then 1 against a missing
    /// part read as 0, so it lies above the range. "x" makes CompareVersions return null, and null
    /// &lt;= 0 is false, so it fails the lowest bound.
    /// </summary>
    [Theory]
    [InlineData("1.5", "1.0", "2.0", true)]
    [InlineData("2.0", "1.0", "2.0", true)]
    [InlineData("2.0.1", "1.0", "2.0", false)]
    [InlineData("0.9", "1.0", null, false)]
    [InlineData("2019.10", "2019.2", null, true)]
    [InlineData("5.0", null, null, true)]
    [InlineData("x", "1.0", null, false)]
    public void VersionRange(string version, string lowest, string highest, bool valid)
    {
        Assert.Equal(valid, VersionsInterval.IsVersionValid(version, lowest, highest));
    }

    [Fact]
    public void VersionsInterval_ValidityAndEquality()
    {
        // A single lower bound is enough, a lower bound above the upper fails, and descriptions
        // alone give no bound at all.
        Assert.True(new VersionsInterval("1.0", null, null, null).IsIntervalValid);
        Assert.False(new VersionsInterval("2.0", "1.0", null, null).IsIntervalValid);
        Assert.False(new VersionsInterval(null, null, "a", "b").IsIntervalValid);
        // Equality uses all four fields, while GetHashCode uses only the two versions, so equal
        // intervals still hash alike.
        Assert.Equal(new VersionsInterval("1.0", "2.0", "a", null), new VersionsInterval("1.0", "2.0", "a", null));
        Assert.NotEqual(new VersionsInterval("1.0", "2.0", null, null), new VersionsInterval("1.0", "3.0", null, null));
    }

    /// <summary>
    /// Each text is parsed by the matching message class and written back, and it must come out
    /// identical. The writers therefore fix field order and leave out absent optional fields.
    /// </summary>
    [Theory]
    [InlineData("GetLicense", "L1|M1")]
    [InlineData("ConfirmLicense", "Prod-L1")]
    [InlineData("BorrowLicense", "B1|M1|2026-12-01|2027-06-01|1.0|2.0|first|last")]
    [InlineData("ProductsStatus", "M1|1|A,5,1,1,[RentalPeriod]3#2026-01-01#2026-12-31#[LV]1.0#[HV]2.0#[SED]2027-01-31,[RentalPeriod]2##,"
        + "[AcquiredLicense]A#10.0.0.1#2026-12-18 10:00#id1#u#m,[BorrowedLicense]A#B1#m#u#2026-12-01#2027-06-01#1.5#1.0#2.0##;B,3,0,0")]
    [InlineData("ProductsStatus", "M1|0")]
    [InlineData("LicenseInfo", "2027-01-31#1#[RSD]2026-01-01#[RED]2026-12-31#[LV]1.0#[HV]2.0#[LVD]first#[HVD]last")]
    [InlineData("LicenseInfo", "#0")]
    [InlineData("CheckUpdate", "0#1.2.0.0#1.3.0.0")]
    [InlineData("CheckUpdate", "1#1.3")]
    [InlineData("CheckUpdate", "2")]
    public void MessageFormats_RoundTrip(string message, string text)
    {
        string written;
        switch (message)
        {
            case "GetLicense": written = new GetLicensePLSResponse(text).GetAsString(); break;
            case "ConfirmLicense": written = new ConfirmLicensePLSRequest(text).GetAsString(); break;
            case "BorrowLicense": written = new BorrowLicensePLSResponse(text).GetAsString(); break;
            case "ProductsStatus": written = new GetProductsLicensesStatusPLSResponse(text).GetAsString(); break;
            case "LicenseInfo": written = new CheckLicenseInfoServerResponse(text).GetAsString(); break;
            default: written = new CheckUpdateServerResponse(text).GetAsString(); break;
        }
        Assert.Equal(text, written);
    }

    [Fact]
    public void ProductsStatus_ReadsCountsAndLicences()
    {
        var status = new GetProductsLicensesStatusPLSResponse(
            "M1|3|A,5,1,2,[AcquiredLicense]A#10.0.0.1#t#id1,[BorrowedLicense]A#B1#m#u#2026-12-01#2027-06-01");
        NetworkLicenseProductInfo a = status.ProductsLicensesInfo[0];
        // Status code 3 reads as Disabled. The assertions expect 2 unused out of 5 total, with 1
        // borrowed and 2 acquired.
        Assert.Equal(MasterNwLicenseStatus.Disabled, status.MasterNetworkLiceseStatus);
        Assert.Equal(new[] { 5, 1, 2, 2 }, new[] { a.TotalLicenses, a.BorrowedLicensesCount, a.AcquiredLicensesCount, a.UnusedLicenses });
        // The short acquired and borrowed records leave UserName and VersionsInterval null instead
        // of failing.
        Assert.Null(a.AcquiredLicenses[0].UserName);
        Assert.Null(a.BorrowedLicenses[0].VersionsInterval);
        // Writing the same product through the server-side constructor must reproduce the short
        // borrowed record unchanged.
        var server = new GetProductsLicensesStatusPLSResponse(PLSRequestVersion.Request_1_0, "M1", MasterNwLicenseStatus.Activated,
            new List<NetworkLicenseProductInfo> { a });
        Assert.EndsWith("[BorrowedLicense]A#B1#m#u#2026-12-01#2027-06-01", server.GetAsString());
    }
}
