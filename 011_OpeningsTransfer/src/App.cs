/*
 * Acts as the Revit external application for the openings transfer add-in. At startup it picks the
 * UI culture, merges the parameter-name tables into DbParamNamesDict and its inverse, hooks
 * document and view events, and builds a ribbon split button for the write, read and adjust
 * commands. Commands reach the modeless windows through the single instance held in ThisApp.
 * Opening any window creates a new selection watcher, request handler and ExternalEvent, which all
 * windows share through App's properties. Revit selection changes reach OnSelectionChanged, which
 * filters family instances by their type's CAx_KZ value and passes their UniqueIds to the visible
 * read and write windows. OnShutdown closes the windows that are still open.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Reflection;
using System.IO;
using System.Windows.Media.Imaging;
using System.Threading;
using System.Globalization;
using System.Diagnostics;

using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI.Events;
using DalroMex;

namespace OpeningsTransfer
{
    //
    // Provides implementation of App for Add-in application.
    //
    public class App : IExternalApplication
    {
        //member variables
        public static App ThisApp { get; private set; } = null;
        /// <summary>
        /// Each window property casts its object field, so an unset field reads as null. The Closed
        /// handlers in the Show methods set the field back to null, which lets the same window be
        /// opened again.
        /// </summary>
        public OTWriteModlessForm MyOTWriteForm { get { return (OTWriteModlessForm)myOTWriteForm; } private set { myOTWriteForm = value; } }
        public OTReadModlessForm MyOTReadForm { get { return (OTReadModlessForm)myOTReadForm; } private set { myOTReadForm = value; } }
        public AdjustOpeningParameters MyOTXchangeForm { get { return (AdjustOpeningParameters)myOTXchangeForm; } private set { myOTXchangeForm = value; } }
        // The windows are kept as object so that App loads where WPF is missing (Mono).
        private object myOTWriteForm, myOTReadForm, myOTXchangeForm;
        /// <summary>
        /// Full path of this add-in's assembly. It is also passed to every PushButtonData as the
        /// assembly that holds the command classes.
        /// </summary>
        private static readonly string AddInPath = typeof(App).Assembly.Location;
        private static readonly string ButtonIconsFolder =
          Path.GetDirectoryName(AddInPath);
        public static string AddinDirectory { get; } =
          Path.GetDirectoryName(AddInPath);
        /// <summary>
        /// Set in OnStartup to the parent of the assembly's folder. For an assembly at
        /// C:\A\B\OpeningsTransfer.dll it becomes C:\A. It stays empty if the startup code fails
        /// before that step.
        /// </summary>
        public static string RaldeRioPath { get; private set; } =
          string.Empty;

        public static UIControlledApplication UiControlledApplication
            { get; private set; } = null;

        /// <summary>
        /// Shared by all three windows. Each Show method replaces this watcher, MyHandler and
        /// MyExEvent with new instances, so they refer to the window opened most recently.
        /// </summary>
        public SelectionChangedWatcher MySelectionChangedWatcher{ get; set; }
        public RequestHandler MyHandler { get; set; }
        public ExternalEvent MyExEvent { get; set; }
        public static bool CancelExport { get; set; } = false;
        public static bool CancelImport { get; set; } = false;
        public static DateTime TimeStamp { get; set; }

        public string FileName { get; set; }
        /// <summary>
        /// Path of the project database file. The document and view handlers rebuild it from the
        /// model's folder, the model's name and _OpTrans.db3; for example, C:\P\House.rvt gives
        /// C:\P\House_OpTrans.db3.
        /// </summary>
        public string ProjectFileName { get; set; }
        public bool DoHeighlightEvent { get; set; } = true;
        public bool DoSelectEvent { get; set; } = true;
        /// <summary>
        /// OnStartup copies this geometry table and the two non-geometry tables into
        /// DbParamNamesDict. A key repeated across the tables is overwritten by the table copied
        /// later, and every value must be unique because ReverseNamesDict is built with Add.
        /// </summary>
        public static readonly Dictionary<string, string> 
            DbParamNamesGeoDict = new Dictionary<string, string>
        {
            { "CAx_KZ", 
              "CAx_KZ" },
            { "FromUser", 
              "FromUser" },
            { "CategoryName", 
              "CategoryName" },
            { "FamilyName",
              "FamilyName" },
            { "FamilySymbolName",
              "FamilySymbolName" },
            { "LocationPoint",
              "LocationPoint" },
            { "Rotation",
              "Rotation" },
            { "FacingOrientation",
              "FacingOrientation" },
            { "HandOrientation",
              "HandOrientation" },
            { "OKB_zu_Achse", 
              "Par_OKB_zu_Achse" },
            { "OKB_zu_UK", 
              "Par_OKB_zu_UK" },
            { "Tiefe", 
              "Par_Tiefe" },
            { "Trassenbreite", 
              "Par_Trassenbreite" },
            { "Trassenhöhe", 
              "Par_Trassenhöhe" },
            { "X_Überstand", 
              "Par_X_Überstand" },
            { "Y_Überstand", 
              "Par_Y_Überstand" },
            { "Z_Überstand", 
              "Par_Z_Überstand" },
            { "WS Höhe", 
              "Par_WsHoehe" },
            { "WS Höhewert", 
              "Par_WsHoehewert" },
            { "WS Tiefe", 
              "Par_WsTiefe" },
            { "WS Breite", 
              "Par_WsBreite" },
            { "Versatz von Host", 
              "Par_Versatz" },
            { "Offset", 
              "Par_Offset" },
            { "Z_Niveauversatz", 
              "Par_Z_Niveauversatz" },
            { "Tiefe_Obj", 
              "Par_Tiefe_Obj" },
            { "Breite_Obj", 
              "Par_Breite_Obj" },
            { "Deckenhöhe", 
              "Par_Deckenhöhe" },
            { "Winkel X", 
              "Par_Winkel_X" }
        };

        /// <summary>
        /// Copied first into DbParamNamesNonGeoDict, so where a key also appears in
        /// DbParamNamesNonGeoArchDict, the architecture value wins.
        /// </summary>
        public static readonly Dictionary<string, string> 
            DbParamNamesNonGeoMepDict = new Dictionary<string, string>
        {
            { "CAx_Basis_Bauteil_Tragend",
              "Par_Basis_Bauteil_Tragend" },
            { "CAx_Gewerk",
              "Par_Gewerk" },
            { "CAx Nutzung",
              "Par_Nutzung" },
            { "CAx BSK Architektur",
              "Par_BSK_Architektur" },
            { "CAx BSK-Klasse",
              "Par_BSK_Klasse" },
            { "CAx_Gebäudetechnik_Kommentar",
              "Par_Gebäudetechnik_Kommentar" },
            { "CAx_Gebäudetechnik_WWW_Verweis",
              "Par_Gebäudetechnik_WWW_Verweis" }
        };

        public static readonly Dictionary<string, string>
            DbParamNamesNonGeoArchDict = new Dictionary<string, string>
        {
            { "CAx_Architekt_Kommentar",
              "Par_Architekt_Kommentar" },
            { "CAx_Architekt_WWW_Verweis",
              "Par_Architekt_WWW_Verweis" },
            { "CAx_Tragwerk_Kommentar",
              "Par_Tragwerk_Kommentar" },
            { "CAx_Tragwerk_WWW_Verweis",
              "Par_Tragwerk_WWW_Verweis" }
        };
        /// <summary>
        /// Null until OnStartup builds it from the MEP and architecture tables.
        /// </summary>
        public static Dictionary<string, string>
            DbParamNamesNonGeoDict { get; set; }

        public static Dictionary<string, string> DbParamNamesDict
            { get; private set; }

        /// <summary>
        /// Inverse of DbParamNamesDict mapping values to keys; for example, "Par_WsHoehe" maps back
        /// to "WS Höhe". Because it is filled with Add outside any try, two keys sharing a value
        /// make OnStartup throw.
        /// </summary>
        public static Dictionary<string, string> ReverseNamesDict
            { get; private set; } = new Dictionary<string, string>();
        public static Dictionary<string, DataItem>
            OpeningsList { get; set; }

        public static LanguageType LgType { get; private set; }

        public static TransferIndex FieldIdx { get; set; } = 
            TransferIndex.Undefined;

        //
        // Implement this method of the IExternalApplication interface to load
        // and initialize the Add-In.
        //
        public Result OnStartup(UIControlledApplication application)
        {
            // Set first, because commands such as ExportOpeningsToDatabase reach the windows and
            // their data through App.ThisApp.
            ThisApp = this;
            UiControlledApplication = application;

            //get current UI language code:
            LgType = application.ControlledApplication.Language;
            try
            {
                // LanguageCode returns null for languages it does not list; German is used then.
                Data.Language = LanguageCode(LgType) ?? new CultureInfo("de-DE");
            }
            catch (Exception)
            {
                // If creating the culture throws, German is used for both Data.Language and the
                // thread's UI culture.
                Data.Language = Thread.CurrentThread.CurrentUICulture =
                    new CultureInfo("de-DE");
            }
            // LanguageCode assigns the thread culture itself only for German, so this line applies
            // the chosen culture in all the other cases.
            Thread.CurrentThread.CurrentUICulture = Data.Language;

            ControlledApplication a = application.ControlledApplication;
            LanguageType lt = application.ControlledApplication.Language;

            //Fill DB parameter names dictionary
            DbParamNamesNonGeoDict = new Dictionary<string, string>(
                DbParamNamesNonGeoMepDict);
            foreach (KeyValuePair<string, string> item in 
                DbParamNamesNonGeoArchDict)
            {
                // Uses indexer assignment rather than Add, so a key present in both non-geometry
                // tables keeps the architecture value instead of throwing.
                DbParamNamesNonGeoDict[item.Key] = item.Value;
            }

            //Merge Dictionaries
            DbParamNamesDict = new Dictionary<string, string>(
                DbParamNamesGeoDict);
            foreach (KeyValuePair<string, string> item in 
                DbParamNamesNonGeoDict)
            {
                // A key present in both the geometry table and the non-geometry table ends up with
                // the non-geometry value.
                DbParamNamesDict[item.Key] = item.Value;
            }
            // Now produce a dictionary reversed on DataDictionary
            foreach (KeyValuePair<string, string> item in DbParamNamesDict)
            {
                ReverseNamesDict.Add(item.Value, item.Key);
            }

            //get current UI language code:
            try
            {
                // The culture is resolved a second time from the same language value, with the
                // same German fallback, and then applied to the thread inside the next try.
                Data.Language = LanguageCode(lt) ?? new CultureInfo("de-DE");
            }
            catch (Exception)
            {
                Data.Language = new CultureInfo("de-DE");
            }
            try
            {
                Thread.CurrentThread.CurrentUICulture = Data.Language;

                // The handlers keep ProjectFileName in step with the active model. They are
                // registered inside this try, so a failure here is only traced and the ribbon is
                // still created.
                application.ViewActivated += new EventHandler<
                    ViewActivatedEventArgs>(OnViewActivated);
                // Registriert ein Ereignis, das ausgelöst wird, wenn der 
                // Benutzer ein Projekt öffnet
                a.DocumentOpened += 
                    new EventHandler<DocumentOpenedEventArgs>(
                    OnDocumentOpened);
                // Registriert ein Ereignis, das ausgelöst wird, wenn der 
                // Benutzer ein Projekt gespeichert hat
                a.DocumentSaved += 
                    new EventHandler<DocumentSavedEventArgs>(
                    OnDocumentSaved);
                // Registriert ein Ereignis, das ausgelöst wird, wenn der 
                // Benutzer ein Projekt unter einen anderen Namen gespeichert hat
                a.DocumentSavedAs += 
                    new EventHandler<DocumentSavedAsEventArgs>(
                    OnDocumentSavedAs);

                RaldeRioPath = Directory.GetParent(ButtonIconsFolder).FullName;
            }
            catch (Exception ex)
            {
                // Failures before the ribbon step are only logged through Trace and do not change
                // the result returned by OnStartup.
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }

            // Startup reports Failed only when CreateRibbonPanel throws, and the message box then
            // shows the full exception text.
            Result result = Result.Failed;
            try
            {
                CreateRibbonPanel(application);
                result = Result.Succeeded;
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.ToString(),
                    "RALDERIO Tools");
            }
            return result;
        }

        /// <summary>
        /// The read and write windows are closed only if they exist and are visible. The adjust
        /// window is closed whenever its field is set.
        /// </summary>
        public Result OnShutdown(UIControlledApplication a)
        {
            //Close OpeningsTransfer read form if it is open and visible
            if (MyOTReadForm != null && MyOTReadForm.IsVisible)
            {
                MyOTReadForm.Close();
            }
            // Close OpeningsTransfer write form if it is open and visible
            if (MyOTWriteForm != null && MyOTWriteForm.IsVisible)
            {
                MyOTWriteForm.Close();
            }
            // Close adjust-parameters form if it is open
            if (MyOTXchangeForm != null)
            {
                MyOTXchangeForm.Close();
            }
            return Result.Succeeded;
        }

        public void ShowOTReadForm(UIApplication uiapp)
        {
            // Allows only one read window at a time. A second call while the window is open does
            // nothing, not even bring the window to the front.
            if (MyOTReadForm == null)
            {
                // Instantiate a SelectionChangedEventWatcher class 
                // for ALL case 
                MySelectionChangedWatcher = 
                  new SelectionChangedWatcher(UiControlledApplication);
                // The watcher must exist before this call, because AddSelectionChangedEvent does
                // nothing while MySelectionChangedWatcher is null.
                AddSelectionChangedEvent();

                MyHandler = new RequestHandler();
                // The ExternalEvent lets the modeless window hand requests to MyHandler, which
                // Revit then runs in a valid API context.
                MyExEvent = ExternalEvent.Create(MyHandler);
                MyOTReadForm = new OTReadModlessForm(
                  uiapp, MyExEvent, MyHandler);
                // Clearing the field when the window closes lets the next call build a fresh
                // window, watcher, handler and event.
                MyOTReadForm.Closed += (a, c) => MyOTReadForm = null;
                MyOTReadForm.Show();
            }
        }

        public void ShowOTXchangeForm(UIApplication uiapp)
        {
            // Follows the same sequence as ShowOTReadForm, but for the adjust-parameters window.
            if (MyOTXchangeForm == null)
            {
                // Instantiate a SelectionChangedEventWatcher class 
                // for ALL case 
                MySelectionChangedWatcher = 
                    new SelectionChangedWatcher(UiControlledApplication);
                AddSelectionChangedEvent();

                MyHandler = new RequestHandler();
                MyExEvent = ExternalEvent.Create(MyHandler);
                MyOTXchangeForm = new AdjustOpeningParameters(
                    uiapp, MyExEvent, MyHandler);
                MyOTXchangeForm.Closed += (a, c) => MyOTXchangeForm = null;
                MyOTXchangeForm.Show();
            }
        }

        public void ShowOTWriteForm(
            UIApplication uiapp, List<DataItem> openingsList,
            Dictionary<string, double> projectLevels)
        {
            // openingsList and projectLevels go straight to the new window. While a write window
            // is already open, they are ignored.
            if (MyOTWriteForm == null)
            {
                // Instantiate a SelectionChangedEventWatcher class for 
                // ALL case 
                MySelectionChangedWatcher = 
                    new SelectionChangedWatcher(UiControlledApplication);
                AddSelectionChangedEvent();

                MyHandler = new RequestHandler();
                MyExEvent = 
                    ExternalEvent.Create(MyHandler);

                //To avoid Host Window not defined exception 
                Window w = new Window();
                w.Left = 0;
                w.Top = 0;
                w.Width = 0;
                w.Height = 0;
                w.WindowStyle = WindowStyle.None;
                w.ResizeMode = ResizeMode.NoResize;
                w.WindowStartupLocation = WindowStartupLocation.CenterScreen;
                w.Show();
                w.Close();

                MyOTWriteForm = new OTWriteModlessForm(
                    uiapp, MyExEvent, MyHandler, openingsList, projectLevels);
                MyOTWriteForm.Closed += (a, c) =>
                {
                    MyOTWriteForm = null;
                };

                MyOTWriteForm.Show();
            }
        }

        /// <summary>
        /// Both wake methods do nothing while their window is closed.
        /// </summary>
        public void WakeOTReadFormUp()
        {
            if (MyOTReadForm != null)
            {
                MyOTReadForm.WakeUp();
            }
        }

        public void WakeOTWriteFormUp()
        {
            if (MyOTWriteForm != null)
            {
                OTWriteModlessForm.WakeUp();
            }
        }

        private void CreateRibbonPanel(UIControlledApplication application)
        {
            try
            {
                AssemblyName thisAssemblyName =
                    System.Reflection.Assembly.GetExecutingAssembly().GetName();
                string assemblyName = thisAssemblyName.FullName;

                // Creates one panel on the tab named by the RibbonTabName setting, holding a
                // single split button with three entries.
                RibbonPanel rb = application.CreateRibbonPanel(
                    "RALDERIO",
                    Properties.Settings.Default.RibbonTabName);
                SplitButton _mPlaceHolder =
                    rb.AddItem(new SplitButtonData("SplitGroup1",
                        "Split Group 1"))
                    as SplitButton;

                // write parameters
                PushButtonData buttonData = new PushButtonData(
                    "OpeningsTransferWrite",
                    OpeningsTransfer.Resources.VelvaTro.OT_write,
                    AddInPath,
                    "OpeningsTransfer.ExportOpeningsToDatabase");
                // The last argument of each PushButtonData is the full name of the
                // IExternalCommand class that Revit loads from AddInPath when the button is
                // pressed.
                PushButton pb1 = _mPlaceHolder.AddPushButton(buttonData);
                SetLargeImage(pb1, assemblyName, "OpeningsTransfer.png");

                // read parameters here
                buttonData = new PushButtonData(
                    "OpeningsTransferRead",
                    OpeningsTransfer.Resources.VelvaTro.OT_read,
                    AddInPath, "OpeningsTransfer.ImportOpeningsFromDatabase");
                PushButton pb2 = _mPlaceHolder.AddPushButton(buttonData);
                SetLargeImage(pb2, assemblyName, "OpeningsTransferImport.png");

                // xchange parameters here
                buttonData = new PushButtonData(
                    "OpeningsTransferXchange",
                    OpeningsTransfer.Resources.VelvaTro.OT_xchange,
                    AddInPath, "OpeningsTransfer.AdjustOpeningsParameters");
                PushButton pb3 = _mPlaceHolder.AddPushButton(buttonData);
                SetLargeImage(pb3, assemblyName, "OpeningsTransferXchange.png");

                // Setting pb2 and then pb1 leaves the write button as the split button's visible
                // entry.
                _mPlaceHolder.CurrentButton = pb2;
                _mPlaceHolder.CurrentButton = pb1;

                EvroTix.App.registerPanel();
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                // Rethrown after logging, so OnStartup shows the error and returns Failed.
                throw;
            }
        }

        /// <summary>
        /// A failed image load costs only the picture; the button is still added and still works.
        /// </summary>
        private static void SetLargeImage(PushButton pb, string assemblyName, string fileName)
        {
            try
            {
                LoadLargeImage(pb, assemblyName, fileName);
            }
            catch (Exception ex)
            {
                // WPF images are unavailable where WPF is missing; the button stays without image.
                Trace.WriteLine($"[{DateTime.Now}]:{fileName} {ex.Message}");
            }
        }

        /// <summary>
        /// NoInlining keeps the BitmapImage code in its own method. A missing WPF assembly then
        /// fails when this method is compiled on first call, inside SetLargeImage's try, rather
        /// than when SetLargeImage itself is compiled.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static void LoadLargeImage(PushButton pb, string assemblyName, string fileName)
        {
            pb.LargeImage = new BitmapImage(new Uri("pack://application:,,,/" +
                assemblyName + ";component/Resources/" + fileName));
        }

        #region Hightlight/rubberband e Selection Changed

        //adicionar e retirar o método dos eventos
        public void AddSelectionChangedEvent()
        {
            // Hooks the watcher to Revit's idle task. The delegate is set only when empty, so a
            // handler already assigned is kept.
            if (MySelectionChangedWatcher != null)
            {
                if (MySelectionChangedWatcher.OnSelectionChangedDelegate == null)
                {
                    MySelectionChangedWatcher.OnSelectionChangedDelegate =
                        OnSelectionChanged;
                }

                MySelectionChangedWatcher.addHandlerToIdleTask(
                    UiControlledApplication);
            }
        }

        /// <summary>
        /// Unhooks the idle task first and then clears the delegate, so a later
        /// AddSelectionChangedEvent sets OnSelectionChanged again.
        /// </summary>
        public void RemoveSelectionChangedEvent()
        {
            if (MySelectionChangedWatcher != null)
            {
                MySelectionChangedWatcher.removeHandlerFromIdleTask(
                    UiControlledApplication);
                if (MySelectionChangedWatcher.OnSelectionChangedDelegate != null)
                {
                    MySelectionChangedWatcher.OnSelectionChangedDelegate = null;
                }
            }
        }

        //notifica da alteração/seleção no revit para o windows
        private void OnSelectionChanged(object sender, EventArgs e)
        {
            // The sender must be the SelectionChangedWatcher, because the UIApplication and the
            // current selection are read from it.
            SelectionChangedWatcher selectionChangedEventWatcher =
                sender as SelectionChangedWatcher;
            UIApplication uiapp = selectionChangedEventWatcher.UIApp;

            // A null selection ends the call without touching the windows, unlike an empty
            // selection.
            if ((selectionChangedEventWatcher.Selection) == null)
            {
                return;
            }

            // An empty selection clears the selection in each visible read and write window.
            if ((0 == (selectionChangedEventWatcher.Selection.Count)))
            {
                if (MyOTReadForm != null && MyOTReadForm.IsVisible)
                {
                    MyOTReadForm.ResetSelection();
                }
                if (MyOTWriteForm != null && MyOTWriteForm.IsVisible)
                {
                    MyOTWriteForm.ResetSelection();
                }
            }
            else if ((1 == (
                selectionChangedEventWatcher.Selection.Count)))
            {
                int t = selectionChangedEventWatcher.Selection.Count;
                ICollection<ElementId> selection = 
                    selectionChangedEventWatcher.Selection;
                // Elements are looked up in the document active when the change is handled.
                Document doc = uiapp.ActiveUIDocument.Document;
                ElementId id = selectionChangedEventWatcher.Selection[0];
                var el = doc.GetElement(id);

                //filtra
                var openings = el as FamilyInstance;
                // Only family instances pass. If the instance's type has a CAx_KZ parameter, its
                // value must be AUSSP; a family instance whose type lacks that parameter still
                // passes.
                if (openings != null)
                {
                    var openingsFamSym = openings.Symbol as FamilySymbol;
                    if (openingsFamSym.LookupParameter(
                        "CAx_KZ") != null)
                    {
                        var pKz = openingsFamSym.LookupParameter(
                            "CAx_KZ");
                        if (!pKz.HasValue || !pKz.AsString().Equals("AUSSP"))
                        { return; }
                    }
                }
                else
                {
                    return;
                }

                // The same single UniqueId is sent to each visible window.
                if (MyOTReadForm != null && MyOTReadForm.IsVisible)
                {
                    var block = new List<string>();
                    block.Add(el.UniqueId.ToString());
                    MyOTReadForm.ChangeSelection(block);
                }
                if (MyOTWriteForm != null && MyOTWriteForm.IsVisible)
                {
                    var block = new List<string>();
                    block.Add(el.UniqueId.ToString());
                    MyOTWriteForm.ChangeSelection(block);
                }
            }
            else
            {
                // For several elements, the same filter runs per element but skips failing ones
                // instead of returning. The windows receive the UniqueIds of the elements that
                // pass, which may be an empty list.
                int t = selectionChangedEventWatcher.Selection.Count;
                ICollection<ElementId> selection = 
                    selectionChangedEventWatcher.Selection;
                Document doc = uiapp.ActiveUIDocument.Document;
                try
                {

                    List<string> block = new List<string>();
                    foreach (ElementId id in selection)
                    {
                        var el = doc.GetElement(id);

                        //filtra
                        var openings = el as FamilyInstance;
                        if (openings != null)
                        {
                            var openingsFamSym = openings.Symbol as FamilySymbol;
                            if (openingsFamSym.LookupParameter(
                                "CAx_KZ") != null)
                            {
                                var pKz = openingsFamSym.LookupParameter(
                                    "CAx_KZ");
                                if (!pKz.HasValue || 
                                    !pKz.AsString().Equals("AUSSP")) continue;
                            }

                                block.Add(el.UniqueId.ToString());
                        }
                    }
                    if (MyOTReadForm != null && MyOTReadForm.IsVisible)
                    {
                        MyOTReadForm.ChangeSelection(block);
                    }
                    if (MyOTWriteForm != null && MyOTWriteForm.IsVisible)
                    {
                        MyOTWriteForm.ChangeSelection(block);
                    }
                }
                catch (Exception a)
                {
                    // An exception while reading elements or updating the windows is traced and
                    // ends this update.
                    Trace.WriteLine($"[{DateTime.Now}]:{a.Message}");
                    Trace.Indent();
                    Trace.WriteLine(a.StackTrace);
                    Trace.Unindent();
                    Trace.Flush();
                }
            }
        }

        #endregion

        /// <summary>
        /// Family documents are skipped, so ProjectFileName keeps the path derived from the last
        /// project.
        /// </summary>
        private void OnDocumentOpened(object sender, DocumentOpenedEventArgs args)
        {
            Document doc = args.Document;

            if (!doc.IsFamilyDocument)
            {
                string modelPath = doc.PathName;     //Abolute path of model file
                string sShared = Path.GetFileNameWithoutExtension(modelPath);
                sShared += "_OpTrans.db3";
                ProjectFileName = Path.Combine(
                    Path.GetDirectoryName(modelPath), sShared);
            }
        }

        private void OnDocumentSaved(object sender, DocumentSavedEventArgs args)
        {
            Document doc = args.Document;

            if (!doc.IsFamilyDocument)
            {
                string modelPath = doc.PathName;     //Abolute path of model file
                string sShared = Path.GetFileNameWithoutExtension(modelPath);
                sShared += "_OpTrans.db3";
                ProjectFileName = Path.Combine(
                    Path.GetDirectoryName(modelPath), sShared);
            }
        }

        /// <summary>
        /// Save As moves ProjectFileName to the database name that matches the model's new file
        /// name.
        /// </summary>
        private void OnDocumentSavedAs(object sender, DocumentSavedAsEventArgs args)
        {
            Document doc = args.Document;

            if (!doc.IsFamilyDocument)
            {
                string modelPath = doc.PathName;     //Abolute path of model file
                string sShared = Path.GetFileNameWithoutExtension(modelPath);
                sShared += "_OpTrans.db3";
                ProjectFileName = Path.Combine(
                    Path.GetDirectoryName(modelPath), sShared);
            }
        }

        private void OnViewActivated(object sender, ViewActivatedEventArgs e)
        {
            View vOld = e.PreviousActiveView;
            View vNew = e.CurrentActiveView;

            // Only a switch between two different documents updates the path. The first view
            // activated, which has no previous view, and switches within one document leave it
            // unchanged.
            if (vOld != null && vOld.Document.GetHashCode() != 
                vNew.Document.GetHashCode())
            {
                string modelPath = vNew.Document.PathName;   //Abolute path of model file
                // An unsaved document has no path and a family document has no database, so
                // ProjectFileName keeps the value from the previous document.
                if (string.IsNullOrEmpty(modelPath) || vNew.Document.IsFamilyDocument) return;
                string sShared = Path.GetFileNameWithoutExtension(modelPath);
                sShared += "_OpTrans.db3";
                ProjectFileName = Path.Combine(
                    Path.GetDirectoryName(modelPath), sShared);
            }
        }

        /// <summary>
        /// Maps the Revit UI language to a culture: German to de-DE (and it also sets the thread's
        /// UI culture), the listed languages to en-US, and French and Italian to their own
        /// cultures. Any other language returns null.
        /// </summary>
        private static CultureInfo LanguageCode(LanguageType lt)
        {
            CultureInfo uiLng = null;
            switch (lt)
            {
                case LanguageType.German:
                    {
                        uiLng = Thread.CurrentThread.CurrentUICulture = 
                            new CultureInfo("de-DE");
                        break;
                    }
                case LanguageType.Chinese_Simplified:
                case LanguageType.Chinese_Traditional:
                case LanguageType.English_USA:
                case LanguageType.Czech:
                case LanguageType.Polish:
                case LanguageType.Japanese:
                case LanguageType.Hungarian:
                case LanguageType.Russian:
                case LanguageType.Korean:
                case LanguageType.Dutch:
                case LanguageType.Spanish:
                case LanguageType.Brazilian_Portuguese:
                    {
                        uiLng = new CultureInfo("en-US");
                        break;
                    }
                case LanguageType.French:
                    {
                        uiLng = new CultureInfo("fr-FR");
                        break;
                    }

                case LanguageType.Italian:
                    {
                        uiLng = new CultureInfo("it-IT");
                        break;
                    }
            }
            return uiLng;
        }
    }
}
