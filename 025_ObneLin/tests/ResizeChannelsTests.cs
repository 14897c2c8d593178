/*
 * Starts the ObneLin add-in on a cleared ribbon with pipes.xml loaded. It checks the ribbon
 * button, the reset of stored settings under Key, the DN list, the resizing of picked pipes and
 * the selection filter. Requests go through the modeless form or straight to a RequestHandler, and
 * ExternalEvent.RunPending performs them. Each test removes Key from the current user's registry
 * at its end, so the next startup finds only what it writes itself.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Application = Autodesk.Revit.ApplicationServices.Application;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Windows;
using Microsoft.Win32;
using Xunit;

// App.ThisApp, its form, Data and the ribbon are static: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ObneLin.Tests
{
    public class ResizeChannelsTests
    {
        /// <summary>
        /// Registry path below HKEY_CURRENT_USER where startup writes its settings; the tests
        /// delete the whole tree afterwards.
        /// </summary>
        const string Key = @"SOFTWARE\RALDERIO\REVIT\2019\ResizeChannels";
        static readonly string Model = Path.Combine(Path.GetDirectoryName(typeof(ResizeChannelsTests).Assembly.Location), "..", "..", "..", "pipes.xml");

        Document doc;

        /// <summary>Starts the add-in on a fresh ribbon with pipes.xml open and the given picks queued.</summary>
        UIApplication Start(params int[] picks)
        {
            // Clearing the tabs lets each start build the RALDERIO tab anew.
            ComponentManager.Ribbon.Tabs.Clear();
            Application app = new Application();
            doc = Document.FromXml(File.ReadAllText(Model), app);
            UIApplication uiapp = new UIApplication(app) { ActiveUIDocument = new UIDocument(doc) };
            foreach (int id in picks)
                uiapp.ActiveUIDocument.Selection.Picks.Enqueue(new Reference(new ElementId(id), null));
            Assert.Equal(Result.Succeeded, new App().OnStartup(new UIControlledApplication(uiapp)));
            return uiapp;
        }

        /// <summary>
        /// Diameter in millimetres: the model stores feet, and 1 ft is 304.8 mm, so a 50 mm pipe
        /// holds about 0.16404 ft.
        /// </summary>
        double DN(int id) { return doc.GetElement(new ElementId(id)).get_Parameter(BuiltInParameter.RBS_PIPE_DIAMETER_PARAM).AsDouble() * 304.8; }

        [Fact]
        public void Startup_builds_the_ribbon_and_resets_outdated_settings()
        {
            // Seeds a timestamp lower than the one startup writes and an extra value, both of
            // which startup must replace or remove.
            using (RegistryKey reg = Registry.CurrentUser.CreateSubKey(Key + @"\Parameter"))
            {
                reg.SetValue("timestamp", 20120101, RegistryValueKind.DWord);
                reg.SetValue("old", "x");
            }
            UIApplication uiapp = Start();
            PushButton button = (PushButton)uiapp.GetRibbonPanels("RALDERIO").Single(p => p.Name == "ResizeChannels").GetItems().Single();
            Assert.Equal("ObneLin.CmdResizeChannels", button.ClassName);
            // Startup has rewritten the timestamp and dropped the seeded extra value.
            using (RegistryKey reg = Registry.CurrentUser.OpenSubKey(Key + @"\Parameter"))
            {
                Assert.Equal(20140902, (int)reg.GetValue("timestamp"));
                Assert.Null(reg.GetValue("old"));
            }
            Registry.CurrentUser.DeleteSubKeyTree(Key);
        }

        [Fact]
        public void The_form_gets_the_DN_list_and_resizes_the_picked_pipes()
        {
            // Pipes 10, 11 and 12, fitting 20 and duct 30 are queued as the picks for the resize
            // request.
            UIApplication uiapp = Start(10, 11, 12, 20, 30);
            string message = "";
            Assert.Equal(Result.Succeeded, new CmdResizeChannels().Execute(new ExternalCommandData(uiapp), ref message, new ElementSet()));
            ResizeChannels_ModelessForm form = App.ThisApp.MyForm;
            try
            {
                form.MakeRequest(new ExchangeRequest { ReqId = RequestId.GetDNlist });
                // Only Exit stays enabled while the request waits for Revit.
                Assert.Single(form.Controls.Cast<Control>(), c => c.Enabled);
                // MakeRequest only raises the event; running it fills the list and enables the
                // controls again.
                ExternalEvent.RunPending(uiapp);
                Assert.All(form.Controls.Cast<Control>(), c => Assert.True(c.Enabled));
                // The pipes' sizes in millimetres, each once, smallest first.
                Assert.Equal(new[] { 50.0, 80.0 }, Data.dnListe);
                Assert.Same(Data.dnListe, ResizeChannels_ModelessForm.ComboBox_DN.DataSource);

                // The handler converts 80 mm to feet and sets that on the picked pipes.
                form.MakeRequest(new ExchangeRequest { ReqId = RequestId.ResizeChannels, DnValue = 80 });
                ExternalEvent.RunPending(uiapp);
                // Rounding to six places hides the error left by the feet to millimetre round
                // trip.
                Assert.Equal(new[] { 80.0, 80.0, 80.0 }, new[] { DN(10), DN(11), DN(12) }.Select(d => System.Math.Round(d, 6)));
                // Pipe 12 already had DN 80; the fitting and the refused duct are not changed.
                Assert.Equal("Transaction \"resize Channels\": modified Pipe 10 \"Pipe DN 50\", Pipe 11 \"Pipe DN 50\"", doc.ChangeLog.Single());
            }
            finally { form.Close(); Registry.CurrentUser.DeleteSubKeyTree(Key, false); }
        }

        [Fact]
        public void Resize_without_picks_changes_nothing()
        {
            UIApplication uiapp = Start();
            // Without the form, the request is stored with MakeXRequest and the handler is run
            // directly, with no picks queued.
            RequestHandler handler = new RequestHandler();
            handler.Request.MakeXRequest(new ExchangeRequest { ReqId = RequestId.ResizeChannels, DnValue = 100 });
            handler.Execute(uiapp);
            Assert.Empty(doc.ChangeLog);
            // Pipe 10 keeps 50 mm, compared to six decimal places.
            Assert.Equal(50, DN(10), 6);
            Registry.CurrentUser.DeleteSubKeyTree(Key, false);
        }

        [Fact]
        public void The_selection_filter_takes_pipes_fittings_and_accessories_only()
        {
            Start();
            MEPElementsSelectionFilter filter = new MEPElementsSelectionFilter(doc);
            // Pipe 10 and fitting 20 are allowed; duct 30 is refused.
            Assert.True(filter.AllowElement(doc.GetElement(new ElementId(10))));
            Assert.True(filter.AllowElement(doc.GetElement(new ElementId(20))));
            Assert.False(filter.AllowElement(doc.GetElement(new ElementId(30))));
            Registry.CurrentUser.DeleteSubKeyTree(Key, false);
        }
    }
}
