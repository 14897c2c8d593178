/*
 * Tests the license manager's window, its settings dialog and ServerLink against an HTTP listener
 * on loopback that plays the licensing service. One listener instance is shared by all tests of
 * the class, and each test first resets its status text to null, so the service starts out
 * unreachable. UI results are awaited by pumping the WinForms message loop until the polled data
 * appears, and message boxes are closed by a timer that records their texts. One test also starts
 * an activation server process and reads what it received from that process's output.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon;
using FenroNor.Swp;
using RALDERIO.LicenseManager;
using Xunit;
using Res = RALDERIO.LicenseManager.Resources.Resources;

namespace ObdeVex.Tests
{
    /// <summary>
    /// Plays the licensing service (020) on its port for ServerLink: answers the status and host
    /// name requests and records the request types it gets; with no status text it drops the
    /// connection, as an unreachable service. It holds the port for all tests of the class and
    /// waits while 020's tests hold it.
    /// </summary>
    public sealed class ServiceOnLoopback : IDisposable
    {
        /// <summary>
        /// Created once in the constructor loop and closed in Dispose, which also ends the serving
        /// thread.
        /// </summary>
        private HttpListener m_listener;
        /// <summary>
        /// Filled by the serving thread and counted by the tests, so both sides lock on the list
        /// itself.
        /// </summary>
        public readonly List<string> RequestTypes = new List<string>();
        /// <summary>
        /// Set by the tests between polls; null makes every request be dropped.
        /// </summary>
        public string StatusText;

        public ServiceOnLoopback()
        {
            Stopwatch watch = Stopwatch.StartNew();
            // A failing Start is retried every 300 ms; after 60 seconds the filter no longer
            // matches and the exception fails the fixture.
            while (m_listener == null)
            {
                HttpListener listener = new HttpListener();
                listener.Prefixes.Add("http://127.0.0.1:19801/NetworkLicense/");
                try
                {
                    listener.Start();
                    m_listener = listener;
                }
                catch (Exception) when (watch.ElapsedMilliseconds < 60000)
                {
                    Thread.Sleep(300);
                }
            }
            // A background thread does not keep the test process alive if Dispose is never
            // reached.
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public int Count(PLSRequestType type)
        {
            // Request types are stored as header strings, so the enum is compared by its name.
            lock (RequestTypes) return RequestTypes.Count(t => t == type.ToString());
        }

        private void Serve()
        {
            try
            {
                while (true)
                {
                    // Blocks until a request arrives and throws once the listener is closed, which
                    // ends the loop through the catch.
                    HttpListenerContext context = m_listener.GetContext();
                    string type = context.Request.Headers["RequestType"];
                    // Recorded before answering, so dropped requests are counted too.
                    lock (RequestTypes) RequestTypes.Add(type);
                    if (StatusText == null)
                    {
                        // Aborting resets the connection without an answer, which ServerLink
                        // reports as an unreachable service.
                        context.Response.Abort();
                        continue;
                    }
                    // The status request gets the status text, the host name request gets
                    // "licensehost", and every other type, such as a license change notification,
                    // gets an empty body.
                    string answer = type == PLSRequestType.GetProductsLicensesStatus.ToString() ? StatusText
                        : type == PLSRequestType.GetServiceHostName.ToString() ? "licensehost" : string.Empty;
                    byte[] data = Encoding.UTF8.GetBytes(answer);
                    context.Response.OutputStream.Write(data, 0, data.Length);
                    context.Response.Close();
                }
            }
            catch (Exception)
            {
                // listener stopped
            }
        }

        public void Dispose()
        {
            m_listener.Close();
        }
    }

    /// <summary>
    /// The class fixture gives every test the same listener, so the port is taken only once.
    /// </summary>
    public class LicenseManagerTests : IClassFixture<ServiceOnLoopback>
    {
        /// <summary>
        /// Vendor server address of the links whose tests never reach it.
        /// </summary>
        private const string NotCalled = "http://localhost/NotCalled/";
        private readonly ServiceOnLoopback m_service;

        public LicenseManagerTests(ServiceOnLoopback service)
        {
            m_service = service;
            // Every test starts with an unreachable service unless it sets a status text.
            m_service.StatusText = null;
        }

        private static bool PumpUntil(Func<bool> done, int milliseconds = 15000)
        {
            Stopwatch watch = Stopwatch.StartNew();
            while (!done() && watch.ElapsedMilliseconds < milliseconds)
            {
                // DoEvents runs the BeginInvoke callbacks that carry notifications to the form.
                Application.DoEvents();
                Thread.Sleep(20);
            }
            // Checked once more after the timeout, so the result reflects the final state.
            return done();
        }

        private static T Find<T>(Control parent, string name) where T : Control
        {
            // Searches nested controls too; Single fails the test when the name matches no control
            // or more than one.
            return (T)parent.Controls.Find(name, true).Single();
        }

        /// <summary>
        /// Runs the action while a timer closes every message box it opens; returns their texts.
        /// </summary>
        private static List<string> AnswerMessageBoxes(Action action)
        {
            List<string> texts = new List<string>();
            // A WinForms timer ticks from the message loop, and a modal message box runs its own
            // loop, so the tick can close it.
            using (System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 100 })
            {
                timer.Tick += (s, e) =>
                {
                    foreach (MessageForm box in Application.OpenForms.OfType<MessageForm>().ToList())
                    {
                        // Texts of the box and of all its nested controls are joined with
                        // newlines.
                        texts.Add(string.Join("\n", AllTexts(box)));
                        box.Close();
                    }
                };
                timer.Start();
                action();
            }
            return texts;
        }

        private static IEnumerable<string> AllTexts(Control control)
        {
            // Lists the control's own text first, then its children's texts depth first.
            return new[] { control.Text }.Concat(control.Controls.Cast<Control>().SelectMany(AllTexts));
        }

        [Fact]
        public void MainWindowShowsTheServiceUnreachable()
        {
            using (MainForm form = new MainForm(new Settings { ServerAddress = "127.0.0.1" }))
            {
                form.Show();
                Label status = Find<Label>(form, "m_statusTxtLbl");
                // Checked before pumping: no notification can have been applied yet.
                Assert.Equal(Res.LocatingService, status.Text);
                Assert.True(PumpUntil(() => status.Text == Res.LicensesServiceUnreachable));
                Assert.Empty(Find<ListView>(form, "m_productsListView").Items);
                form.Close();
            }
        }

        [Fact]
        public void MainWindowShowsTheProductsOfTheServiceStatus()
        {
            // Automatic checking is off so that no license change notification is sent during the
            // test.
            using (MainForm form = new MainForm(new Settings { ServerAddress = "127.0.0.1", AutomaticUpdateCheck = false }))
            {
                // product: name, total, borrowed, acquired, then rental periods, acquired and borrowed licenses
                m_service.StatusText = "TEST-SN|1|Plant3D,5,1,2,[RentalPeriod]5#2026-01-01#2026-12-31"
                    + ",[AcquiredLicense]Plant3D#10.0.0.5#10:00#1#alice#PC1,[AcquiredLicense]Plant3D#10.0.0.6#10:05#2#carol#PC2"
                    + ",[BorrowedLicense]Plant3D#BSN#PC9#bob#2026-12-01#2026-12-31;PID,3,0,0";
                // Shown only after the status text is set, so the first poll already gets the
                // products.
                form.Show();
                ListView products = Find<ListView>(form, "m_productsListView");
                // Two products are expected, and the second one, with 3 total and nothing acquired
                // or borrowed, shows 3 unused.
                Assert.True(PumpUntil(() => products.Items.Count == 2));

                Assert.Equal(new[] { "Plant3D", "5", "2", "1", "2" }, products.Items[0].SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text));
                Assert.Equal(new[] { "PID", "3", "0", "0", "3" }, products.Items[1].SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text));
                Assert.Equal("licensehost", Find<Label>(form, "m_statusTxtLbl").Text);
                Assert.Equal(Res.NetworkLicenseActivated, Find<Label>(form, "m_licenseTxtLbl").Text);
                Assert.Equal("TEST-SN", Find<TextBox>(form, "m_serialNumberTxtBox").Text);

                // Selecting fills the detail tabs at once, so they are checked without pumping.
                products.Items[0].Selected = true;
                ListView acquired = Find<ListView>(form, "m_acquiredListView");
                Assert.Equal(new[] { "alice", "carol" }, acquired.Items.Cast<ListViewItem>().Select(i => i.Text));
                Assert.Equal("10.0.0.5", acquired.Items[0].SubItems[1].Text);
                ListViewItem borrowed = Find<ListView>(form, "m_borrowedListView").Items.Cast<ListViewItem>().Single();
                Assert.Equal(new[] { "BSN", "PC9", "bob" }, borrowed.SubItems.Cast<ListViewItem.ListViewSubItem>().Take(3).Select(s => s.Text));
                Assert.Equal("5", Find<ListView>(form, "m_rentalListView").Items.Cast<ListViewItem>().Single().Text);

                // a service without a master license
                m_service.StatusText = "|0";
                // An empty serial number and no products leave the list empty and the no-license
                // text.
                Assert.True(PumpUntil(() => products.Items.Count == 0));
                Assert.Equal(Res.NoNetworkLicensePresent, Find<Label>(form, "m_licenseTxtLbl").Text);
                form.Close();
            }
        }

        [Fact]
        public void LicenseOperationsNeedTheServiceLocated()
        {
            // The service stays unreachable, so each operation must fail before the vendor server
            // address is used.
            ServerLink link = new ServerLink("127.0.0.1", NotCalled, new ConnectionSettings());
            try
            {
                Action[] operations =
                {
                    () => link.Activate("00000-00000-000000-0", new ConnectionSettings()),
                    () => link.ImportAndActivate("import.lic", new ConnectionSettings()),
                    () => link.Export("export.lic", new ConnectionSettings()),
                    () => link.LicenseUpdate(new ConnectionSettings())
                };
                foreach (Action operation in operations)
                {
                    // Assert.Throws requires the exact Exception type, carrying the unreachable
                    // text as its message.
                    Assert.Equal(Res.LicensesServiceUnreachable, Assert.Throws<Exception>(operation).Message);
                }
            }
            finally
            {
                link.Close();
            }
        }

        [Fact]
        public void ActivateIsRefusedByTheActivationServer()
        {
            // the program's vendor server setting, pointed at the stand-in that the test starts
            RALDERIO.LicenseManager.Properties.Settings.Default["ServerURL"] = "http://127.0.0.1:18019/Activation/";
            Uri vendorUrl = new Uri(RALDERIO.LicenseManager.Properties.Settings.Default.ServerURL);
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ActivationServer.exe")
                + "\" --port " + vendorUrl.Port + " --stdin") { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true };
            using (Process server = Process.Start(start))
            using (MainForm form = new MainForm(new Settings { ServerAddress = "127.0.0.1", AutomaticUpdateCheck = false }))
            {
                // Waits for the server's first output line, so the activation request cannot
                // arrive before it listens.
                Assert.Contains("listening", server.StandardOutput.ReadLine());
                m_service.StatusText = "|0";
                // Baseline for checking that a refused activation sends no license change
                // notification.
                int notifications = m_service.Count(PLSRequestType.LicenseChangedNotification);
                form.Show();
                // The host name appearing proves the link has located the service before
                // activating.
                Assert.True(PumpUntil(() => Find<Label>(form, "m_statusTxtLbl").Text == "licensehost"));
                Find<TextBox>(form, "m_serialNumberTxtBox").Text = "00000-00000-000000-0";

                // The menu click runs RunOperation, whose single error box is closed and recorded.
                List<string> shown = AnswerMessageBoxes(() => ((ToolStripMenuItem)form.MainMenuStrip.Items["m_licensingMenu"]).DropDownItems["m_activateMenuItem"].PerformClick());
                form.Close();
                // Once its input is closed the server ends, and ReadToEnd returns everything it
                // printed.
                server.StandardInput.Close();
                string served = server.StandardOutput.ReadToEnd();

                Assert.Contains("RequestType=NetworkActivation", served);
                // The refusal text is read from the Swp library's resources under its key.
                string refusal = new System.Resources.ResourceManager("FenroNor.Swp.Resources.Swp", typeof(SwpException).Assembly).GetString("Msg_InvalidSerialNumber");
                Assert.Contains(Res.Msg_MasterNwLicenseActivationFailed + Environment.NewLine + refusal, Assert.Single(shown));
                Assert.Equal(notifications, m_service.Count(PLSRequestType.LicenseChangedNotification));
            }
        }

        [Fact]
        public void SettingsDialogSavesTheSettingsAsXml()
        {
            string fileName = Path.Combine(Path.GetTempPath(), "ObdeVexSettingsTest.xml");
            // Deleted first so that only a file written by the dialog can satisfy the loads below.
            File.Delete(fileName);
            Settings settings = new Settings { FileName = fileName };
            using (SettingsForm form = new SettingsForm(settings))
            {
                form.Show();
                Find<RadioButton>(form, "m_germanRadioBtn").Checked = true;
                Find<TextBox>(form, "m_serverAddressTxtBox").Text = "licsrv";
                Find<CheckBox>(form, "m_automaticUpdateChkBox").Checked = false;
                // OK saves to the settings' FileName and sets the dialog result.
                Find<Button>(form, "m_okBtn").PerformClick();
                Assert.Equal(DialogResult.OK, form.DialogResult);
            }

            Settings loaded = Settings.FromXmlFile(fileName);
            Assert.Equal(FenroNor.PlantToolsCommon.Language.German, loaded.Language);
            Assert.Equal("licsrv", loaded.ServerAddress);
            Assert.False(loaded.AutomaticUpdateCheck);
            // The proxy type was never changed, so the default is expected back.
            Assert.Equal(ProxySettingsType.None, loaded.ConnectionSettings.ProxySettingsType);
            Assert.Equal(fileName, loaded.FileName);
            File.Delete(fileName);
        }

        [Fact]
        public void SettingsDialogRefusesAnInvalidProxyAndSavesNothing()
        {
            string fileName = Path.Combine(Path.GetTempPath(), "ObdeVexInvalidSettingsTest.xml");
            File.Delete(fileName);
            Settings settings = new Settings { FileName = fileName };
            // A custom proxy with a port but no server name must be refused.
            settings.ConnectionSettings = new ConnectionSettings { ProxySettingsType = ProxySettingsType.Custom, ProxyServerPort = 8080 };
            using (SettingsForm form = new SettingsForm(settings))
            {
                form.Show();
                List<string> shown = AnswerMessageBoxes(() => Find<Button>(form, "m_okBtn").PerformClick());
                Assert.Contains(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidProxyServerName, Assert.Single(shown));
                // The dialog stays open after the refusal, and the missing file shows nothing was
                // saved.
                Assert.True(form.Visible);
                Assert.NotEqual(DialogResult.OK, form.DialogResult);
            }
            Assert.False(File.Exists(fileName));
        }

        [DllImport("libc")]
        private static extern int creat(string path, int mode);

        [DllImport("libc")]
        private static extern int close(int fd);

        [DllImport("libc")]
        private static extern int unlink(string path);

        /// <summary>
        /// The automatic check opens the license file and tells the service; only when asked, and
        /// once per link. Mono has no common documents folder, so the program's file name is
        /// relative, with backslashes: an empty file of that name stands in the working folder.
        /// </summary>
        [Fact]
        public void AutomaticLicenseCheckRunsOnceAndOnlyWhenEnabled()
        {
            string licenseFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), @"RALDERIO\ObdeVex\license.lic");
            // creat returns -1 on failure and close(-1) returns -1, so the assertion holds only if
            // both the creation and the close succeeded.
            Assert.Equal(0, close(creat(licenseFile, 420)));
            try
            {
                m_service.StatusText = "SN|1";
                // The disabled case runs first, then the enabled one, each on a new link.
                foreach (bool enabled in new[] { false, true })
                {
                    ServerLink link = new ServerLink("127.0.0.1", NotCalled, new ConnectionSettings()) { CheckLicenseAutomatically = enabled };
                    int before = m_service.Count(PLSRequestType.LicenseChangedNotification);
                    int polls = m_service.Count(PLSRequestType.GetProductsLicensesStatus);
                    // Waiting for two status polls after the baseline shows that the automatic
                    // check does not repeat on later polls.
                    Assert.True(PumpUntil(() => m_service.Count(PLSRequestType.GetProductsLicensesStatus) >= polls + 2));
                    link.Close();
                    Assert.Equal(enabled ? 1 : 0, m_service.Count(PLSRequestType.LicenseChangedNotification) - before);
                }
            }
            finally
            {
                // Runs even when an assertion fails, so the empty file does not stay in the
                // working folder.
                unlink(licenseFile);
            }
        }
    }
}
