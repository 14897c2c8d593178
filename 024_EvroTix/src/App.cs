/*
 * Revit add-in entry point. On startup it opens a trace log beside the assembly, picks the
 * resource language and UI culture from Revit's language, registers the DalroMex companion,
 * records Revit's version and the add-in's parent folder, makes sure a registry key exists, and
 * then builds the ribbon. The stages run in order inside separate try blocks: a log failure does
 * not stop startup, but a failure in the language, registration or ribbon stages shows a message
 * box and returns Failed. The statics it fills (ControlledApp, VersionNumber, RaldeRioPath,
 * Data.Language, Applications) are shared state for the rest of the session. registerPanel
 * reorders the add-in's ribbon tab from a list in the assembly's .config file, and traceLog writes
 * messages to the same trace listeners, tagged with the caller's file, member and line.
 */
using System;
using System.IO;
using System.IO.IsolatedStorage;
using System.Reflection;
using Autodesk.Revit.UI;
using Autodesk.Revit.ApplicationServices;
using System.Windows.Media.Imaging;
using Microsoft.Win32;
using Autodesk.Windows;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using System.Configuration;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;

namespace EvroTix
{
  public partial class App : IExternalApplication
  {
    /// <summary>
    /// The add-in folder doubles as the icon folder; its parent becomes RaldeRioPath in OnStartup.
    /// </summary>
    private static readonly string AddInPath = typeof(App).Assembly.Location;
    private static readonly string ButtonIconsFolder = Path.GetDirectoryName(AddInPath);

    internal static App thisApp = null;

    /// <summary>
    /// Keyed by application name. registerApplication keeps the first instance registered under a
    /// name and ignores later ones.
    /// </summary>
    public static Dictionary<string, IExternalApplication> Applications { get; } = new Dictionary<string, IExternalApplication>();

    /// <summary>
    /// Captured in OnStartup and null before then, so any code that reads it must run after
    /// startup.
    /// </summary>
    internal static ControlledApplication ControlledApp = null;
    /// <summary>
    /// Kept in a static field so the writer for VelvaTro.log stays referenced for the whole
    /// session.
    /// </summary>
    private static TextWriterTraceListener listener = null;

    [System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint = "WritePrivateProfileString", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
    internal static extern bool WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString, string lpFileName);

    /// <summary>
    /// Copies at most nSize characters into lpReturnedString and returns the count copied;
    /// lpDefault is returned when the key is absent.
    /// </summary>
    [System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint = "GetPrivateProfileString", CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true)]
    internal static extern uint GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, string lpReturnedString, uint nSize, string lpFileName);

    /// <summary>
    /// Parent of the add-in folder, set once in OnStartup and null until then.
    /// </summary>
    public static string RaldeRioPath { get; private set; }
    public static string LogConfigFile { get; }
    public static string VersionNumber { get; private set; }

    /// <summary>
    /// Revit calls this when the add-in loads; returning Failed tells Revit the add-in did not
    /// start.
    /// </summary>
    public Result OnStartup(UIControlledApplication application)
    {
      //--  Set log
      // get addin directory

      string CurPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
      // The StreamWriter is opened with append false, so each Revit session truncates the log and
      // starts a fresh file.
      string LogFN = Path.Combine(CurPath, "VelvaTro.log");
      try
      {
        listener = new TextWriterTraceListener(new StreamWriter(LogFN, false), "VelvaTro");
        System.Diagnostics.Trace.Listeners.Add(listener);
        // Removing the Default listener sends trace output only to the registered listeners, such
        // as the log file.
        System.Diagnostics.Trace.Listeners.Remove("Default");
        listener.WriteLine("This is trace listener named \"" + listener.Name + "\"");

        Trace.IndentSize = 3;
        // AutoFlush pushes every trace line to disk at once, so the log is complete up to the last
        // message written.
        Trace.AutoFlush = true;
      }
      catch (Exception ex)
      {
        // If the log file cannot be opened, the error goes to the remaining listeners and startup
        // continues.
        Trace.WriteLine(ex.Message);
        Trace.WriteLine(ex.StackTrace);
        System.Diagnostics.Trace.Flush();
      }
      //-- end of: Set log

      try
      {
        //--  language
        FenroNor.PlantToolsCommon.Language lang;
        Autodesk.Revit.ApplicationServices.LanguageType lt = application.ControlledApplication.Language;
        System.Diagnostics.Trace.WriteLine("LgType: " + lt.ToString());
        // Only the two English variants get English resources; every other Revit language, French
        // and Italian included, gets German.
        if (lt == Autodesk.Revit.ApplicationServices.LanguageType.English_GB ||
            lt == Autodesk.Revit.ApplicationServices.LanguageType.English_USA)
        {
          lang = FenroNor.PlantToolsCommon.Language.English;
        }
        else
        {
          lang = FenroNor.PlantToolsCommon.Language.German;
        }

        FenroNor.Swp.Swp.SetResourcesLanguage(lang);

        // Setting Culture
        try
        {
          // LanguageCode can give a culture that differs from the resource language. For example,
          // Spanish gives German resources but an en-US culture.
          Data.Language = LanguageCode(lt);
        }
        catch (Exception)
        {
          // If building the culture throws, Data.Language and the thread UI culture both fall back
          // to de-DE.
          Data.Language = System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("de-DE");
        }

        System.Diagnostics.Trace.WriteLine("Language: " + Data.Language.Name);
        System.Threading.Thread.CurrentThread.CurrentUICulture = Data.Language;
        //-- end of: language

        thisApp = this;
        // DalroMex (referenced by this add-in) is the companion that the support dialog activates.
        registerApplication("DalroMex", new DalroMex.App());
        // Must be set before VersionNumber below, which reads from it.
        ControlledApp = application.ControlledApplication;
        //--  init static properties
        App.VersionNumber = App.ControlledApp.VersionNumber;
        // For example, with the add-in in C:\AddIns\Tool\x.dll, the icon folder is C:\AddIns\Tool
        // and RaldeRioPath is C:\AddIns.
        App.RaldeRioPath = Directory.GetParent(App.ButtonIconsFolder).FullName;
        String CurrentDLLLocation = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        //-- end of: init static properties

        try
        {
          // Opened writable only to test whether the key already exists; it is closed right after.
          RegistryKey key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\ApplicationManager\Parameter", true);
          // The key is created only when it is missing, so an existing materialName value is never
          // overwritten.
          if (key == null)
          {
            using (RegistryKey SubKEY = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"SOFTWARE\RALDERIO\REVIT\ApplicationManager\Parameter"))
            {
              string time = DateTime.Now.ToString("dd-ss-mm-HH-MM-yy");
              SubKEY.SetValue("materialName", @"", Microsoft.Win32.RegistryValueKind.String);
            }
          }
          // The null-conditional call covers the missing-key path, where nothing was opened.
          key?.Dispose();

        }
        catch (Exception ex)
        {
          // Registry errors are logged and do not stop startup.
          System.Diagnostics.Trace.WriteLine(ex.Message);
          System.Diagnostics.Trace.WriteLine(ex.StackTrace);
          System.Diagnostics.Trace.Flush();
        }

      }
      catch (Exception ex)
      {
        // A failure in the language or registration stages aborts startup before the ribbon is
        // built.
        System.Windows.Forms.MessageBox.Show(ex.ToString());
        return Result.Failed;
      }

      try
      {
        // Ribbon creation runs last, so the culture, ControlledApp and RaldeRioPath are already
        // set when it runs.
        CreateRibbonPanel(application);

        return Autodesk.Revit.UI.Result.Succeeded;
      }
      catch (Exception ex)
      {
        System.Windows.Forms.MessageBox.Show(ex.ToString(), "RALDERIO Tools");
        return Result.Failed;
      }
    }

    public Result OnShutdown(UIControlledApplication a)
    {
      return Result.Succeeded;
    }

    //## Bitmap aus den Resourcen holen  #############################################################################
    private static BitmapSource GetEmbeddedImage(String name)
    {
      try
      {
        // The name must be the full manifest resource name. A missing resource or a decode error
        // throws here and is swallowed, so the caller gets null.
        return BitmapFrame.Create(Assembly.GetExecutingAssembly().GetManifestResourceStream(name));
      }
      catch (Exception)
      {
      }
      return null;
    }

    /// <summary>
    /// Maps Revit's language to de-DE, en-US, fr-FR or it-IT; any language not listed leaves rc
    /// null.
    /// </summary>
    private static System.Globalization.CultureInfo LanguageCode(Autodesk.Revit.ApplicationServices.LanguageType lt)
    {
      System.Globalization.CultureInfo rc = null;

      switch (lt)
      {
        case Autodesk.Revit.ApplicationServices.LanguageType.German: rc = new System.Globalization.CultureInfo("de-DE"); break;
        case Autodesk.Revit.ApplicationServices.LanguageType.English_USA:
        case Autodesk.Revit.ApplicationServices.LanguageType.Spanish:
        case Autodesk.Revit.ApplicationServices.LanguageType.Dutch:
        case Autodesk.Revit.ApplicationServices.LanguageType.Chinese_Simplified:
        case Autodesk.Revit.ApplicationServices.LanguageType.Chinese_Traditional:
        case Autodesk.Revit.ApplicationServices.LanguageType.Japanese:
        case Autodesk.Revit.ApplicationServices.LanguageType.Korean:
        case Autodesk.Revit.ApplicationServices.LanguageType.Russian:
        case Autodesk.Revit.ApplicationServices.LanguageType.Czech:
        case Autodesk.Revit.ApplicationServices.LanguageType.Polish:
        case Autodesk.Revit.ApplicationServices.LanguageType.Hungarian:
        case Autodesk.Revit.ApplicationServices.LanguageType.Brazilian_Portuguese:
        case Autodesk.Revit.ApplicationServices.LanguageType.English_GB: rc = new System.Globalization.CultureInfo("en-US"); break;
        case Autodesk.Revit.ApplicationServices.LanguageType.French: rc = new System.Globalization.CultureInfo("fr-FR"); break;
        case Autodesk.Revit.ApplicationServices.LanguageType.Italian: rc = new System.Globalization.CultureInfo("it-IT"); break;
      }

      return rc;
    }

    /// <summary>
    /// Registration is first-wins: a second call with the same name leaves the first instance in
    /// place.
    /// </summary>
    public static void registerApplication(string appName, IExternalApplication app)
    {
      try
      {
        if (!Applications.ContainsKey(appName))
        {
          Applications.Add(appName, app);
        }
      }
      catch (Exception ex)
      {
        Trace.WriteLine(ex.Message);
        Trace.WriteLine(ex.StackTrace);
        System.Diagnostics.Trace.Flush();
      }
    }

    /// <summary>
    /// Reorders the panels of the add-in's ribbon tab by the comma-separated ApplicationList
    /// setting. Any failure, such as a missing config file, section or key, is only logged.
    /// </summary>
    public static void registerPanel()
    {
      try
      {
        //--- read order of application from config file
        ExeConfigurationFileMap map = new ExeConfigurationFileMap();
        // The settings come from the assembly path plus ".config" (x.dll.config next to x.dll),
        // not from Revit's own configuration.
        map.ExeConfigFilename = typeof(App).Assembly.Location + ".config";
        Configuration config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
        AppSettingsSection appSettings = config.GetSection("ProjectBoxApps") as AppSettingsSection;
        String value = appSettings.Settings["ApplicationList"].Value;
        string[] names = value.Split(',');
        // Entries are trimmed, so "A, B" gives ["A", "B"].
        var order = names.Select(name => name.Trim()).ToList();

        // While it searches for the add-in tab, it prints every named panel of every tab to the
        // debug output.
        foreach (RibbonTab t in ComponentManager.Ribbon.Tabs)
        {
          foreach (Autodesk.Windows.RibbonPanel panel in t.Panels)
          {
            if (panel.Source.Name != null && panel.Source.Name != string.Empty)
            {
              Debug.Print(panel.Source.Name + " -- " + panel.Id);
            }
          }

          // The tab Id is compared with the resource tab name, ignoring case. Only the first
          // matching tab is reordered, because of the break below.
          if (t.Id.Equals(Resources.VelvaTro.TabName, StringComparison.OrdinalIgnoreCase))
          {
            // One slot per list entry. With ApplicationList "B, A" and panels A, B and C, the
            // slots become [B, A] and C gets none.
            Autodesk.Windows.RibbonPanel[] sortedPanels = new Autodesk.Windows.RibbonPanel[order.Count];

            foreach (Autodesk.Windows.RibbonPanel p in t.Panels)
            {
              foreach (string name in order)
              {
                if (p.Source.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
                {
                  // IndexOf returns the first position, so a name listed twice fills only its
                  // first slot. If two panels share a name, the later one ends up in the slot.
                  int index = order.IndexOf(name);
                  sortedPanels[index] = p;
                }
              }
            }

            // Panels not named in the list are gone once the tab is cleared; only filled slots are
            // added back, in list order.
            t.Panels.Clear();

            foreach (Autodesk.Windows.RibbonPanel p in sortedPanels)
            {
              if (p != null)
                t.Panels.Add(p);
            }

            break;
          }
        }
      }
      catch (Exception ex)
      {
        Trace.WriteLine(ex.Message);
        Trace.WriteLine(ex.StackTrace);
        System.Diagnostics.Trace.Flush();
      }
    }

    /// <summary>
    /// File, member and line are taken from the call site, so callers pass only text. The output is
    /// "[time]:path", then a tab-indented "Member(42): text" line.
    /// </summary>
    public static void traceLog(string text,
        [System.Runtime.CompilerServices.CallerFilePath] string file = "",
        [System.Runtime.CompilerServices.CallerMemberName] string member = "",
        [System.Runtime.CompilerServices.CallerLineNumber] int line = 0)
    {
      StackTrace st = new StackTrace(1);
      StackFrame sf = st.GetFrame(0);

      System.Diagnostics.Trace.WriteLine($"[{DateTime.Now}]:{file}" + "\n\t" + $"{member}({line}): {text}");
      System.Diagnostics.Trace.Flush();
    }
  }
}
