using System;
using System.Linq;
using System.Windows.Forms;
using Xunit;

// Windows Forms runs on one thread here, so the tests run one after another.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace FenroNor.PlantToolsCommon.Tests
{
    /// <summary>
    /// Runs an action on the newest modal dialog once the modal loop of the code under test runs.
    /// </summary>
    static class DialogTestHelper
    {
        public static void OnDialog(Action<Form> action)
        {
            Timer timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                Form form = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible);
                if (form == null)
                    return;
                timer.Stop();
                timer.Dispose();
                action(form);
            };
            timer.Start();
        }

        public static T Find<T>(Control parent, string name) where T : Control
        {
            return (T)parent.Controls.Find(name, true).Single();
        }

        public static void Click(Form form, string buttonName)
        {
            Find<Button>(form, buttonName).PerformClick();
        }
    }
}
