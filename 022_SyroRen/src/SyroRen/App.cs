/*
 * Sets up the Revit add-in when Revit starts and reacts to Revit events while it runs. At startup
 * it picks a UI culture from Revit's language, hooks view and document events, configures log4net
 * and builds the ribbon panel. ShowOTReadForm opens a single modeless form, together with a
 * RequestHandler, an ExternalEvent and a selection watcher whose idle handler calls
 * OnSelectionChanged. That handler filters the selected family instances by their type's CAx_KZ
 * parameter and passes their UniqueIds to the form. The document and view handlers keep
 * ProjectFileName pointing at a "_OpTrans.db3" file beside the active project.
 */
namespace SyroRen
{
  using log4net;
  using LanvaRen;
  using Autodesk.Revit.UI.Events;
  using System;
  using Autodesk.Revit.Attributes;
  using Autodesk.Revit.DB;
  using Autodesk.Revit.DB.Events;
  using Autodesk.Revit.UI;
  using System.Reflection;
  using System.IO;
  using System.Globalization;
  using Autodesk.Revit.ApplicationServices;
  using System.Collections.Generic;
  using System.Windows;
  using System.Linq;
  using LanvaRen.Modeling;
  using Autodesk.Revit.DB.Architecture;
  using System.Collections;
  using Data = LanvaRen.Data;
  using System.Threading;
  using Autodesk.Revit.DB.Analysis;
  using Autodesk.Revit.DB.Structure;
  using Autodesk.Revit.UI.Selection;
  using LanvaRen.DataBase;

  partial class App : IExternalApplication
  {

    /// <summary>
    /// Used to log exceptions from the multi-selection branch of OnSelectionChanged; it is
    /// configured from the XML file in OnStartup.
    /// </summary>
    private static readonly ILog logger = LogManager.GetLogger(typeof(App));

    private static readonly string AddInPath = typeof(App).Assembly.Location;
    /// <summary>
    /// The directory of the add-in assembly; OnStartup takes its parent as RaldeRioPath.
    /// </summary>
    private static readonly string ButtonIconsFolder = Path.GetDirectoryName(AddInPath);

    public static string AddinDirectory { get; } = Path.GetDirectoryName(AddInPath);

    /// <summary>
    /// Set at the start of OnStartup and null before that, so other code can reach the running
    /// instance.
    /// </summary>
    public static App ThisApp { get; private set; } = null;

    public static string RaldeRioPath { get; private set; } = String.Empty;

    /// <summary>
    /// Stored at startup because the selection watcher needs it to attach and detach its idle
    /// handler.
    /// </summary>
    public static UIControlledApplication UiControlledApplication { get; private set; } = null;

    public static bool CancelExport { get; set; } = false;

    public static bool CancelImport { get; set; } = false;

    /// <summary>
    /// Null while no form is open; the form's Closed handler resets it so a later ShowOTReadForm
    /// can build a new one.
    /// </summary>
    public OTReadModlessForm MyOTReadForm { get; private set; } = null;

    public SelectionChangedWatcher MySelectionChangedWatcher { get; set; } = null;

    public RequestHandler MyHandler { get; set; } = null;

    public ExternalEvent MyExEvent { get; set; } = null;

    public bool DoHeighlightEvent { get; set; } = true;
    public bool DoSelectEvent { get; set; } = true;
    public static DateTime TimeStamp { get; set; }

    public string FileName { get; set; }
    /// <summary>
    /// Derived from the active project's path: "…\Proj\House.rvt" gives "…\Proj\House_OpTrans.db3".
    /// It is updated on open, save, save-as and when the user switches to a view of another
    /// document.
    /// </summary>
    public string ProjectFileName { get; set; }

    /// <summary>
    /// Gibt Ruckmeldung
    /// </summary>
    public Result OnStartup(UIControlledApplication application)
    {

      ThisApp = this;

      #region Plugin UI Language setzen
      UiControlledApplication = application;

      ControlledApplication capp = application.ControlledApplication;

      LanguageType languageType = application.ControlledApplication.Language;

      // If LanguageCode throws or does not list the language, the UI falls back to German.
      try
      {
        // Example: French gives fr-FR, English_GB gives en-US, and German gives de-DE.
        Data.Language = LanguageCode(languageType) ?? new CultureInfo("de-DE");
      }
      catch (Exception)
      {
        Data.Language = new CultureInfo("de-DE");
      }
      // The rest of the add-in's UI then runs under the chosen culture.
      Thread.CurrentThread.CurrentUICulture = Data.Language;

      application.ViewActivated += OnViewActivated;

      capp.DocumentOpened += OnDocumentOpened;
      capp.DocumentSaved += OnDocumentSaved;
      capp.DocumentSavedAs += OnDocumentSavedAs;
      #endregion

      // RaldeRioPath is the parent of the folder that holds the add-in assembly.
      RaldeRioPath = Directory.GetParent(ButtonIconsFolder).FullName;

      #region log4net start
      // The config file is read from the folder of the executing assembly.
      log4net.Config.XmlConfigurator.Configure(new FileInfo(Path.Combine(
          Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "VelvaTro.log4net.xml")));
      #endregion

      // Revit gets Failed unless the ribbon panel is built without an exception; on failure the
      // exception text is shown in a message box.
      Result result = Result.Failed;
      try
      {
        CreateRibbonPanel(application);
        result = Result.Succeeded;
      }
      catch (Exception e)
      {
        System.Windows.Forms.MessageBox.Show(e.ToString(), "RALDERIO Tools");
      }

      return result;
    }

    public Result OnShutdown(UIControlledApplication a)
    {
      // Closes the modeless form so it does not stay open when Revit shuts down.
      if (this.MyOTReadForm != null && this.MyOTReadForm.IsVisible)
      {
        this.MyOTReadForm.Close();
      }
      return Result.Succeeded;
    }

    /// <summary>
    /// Method to show Opening List (modeless window)
    /// </summary>
    /// <param name="uiapp"></param>
    public void ShowOTReadForm(UIApplication uiapp)
    {
      // Only one window is allowed to open. Not more!
      if (this.MyOTReadForm == null)
      {
        // The watcher and its idle handler are set up before the form exists, so selection changes
        // reach the form as soon as it is shown.
        this.MySelectionChangedWatcher = new SelectionChangedWatcher(App.UiControlledApplication);
        this.addSelectionChangedEvent();

        // A new handler and ExternalEvent are made for each form and given to it, so the form can
        // ask for work that runs in Revit's API context.
        MyHandler = new RequestHandler();
        MyExEvent = ExternalEvent.Create(MyHandler);
        this.MyOTReadForm = new OTReadModlessForm(uiapp, MyExEvent, MyHandler);

        // Clearing the field lets the next ShowOTReadForm call create a fresh form, watcher and
        // external event.
        this.MyOTReadForm.Closed += (object a, EventArgs b) =>
        {
          this.MyOTReadForm = null;
        };
        this.MyOTReadForm.Show();
      }
    }

    /// <summary>
    /// Method to wake the current opening list up.
    /// </summary>
    public void WakeOTReadFormUp()
    {
      // Does nothing when no form is open.
      if (this.MyOTReadForm != null)
      {
        this.MyOTReadForm.WakeUp();
      }
    }
    #region SelectionChangedEvent
    /// <summary>
    /// set IdlingHandler for SelectionChanged
    /// </summary>
    public void addSelectionChangedEvent()
    {
      // Does nothing without a watcher. An existing delegate is kept and only an empty slot gets
      // OnSelectionChanged; the idle handler is then attached.
      if (this.MySelectionChangedWatcher != null)
      {
        if (this.MySelectionChangedWatcher.OnSelectionChangedDelegate == null)
        {
          this.MySelectionChangedWatcher.OnSelectionChangedDelegate = OnSelectionChanged;
        }
        this.MySelectionChangedWatcher.addHandlerToIdleTask(App.UiControlledApplication);
      }
    }
    /// <summary>
    /// remove IdlingHandler for Opening Readonly SelectionChanged
    /// </summary>
    public void removeSelectionChangedEvent()
    {
      if (this.MySelectionChangedWatcher != null)
      {
        // The idle handler is detached before the delegate is cleared.
        this.MySelectionChangedWatcher.removeHandlerFromIdleTask(App.UiControlledApplication);
        if (this.MySelectionChangedWatcher.OnSelectionChangedDelegate != null)
        {
          this.MySelectionChangedWatcher.OnSelectionChangedDelegate = null;
        }
      }
    }

    /// <summary>
    /// is the Method only to setting everthing you need here on SelectionChanged in Revit
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void OnSelectionChanged(object sender, EventArgs e)
    {
      // The sender is expected to be the SelectionChangedWatcher that raised the call; its UIApp
      // and Selection supply the input.
      SelectionChangedWatcher scw = sender as SelectionChangedWatcher;
      UIApplication uiapp = scw.UIApp;
      if (scw.Selection == null) { return; }
      // An empty selection clears the selection shown in a visible form.
      if (scw.Selection.Count == 0)
      {
        if (this.MyOTReadForm != null && this.MyOTReadForm.IsVisible)
        {
          this.MyOTReadForm.ResetSelection();
        }
      } else if (1 == scw.Selection.Count)
      {
        // FOR READ ONLY
        int selectCount = scw.Selection.Count;
        IList<ElementId> selection = scw.Selection;
        Document doc = uiapp.ActiveUIDocument.Document;
        ElementId selectedElementId = scw.Selection[0];
        Element selectedElement = doc.GetElement(selectedElementId);
        // Any element that is not a FamilyInstance ends the call. A type without CAx_KZ passes. A
        // type with CAx_KZ passes only when its value is exactly "AUSSP"; an unset value or any
        // other value such as "XYZ" ends the call.
        if (selectedElement is FamilyInstance famInst)
        {
          FamilySymbol famSym = famInst.Symbol;
          if (famSym.LookupParameter("CAx_KZ") != null)
          {
            Parameter param = famSym.LookupParameter("CAx_KZ");
            if (!param.HasValue || !param.AsString().Equals("AUSSP")) { return; }
          }
        } else { return; }

        if (this.MyOTReadForm != null && this.MyOTReadForm.IsVisible)
        {
          // The form gets a one-element list holding the element's UniqueId.
          this.MyOTReadForm.ChangeSelection(new List<string>() { selectedElement.UniqueId.ToString() });
        }
      } else
      {

        // FOR READ ONLY
        int selectCount = scw.Selection.Count;
        IList<ElementId> selection = scw.Selection;
        Document doc = uiapp.ActiveUIDocument.Document;

        // Uses the same filter, but elements that fail it are skipped instead of ending the call.
        // Errors are logged and not rethrown.
        try
        {
          List<string> ids = new List<string>();
          foreach (var item in selection)
          {
            Element elem = doc.GetElement(item);
            if (elem is FamilyInstance famInst)
            {
              FamilySymbol famSym = famInst.Symbol;
              if (famSym.LookupParameter("CAx_KZ") != null)
              {
                Parameter param = famSym.LookupParameter("CAx_KZ");
                if (!param.HasValue || !param.AsString().Equals("AUSSP")) { continue; }
              }
              ids.Add(elem.UniqueId.ToString());
            }
          }

          // The list may be empty if no element passes, and it is passed to a visible form in that
          // case too.
          if (this.MyOTReadForm != null && this.MyOTReadForm.IsVisible)
          {
            this.MyOTReadForm.ChangeSelection(ids);

          }

        } catch (Exception ex) { logger.Error("[Error] ", ex); }
      }


    }
    #endregion
    /// <summary>
    /// Family documents are ignored; only project documents set ProjectFileName.
    /// </summary>
    private void OnDocumentOpened(object sender, DocumentOpenedEventArgs args)
    {
      Document doc = args.Document;
      if (!doc.IsFamilyDocument)
      {
        string projektName = doc.PathName;
        string fileName = Path.GetFileNameWithoutExtension(projektName);
        fileName += "_OpTrans.db3";
        this.ProjectFileName = Path.Combine(Path.GetDirectoryName(projektName), fileName);
      }
    }

    /// <summary>
    /// Keeps ProjectFileName in step after a save, using the same rule as opening.
    /// </summary>
    private void OnDocumentSaved(object sender, DocumentSavedEventArgs args)
    {
      Document doc = args.Document;
      if (!doc.IsFamilyDocument)
      {
        string projektName = doc.PathName;
        string fileName = Path.GetFileNameWithoutExtension(projektName);
        fileName += "_OpTrans.db3";
        this.ProjectFileName = Path.Combine(Path.GetDirectoryName(projektName), fileName);
      }
    }
    /// <summary>
    /// Save-as can change PathName, so the database path follows the new location and name.
    /// </summary>
    private void OnDocumentSavedAs(object sender, DocumentSavedAsEventArgs args)
    {
      Document doc = args.Document;
      if (!doc.IsFamilyDocument)
      {
        string projektName = doc.PathName;
        string fileName = Path.GetFileNameWithoutExtension(projektName);
        fileName += "_OpTrans.db3";
        this.ProjectFileName = Path.Combine(Path.GetDirectoryName(projektName), fileName);
      }
    }

    private void OnViewActivated(object sender, ViewActivatedEventArgs e)
    {
      // Documents are compared by hash code. The path changes only when the user switches from a
      // view of one document to a view of another, saved, non-family document. The first
      // activation, where oldView is null, and unsaved projects with an empty PathName are
      // skipped.
      View oldView = e.PreviousActiveView;
      View newView = e.CurrentActiveView;
      if (oldView != null && oldView.Document.GetHashCode() != newView.Document.GetHashCode()
          && !newView.Document.IsFamilyDocument && !String.IsNullOrEmpty(newView.Document.PathName))
      {
        string projektName = e.CurrentActiveView.Document.PathName;
        string fileName = Path.GetFileNameWithoutExtension(projektName);
        fileName += "_OpTrans.db3";
        this.ProjectFileName = Path.Combine(Path.GetDirectoryName(projektName), fileName);
      }
    }

    /// <summary>
    /// return culture for the Revit language type
    /// </summary>
    /// <param name="lt"></param>
    private static CultureInfo LanguageCode(LanguageType lt)
    {
      // Stays null for languages not listed, and OnStartup then falls back to de-DE. Thirteen
      // languages map to en-US.
      CultureInfo cultureInfo = null;
      switch (lt)
      {
        case LanguageType.German:
          // The German case also sets the thread's UI culture here; OnStartup sets it again
          // afterwards.
          cultureInfo = Thread.CurrentThread.CurrentUICulture = new CultureInfo("de-DE");
          break;
        case LanguageType.English_USA:
        case LanguageType.English_GB:
        case LanguageType.Chinese_Simplified:
        case LanguageType.Dutch:
        case LanguageType.Spanish:
        case LanguageType.Russian:
        case LanguageType.Czech:
        case LanguageType.Polish:
        case LanguageType.Hungarian:
        case LanguageType.Brazilian_Portuguese:
        case LanguageType.Chinese_Traditional:
        case LanguageType.Japanese:
        case LanguageType.Korean:

          cultureInfo = new CultureInfo("en-US");
          break;
        case LanguageType.French:
          cultureInfo = new CultureInfo("fr-FR");
          break;
        case LanguageType.Italian:
          cultureInfo = new CultureInfo("it-IT");
          break;
      }

      return cultureInfo;
    }

  }//class
}//namespace
