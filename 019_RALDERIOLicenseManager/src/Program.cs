/*
 * Starts the application as a single instance: a named mutex, requested with initial ownership
 * when the type initialises, is tested without waiting. Only the instance that acquires it
 * configures log4net from an XML file beside the executable, logs the assembly version and runs
 * MainForm; a second instance returns silently. Exceptions escaping the form loop are logged as
 * fatal and shown.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using log4net;

namespace RALDERIO.LicenseManager
{
    static class Program
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(Program));
        private static Mutex appMutex = new Mutex(true, "ObdeVex_F1616EFE-F6A5-40f6-AA9A-63DFEBE98E60");

        [STAThread]
        private static void Main()
        {
            if (appMutex.WaitOne(TimeSpan.Zero, true))
            {
                try
                {
                    log4net.Config.XmlConfigurator.Configure(new FileInfo(Path.Combine(Application.StartupPath, "ObdeVex.log4net.xml")));

                    Log.Info("Application start");

                    Assembly assem = Assembly.GetExecutingAssembly();
                    Log.Info("Version: " + assem.GetName().Version);

                    Application.EnableVisualStyles();
                    Application.SetCompatibleTextRenderingDefault(false);
                    Application.Run(new MainForm());
                }
                catch (Exception ex)
                {
                    Log.Fatal(ex);
                    MessageHelper.ShowError(ex);
                }
                finally
                {
                    // Flushes and closes the appenders so the fatal entry reaches the log before
                    // the process exits.
                    LogManager.Shutdown();
                }
            }
        }
    }
}
