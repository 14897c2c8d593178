/*
 * A support and configuration window for a Revit add-in. The constructor keeps the command data,
 * sets the thread's UI culture, fills in translated captions and builds the title from the Revit
 * version. It then enables the unlock and proxy buttons for each companion application that has an
 * entry in App.Applications. Those buttons look up the registered IExternalApplication by key,
 * call a parameterless public method on it by name through reflection, and close the dialog once
 * the call returns. Helper buttons work on the active Revit document through the stored command
 * data. Most handlers catch exceptions and write them to Trace.
 */
#region Namespaces
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Reflection;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.UI;
using Autodesk.Revit.Exceptions;
using System.Diagnostics;
using System.Linq;
using Autodesk.Revit.DB;
using VelvaTro_Utils;
#endregion

namespace EvroTix
{
  /// <summary>
  /// Interaction logic for WpfDialogSupport.xaml
  /// </summary>
  public partial class WpfDialogSupport : Window
  {
    // Getter
    public Button Button_projectBOX_freischalten { get { return m_button_projectBOX_freischalten; } }
    public Button Button_parametertool_freischalten { get { return m_button_parametertool_freischalten; } }
    /// <summary>
    /// This property returns m_button_openingsTransfer_freischalten, the button whose handler
    /// targets the "SyroRen" entry, even though the property name ends in "Import".
    /// </summary>
    public Button Button_openingsTransferImport_freischalten { get { return m_button_openingsTransfer_freischalten; } }

    /// <summary>
    /// Set once in the constructor. The helper handlers read Application.ActiveUIDocument from it
    /// when clicked, so they act on whichever document is active at that moment, not the one active
    /// when the dialog opened.
    /// </summary>
    private ExternalCommandData CommandData;

    /// <summary>
    /// Static, so it is computed once, when the type is first initialised, from the assembly that
    /// contains App. m_addinDirectory is derived from it.
    /// </summary>
    static string m_addInPath = typeof(App).Assembly.Location;
    static string m_addinDirectory = Path.GetDirectoryName(m_addInPath);

    /// <summary>
    /// Class constructor
    /// </summary>
    public WpfDialogSupport(ExternalCommandData commandData)
    {
      // Must run first, because the named controls used below stay null until the XAML has been
      // loaded.
      InitializeComponent();

      CommandData = commandData;

      // Set the current culture.
      System.Threading.Thread.CurrentThread.CurrentUICulture = EvroTix.Data.Language;

      // Localizes the restof the text on the form
      this.Localize();

      // The executing assembly's file version serves as the fallback label for Revit versions the
      // switch does not list.
      FileVersionInfo myFileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location);

      string versionRevit = string.Empty;
      // Example: App.VersionNumber "2019" yields the V2019 resource string, while any unlisted
      // value such as "2021" falls to the default and shows the assembly's file version.
      switch (App.VersionNumber)
      {
        case "2016": versionRevit = EvroTix.Resources.VelvaTro.V2016; break;
        case "2017": versionRevit = EvroTix.Resources.VelvaTro.V2017; break;
        case "2018": versionRevit = EvroTix.Resources.VelvaTro.V2018; break;
        case "2019": versionRevit = EvroTix.Resources.VelvaTro.V2019; break;
        case "2020": versionRevit = EvroTix.Resources.VelvaTro.V2020; break;
        default: versionRevit = myFileVersionInfo.FileVersion; break;
      }

      // Replaces the title that Localize just set, so the window ends up titled "ProjectBox "
      // followed by the version label.
      this.Title = "ProjectBox " + versionRevit;

      // Each block enables controls only when its key is present. Otherwise the controls keep
      // whatever state the XAML gives them.
      try
      {
        // Wenn das Application schon geladen ist, Button "freischalten" und "proxy" aktivieren.

        if (App.Applications.ContainsKey("SyroRen"))
        {
          m_button_openingsTransfer_freischalten.IsEnabled = true;
          m_button_proxyOpeningsTransfer.IsEnabled = true;
        }
        if (App.Applications.ContainsKey("VelvaTro_ParameterTool"))
        {
          m_button_parametertool_freischalten.IsEnabled = true;
          m_button_proxyParametertool.IsEnabled = true;
        }
        if (App.Applications.ContainsKey("DalroMex"))
        {
          // Only the "DalroMex" entry enables the whole helper-functions tab, besides its own
          // unlock and proxy buttons.
          tabItem_helperFunctions.IsEnabled = true;
          m_button_projectBOX_freischalten.IsEnabled = true;
          m_button_proxyProjectBox.IsEnabled = true;
        }
      }
      catch (Exception e)
      {
        // A failure here is logged and construction continues, so the window still opens with its
        // default button states.
        Trace.WriteLine(e.Message);
        Trace.WriteLine(e.StackTrace);
        Trace.Flush();
      }
    }


    #region Localize
    /// <summary>
    /// Assigns every caption from the resource class. The thread's UI culture must already be set
    /// for the right language to appear. Any missing control or resource throws, and the exception
    /// is traced rather than rethrown, which leaves the remaining captions unassigned.
    /// </summary>
    internal void Localize()
    {
      try
      {
        this.Title = EvroTix.Resources.VelvaTro.dialogConfiguration;
        this.tabItem_support.Header = EvroTix.Resources.VelvaTro.support;
        this.m_button_website.Content = EvroTix.Resources.VelvaTro.website;
        this.m_button_manual_exe.Content = EvroTix.Resources.VelvaTro.manual_exe;
        this.m_button_manual.Content = EvroTix.Resources.VelvaTro.manual;
        this.m_button_email.Content = EvroTix.Resources.VelvaTro.email;
        this.m_button_netViewer.Content = EvroTix.Resources.VelvaTro.netViewer;
        this.m_button_termsOfUse.Content = EvroTix.Resources.VelvaTro.termsOfUse;

        this.tabItem_freischalten.Header = EvroTix.Resources.VelvaTro.freischalten;
        this.m_button_projectBOX_freischalten.Content = EvroTix.Resources.VelvaTro.freischalten;
        this.m_button_parametertool_freischalten.Content = EvroTix.Resources.VelvaTro.freischalten;
        this.m_button_openingsTransfer_freischalten.Content = EvroTix.Resources.VelvaTro.freischalten;
        this.m_button_proxyProjectBox.Content = EvroTix.Resources.VelvaTro.proxy;
        this.m_button_proxyParametertool.Content = EvroTix.Resources.VelvaTro.proxy;
        this.m_button_proxyOpeningsTransfer.Content = EvroTix.Resources.VelvaTro.proxy;

        this.tabItem_helperFunctions.Header = EvroTix.Resources.VelvaTro.helperFunctions;
        this.m_button_checkFamilyTypeParameterGUIDs.Content = EvroTix.Resources.VelvaTro.checkFamilyTypeParameterGUIDs;
        this.m_button_logFile.Content = EvroTix.Resources.VelvaTro.logFile;
        this.m_button_deleteEnergyModel.Content = EvroTix.Resources.VelvaTro.deleteEnergyModel;
        this.m_button_deleteStandardMaterials.Content = EvroTix.Resources.VelvaTro.deleteStandardMaterials;
        this.m_button_deleteSharedParameter.Content = EvroTix.Resources.VelvaTro.deleteSharedParameter;
      }
      catch (Exception e)
      {
        Trace.WriteLine(e.Message);
        Trace.WriteLine(e.StackTrace);
        Trace.Flush();
      }
    }
    #endregion Localize


    #region Button_OK_Click
    void Button_OK_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        // Closing the window ends a ShowDialog call made by the caller, if it was opened that way.
        Close();
      }
      catch (Exception ex)
      {
        Trace.WriteLine(ex.Message);
        Trace.WriteLine(ex.StackTrace);
        Trace.Flush();
      }
    }
    #endregion Button_OK_Click


    #region TabControl_SelectionChanged
    private void TabControl_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
    }
    #endregion TabControl_SelectionChanged


    #region TabItem_Information
    private void Button_website_Click(object sender, RoutedEventArgs e)
    {
      // Hands the web address to the shell, which opens it in the default browser.
      System.Diagnostics.Process.Start("http://www.support-portal.example");
    }

    private void Button_manual_exe_Click(object sender, RoutedEventArgs e)
    {
      // The manual is expected under a fixed subfolder of the shared Documents folder for all
      // users, not under the user's own profile.
      string manualPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
      manualPath = Path.Combine(manualPath, "RaldeRio\\Handbuch\\REVIT_projectBox_Handbuch.exe");
      if (File.Exists(manualPath) == false)
      {
        // A missing file triggers a WinForms message box and an early return, so Process.Start is
        // never called with a path that does not exist.
        System.Windows.Forms.MessageBox.Show(EvroTix.Resources.VelvaTro.ToolsHandbookNotFound, EvroTix.Resources.VelvaTro.ToolsHandbook, System.Windows.Forms.MessageBoxButtons.OK);
        return;
      }
      System.Diagnostics.Process.Start(manualPath);

    }

    private void Button_manual_Click(object sender, RoutedEventArgs e)
    {
      string manualPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
      // Same lookup as the .exe manual, but for the PDF. This dialog's caption is a literal
      // string, not a resource.
      manualPath = Path.Combine(manualPath, "RaldeRio\\Handbuch\\REVIT_projectBox_Handbuch.pdf");
      if (File.Exists(manualPath) == false)
      {
        System.Windows.Forms.MessageBox.Show(EvroTix.Resources.VelvaTro.ToolsHandbookNotFound, "RALDERIO Tools Handbuch", System.Windows.Forms.MessageBoxButtons.OK);
        return;
      }
      System.Diagnostics.Process.Start(manualPath);
    }

    private void ButtonEmail_Click(object sender, RoutedEventArgs e)
    {
      // Rebuilds the same version label as the constructor. Both switches need the same cases, or
      // the mail body and the window title will disagree.
      string versionRevit = string.Empty;
      FileVersionInfo myFileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location);
      switch (App.VersionNumber)
      {
        case "2016": versionRevit = EvroTix.Resources.VelvaTro.V2016; break;
        case "2017": versionRevit = EvroTix.Resources.VelvaTro.V2017; break;
        case "2018": versionRevit = EvroTix.Resources.VelvaTro.V2018; break;
        case "2019": versionRevit = EvroTix.Resources.VelvaTro.V2019; break;
        case "2020": versionRevit = EvroTix.Resources.VelvaTro.V2020; break;
        default: versionRevit = myFileVersionInfo.FileVersion; break;
      }
      // Starting a mailto URI makes the shell open the default mail client with the version label
      // in the body.
      System.Diagnostics.Process.Start("mailto:support@support-portal.example?body=Support zu welriria Revit ProjectBox: " + versionRevit);
    }

    private void ButtonNetViewer_Click(object sender, RoutedEventArgs e)
    {
      System.Diagnostics.Process.Start("https://fastsupport.gotoassist.com/");
    }

    private void Button_termsOfUse_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        // The configuration file is located next to the assembly that contains App, by appending
        // ".config" to its full path.
        ExeConfigurationFileMap fileMap = new ExeConfigurationFileMap();

        fileMap.ExeConfigFilename = typeof(App).Assembly.Location + ".config";
        Configuration config = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None);

        ConfigurationSection section = config.GetSection("ProjectBoxApps");

        string manualPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
        manualPath = Path.Combine(manualPath, "RaldeRio\\Handbuch\\Revit_ProjectBox_Software_Lizenzvertrag.pdf");
        // Unlike the manual buttons, a missing licence PDF returns silently without a message.
        if (!File.Exists(manualPath))
          return;

        System.Diagnostics.Process.Start(manualPath);
      }
      catch (Exception ex)
      {
        // Any exception from opening the configuration or starting the PDF viewer ends up here and
        // is only traced.
        Trace.WriteLine(ex.Message);
        Trace.WriteLine(ex.StackTrace);
        Trace.Flush();
      }
    }
    #endregion TabItem_Information


    #region TabItem_Freischalten
    /// <summary>
    /// Type.GetMethod(string) finds only public methods with exactly this case-sensitive name. If
    /// none exists, nothing happens and the dialog stays open. Invoking with an empty argument
    /// array requires the method to take no parameters.
    /// </summary>
    private void Button_projectBOX_freischalten_Click(object sender, RoutedEventArgs e)
    {
      if (App.Applications.ContainsKey("DalroMex"))
      {
        // The "as" cast yields null for an object that is not an IExternalApplication. The GetType
        // call then throws inside the try, and the exception is traced.
        IExternalApplication externalApp = App.Applications["DalroMex"] as IExternalApplication;
        try
        {
          MethodInfo method = externalApp.GetType().GetMethod("LicenseDialog");
          if (method != null)
          {
            method.Invoke(externalApp, new Object[] { });
            this.Close();
          }
        }
        catch (Exception ex)
        {
          // An exception thrown by the invoked method reaches this handler wrapped in a
          // TargetInvocationException. It is traced, and the dialog stays open because Close was
          // skipped.
          Trace.WriteLine(ex.Message);
          Trace.WriteLine(ex.StackTrace);
          Trace.Flush();
        }
      }
    }

    private void Button_parametertool_freischalten_Click(object sender, RoutedEventArgs e)
    {
      if (App.Applications.ContainsKey("VelvaTro_ParameterTool"))
      {
        IExternalApplication externalApp = App.Applications["VelvaTro_ParameterTool"] as IExternalApplication;
        try
        {
          // This name starts with a lower-case letter, unlike the "DalroMex" call above. Because
          // the lookup is case-sensitive, the target must define "licenseDialog" exactly.
          MethodInfo method = externalApp.GetType().GetMethod("licenseDialog");
          if (method != null)
          {
            method.Invoke(externalApp, new Object[] { });
            this.Close();
          }
        }
        catch (Exception E)
        {
          Trace.WriteLine(E.Message);
          Trace.WriteLine(E.StackTrace);
          Trace.Flush();
        }
      }
    }

    private void Button_openingsTransferImport_freischalten_Click(object sender, RoutedEventArgs e)
    {
      if (App.Applications.ContainsKey("SyroRen"))
      {
        IExternalApplication externalApp = App.Applications["SyroRen"] as IExternalApplication;
        try
        {
          // Same reflective pattern as the parameter-tool button, applied to the "SyroRen" entry.
          MethodInfo method = externalApp.GetType().GetMethod("licenseDialog");
          if (method != null)
          {
            method.Invoke(externalApp, new Object[] { });
            this.Close();
          }
        }
        catch (Exception E)
        {
          Trace.WriteLine(E.Message);
          Trace.WriteLine(E.StackTrace);
          Trace.Flush();
        }
      }
    }
    #endregion TabItem_Freischalten


    #region TabItem_Proxy
    /// <summary>
    /// All three proxy handlers look up a method named "proxyProjectBox" on their respective
    /// application. Each application must therefore expose a public parameterless method with that
    /// exact name.
    /// </summary>
    private void Button_proxyProjectBox_Click(object sender, RoutedEventArgs e)
    {
      if (App.Applications.ContainsKey("DalroMex"))
      {
        IExternalApplication externalApp = App.Applications["DalroMex"] as IExternalApplication;
        try
        {
          MethodInfo method = externalApp.GetType().GetMethod("proxyProjectBox");
          if (method != null)
          {
            method.Invoke(externalApp, new Object[] { });
            this.Close();
          }
        }
        catch (Exception E)
        {
          Trace.WriteLine(E.Message);
          Trace.WriteLine(E.StackTrace);
          Trace.Flush();
        }
      }
    }

    private void Button_proxyParametertool_Click(object sender, RoutedEventArgs e)
    {
      if (App.Applications.ContainsKey("VelvaTro_ParameterTool"))
      {
        IExternalApplication externalApp = App.Applications["VelvaTro_ParameterTool"] as IExternalApplication;
        try
        {
          // The method name here is "proxyProjectBox", the same as for the "DalroMex" entry.
          MethodInfo method = externalApp.GetType().GetMethod("proxyProjectBox");
          if (method != null)
          {
            method.Invoke(externalApp, new Object[] { });
            this.Close();
          }
        }
        catch (Exception E)
        {
          Trace.WriteLine(E.Message);
          Trace.WriteLine(E.StackTrace);
          Trace.Flush();
        }
      }
    }

    private void Button_proxyOpeningsTransfer_Click(object sender, RoutedEventArgs e)
    {
      if (App.Applications.ContainsKey("SyroRen"))
      {
        IExternalApplication externalApp = App.Applications["SyroRen"] as IExternalApplication;
        try
        {
          // The same method name is looked up on the "SyroRen" application.
          MethodInfo method = externalApp.GetType().GetMethod("proxyProjectBox");
          if (method != null)
          {
            method.Invoke(externalApp, new Object[] { });
            this.Close();
          }
        }
        catch (Exception E)
        {
          Trace.WriteLine(E.Message);
          Trace.WriteLine(E.StackTrace);
          Trace.Flush();
        }
      }
    }
    #endregion TabItem_Proxy

    #region TabItem_HelperFunctions
    private void ButtonCheckFamilyTypeParameterGUIDs_Click(object sender, RoutedEventArgs e)
    {
      // Runs the command directly with the dialog's stored command data instead of through Revit's
      // command dispatch. The returned Result and any message it writes are ignored.
      DalroMex.CmdProjectParameterGuids command = new DalroMex.CmdProjectParameterGuids();
      string message = string.Empty;
      ElementSet elements = null;
      command.Execute(CommandData, ref message, elements);
    }

    private void m_button_logFile_Click(object sender, RoutedEventArgs e)
    {
      // Path.Combine returns its second argument unchanged when that argument is rooted, so the
      // ApplicationData folder has no effect. The shell opens the log file with its associated
      // program.
      Process.Start(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), @"c:\Users\Public\Documents\RaldeRio\ApplicationsManager\VelvaTro.log"));
    }

    private void Button_deleteEnergyModel_Click(object sender, RoutedEventArgs e)
    {
      // Requires an open document, because the active UI document supplies the document that every
      // later call uses.
      Document doc = CommandData.Application.ActiveUIDocument.Document;
      List<Element> ee = new List<Element>();
      using (FilteredElementCollector collector = new FilteredElementCollector(doc))
      {
        // Collects the ids of energy analysis detail model instances, excluding element types. n
        // is their count before anything is deleted.
        ICollection<ElementId> collection = collector.OfClass(typeof(Autodesk.Revit.DB.Analysis.EnergyAnalysisDetailModel)).WhereElementIsNotElementType().ToElementIds();
        int n = collection.Count();
        int nDeletedEnergyModels = 0;
        using (Transaction t = new Transaction(doc))
        {
          t.Start("delete EnergyAnalysisDetailModel");
          // Each id is deleted separately so that an ArgumentException for one id is traced and
          // the loop carries on with the rest inside the same transaction.
          foreach (ElementId id in collection)
            try
            {
              Element e1 = doc.GetElement(id);
              ICollection<ElementId> deletedIds = doc.Delete(id);
              // doc.Delete returns every element it removed, dependents included, so the total can
              // exceed n. Example: one model whose deletion also removes two dependents gives n =
              // 1 and nDeletedEnergyModels = 3.
              nDeletedEnergyModels += deletedIds.Count;
            }
            catch (Autodesk.Revit.Exceptions.ArgumentException ex)
            {
              Trace.WriteLine(ex.Message);
              Trace.WriteLine(ex.StackTrace);
              Trace.Flush();
            }

          // Regenerates the document after the deletions and before the transaction is committed.
          doc.Regenerate();

          t.Commit();
        }
        // The message reports both counts, and Util.PluralSuffix chooses each count's suffix.
        Util.InfoMsg(string.Format(EvroTix.Resources.VelvaTro.EnergyAnalysisDeletedMsg, n, Util.PluralSuffix(n), nDeletedEnergyModels, Util.PluralSuffix(nDeletedEnergyModels)));
      }
    }

    private void Button_deleteStandardMaterials_Click(object sender, RoutedEventArgs e)
    {
      Document doc = CommandData.Application.ActiveUIDocument.Document;
      // The collection gathers ids from two separate collectors. A FilteredElementCollector is
      // narrowed in place by OfClass, so each class needs its own collector.
      ICollection<ElementId> ids = new System.Collections.ObjectModel.Collection<ElementId>();
      using (FilteredElementCollector collector = new FilteredElementCollector(doc))
      {
        // The name test is an exact, case-sensitive string comparison, so only elements named
        // precisely "Standard" are selected.
        foreach (Element element in collector.OfClass(typeof(Material)))
          if (element.Name == "Standard")
            ids.Add(element.Id);
      }

      using (FilteredElementCollector collector = new FilteredElementCollector(doc))
      {
        foreach (Element element in collector.OfClass(typeof(AppearanceAssetElement)))
          if (element.Name == "Standard")
            ids.Add(element.Id);
      }

      // The confirmation shows how many ids were found. Cancel leaves the document untouched,
      // while OK deletes the whole set in a single transaction.
      if (System.Windows.Forms.MessageBox.Show(string.Format(EvroTix.Resources.VelvaTro.DeletingMaterials, ids.Count().ToString()),
                                  EvroTix.Resources.VelvaTro.DeleteMaterials,
                                  System.Windows.Forms.MessageBoxButtons.OKCancel)
          == System.Windows.Forms.DialogResult.OK)
        using (Transaction t = new Transaction(doc, "Delete Standard Materials"))
        {
          t.Start();
          doc.Delete(ids);
          t.Commit();
        }
    }
    #endregion TabItem_HelperFunctions

    private void Button_version_Click(object sender, RoutedEventArgs e)
    {

    }

    private void m_button_deleteSharedParameter_Click(object sender, RoutedEventArgs e)
    {
      // The form receives the active document and is shown modally. An exception while creating or
      // showing it is traced, and the dialog stays open.
      Document doc = CommandData.Application.ActiveUIDocument.Document;
      try
      {
        WinFormShareParamDel frm = new WinFormShareParamDel(doc);
        frm.ShowDialog();
      }
      catch (Exception exp)
      {
        Trace.WriteLine(exp.Message);
        Trace.WriteLine(exp.StackTrace);
        Trace.Flush();
      }
    }
  }
}
