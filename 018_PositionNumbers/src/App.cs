/*
 * Runs the position-number add-in inside Revit. OnStartup picks a UI culture, reads a
 * comma-separated family list from the assembly's own .config file, hooks document and view
 * events, prepares a selection watcher, configures log4net and adds a ribbon button. The selection
 * watcher is hooked only while the dialog is open, through ShowForm and CloseForm, and
 * OnSelectionChanged fills the shared static lists that the dialog reads. A tooltip window follows
 * the cursor through the Idling event: IdlingHandler maps the cursor into model space, casts a ray
 * against duct elements and shows that element's plant, abbreviation and position. OnStartup must
 * run first, because the watcher, the controlled application and MyApp are only set there.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using log4net;
using PositionNumbers.Resources;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Media.Imaging;

namespace PositionNumbers
{
    [Regeneration(RegenerationOption.Manual)]
    [Transaction(TransactionMode.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]

    class App : IExternalApplication
    {
        private static readonly ILog logger = LogManager.GetLogger(typeof(App));

        /// <summary>
        /// Full path of this assembly; it is also passed to PushButtonData so Revit can load the
        /// command class from the same file.
        /// </summary>
        private static string m_addInPath = typeof(App).Assembly.Location;

        public static string AddinDirectory { get; } = Path.GetDirectoryName(m_addInPath);

        /// <summary>
        /// Set in OnStartup to the parent of AddinDirectory; for an assembly at a\b\c.dll it
        /// becomes a.
        /// </summary>
        public static string RaldeRioPath { get; private set; }

        // Kept as object: a field of a WPF type stops the class loading where WPF is absent (Mono).
        private static object myForm;

        /// <summary>
        /// The setter only ever receives a PosNumbers, so the cast holds; reading it before
        /// ShowForm has run returns null.
        /// </summary>
        public static PositionNumbers.PosNumbers MyForm { get { return (PositionNumbers.PosNumbers)myForm; } private set { myForm = value; } }

        /// <summary>
        /// Set in OnStartup; the selection watcher hooks and RegisterUpdater both depend on it, so
        /// they need OnStartup to have run first.
        /// </summary>
        public static UIControlledApplication MyUiControlledApplication { get; private set; }

        /// <summary>
        /// Set to the running instance in OnStartup so static code can reach instance members such
        /// as IdlingHandler.
        /// </summary>
        public static App MyApp { get; private set; }

        public RequestHandler Handler
        {
            get;
        }

        public ExternalEvent ExEvent
        {
            get;
        }

        /// <summary>
        /// Null means no updater is registered; RegisterUpdater and UnregisterUpdater use this as
        /// their only guard against registering twice.
        /// </summary>
        public ElementUpdater_PosNumbers Updater_PosNumbers { get; private set; }

        /// <summary>
        /// Last cursor position seen by IdlingHandler. It starts as Empty, so the first idle call
        /// does a hit test unless the cursor sits exactly at 0,0.
        /// </summary>
        internal static System.Drawing.Point p = System.Drawing.Point.Empty;

        /// <summary>
        /// The single tooltip window. Null or disposed means none is shown, and IdlingHandler
        /// unhooks itself on its next call in that case.
        /// </summary>
        internal static JtTooltipForm TooltipForm = null;

        /// <summary>
        /// Last ray-cast hit. It is kept between idle calls, so while the cursor stays still the
        /// same element's text is shown again without a new cast.
        /// </summary>
        internal ReferenceWithContext rc = null;


        /// <summary>
        /// The five duct categories. They feed the ray-cast filter and the updater triggers through
        /// ElmntFilter.
        /// </summary>
        internal static List<BuiltInCategory> bics = new List<BuiltInCategory>() { BuiltInCategory.OST_DuctSystem, BuiltInCategory.OST_DuctCurves,
                                                                                   BuiltInCategory.OST_DuctFitting, BuiltInCategory.OST_DuctTerminal,
                                                                                   BuiltInCategory.OST_DuctAccessory };

        public static ElementFilter ElmntFilter { get; } = new ElementMulticategoryFilter(bics);

        /// <summary>
        /// Rows for selected elements that have a non-empty position number; rebuilt on each
        /// selection change.
        /// </summary>
        public static List<SelectedElement> SelectedPosElements { get; set; } = new List<SelectedElement>();

        /// <summary>
        /// Rows for selected elements that carry the plant parameter at all, with an empty name
        /// when it is unset.
        /// </summary>
        public static List<SelectedElement> SelectedPlantElements { get; set; } = new List<SelectedElement>();

        /// <summary>
        /// Distinct non-empty plant names in the current selection; the set drops duplicates.
        /// </summary>
        public static HashSet<string> PlantNames { get; set; } = new HashSet<string>();

        /// <summary>
        /// Ids of selected elements whose plant parameter exists but is empty.
        /// </summary>
        public static HashSet<ElementId> NoPlantElIds { get; set; } = new HashSet<ElementId>();

        public static string LogConfigFilePath { get; private set; }

        /// <summary>
        /// Stays InvalidElementId until a project is opened in which the plant parameter binding is
        /// found.
        /// </summary>
        public static ElementId PlantParamNameId { get; private set; } = ElementId.InvalidElementId;

        public static TextWriterTraceListener PosNrTraceListener { get; } = null;

        /// <summary>
        /// One row of selection data for the dialog. NewPos and IsStartelement are never set in
        /// this file and keep their defaults here.
        /// </summary>
        public class SelectedElement
        {
            public string Name { get; set; }

            public string SysAbbrev { get; set; }

            public ElementId ElId { get; set; }

            public string ActPos { get; set; }

            public string NewPos { get; set; }

            public bool IsStartelement { get; set; }

            /// <summary>
            /// Strings start empty and the id starts invalid, so readers do not meet null from an
            /// unfilled row.
            /// </summary>
            public SelectedElement()
            {
                Name = string.Empty;
                SysAbbrev = string.Empty;
                ElId = ElementId.InvalidElementId;
                ActPos = string.Empty;
                NewPos = string.Empty;
                IsStartelement = false;
            }

            /// <summary>
            /// Used for plant rows; sysAbbrev may be null because the caller reads it with
            /// ?.AsString().
            /// </summary>
            public SelectedElement(string name, string sysAbbrev, ElementId elid)
            {
                Name = name;
                SysAbbrev = sysAbbrev;
                ElId = elid;
                ActPos = string.Empty;
                NewPos = string.Empty;
                IsStartelement = false;
            }

        }
        /// <summary>
        /// Null until OnStartup reads the config section.
        /// </summary>
        public static List<string> NoPosFamiliesList { get; set; }

        /// <summary>
        /// Any exception in these steps shows a message box and returns Failed, and the later
        /// steps, including the ribbon button, are skipped.
        /// </summary>
        public Result OnStartup(UIControlledApplication application)
        {
            try
            {
                RaldeRioPath = Directory.GetParent(AddinDirectory).FullName;

                LanguageType lgType = application.ControlledApplication.Language;
                Trace.WriteLine("LgType: " + lgType.ToString());
                // If resolving the culture throws or finds none, German is used.
                try
                {
                    // LanguageCode returns null for languages it does not list, and that null
                    // leads to the German fallback.
                    Data.Language = LanguageCode(lgType) ?? new CultureInfo("de-DE");
                }
                catch (Exception)
                {
                    Data.Language = Thread.CurrentThread.CurrentUICulture = new CultureInfo("de-DE");
                }
                Trace.WriteLine("Language: " + Data.Language.Name);

                // Set before any resource lookup, so the ribbon texts created below come out in
                // the chosen language.
                Thread.CurrentThread.CurrentUICulture = Data.Language;

                MyApp = this;
                MyUiControlledApplication = application;
                // Opens "<assembly path>.config", for example PositionNumbers.dll.config. If the
                // ProjectBoxParams section is missing or is not an AppSettingsSection, the cast
                // yields null, .Settings throws and startup fails through the catch.
                var appSettings = (ConfigurationManager
                  .OpenMappedExeConfiguration(new ExeConfigurationFileMap()
                  { ExeConfigFilename = typeof(App).Assembly.Location + ".config" },
                    ConfigurationUserLevel.None)
                    .GetSection("ProjectBoxParams") as AppSettingsSection).Settings;

                // A missing key makes the entry null and throws here. For "A, B ,C" the list
                // becomes A, B and C; a trailing comma adds an empty name.
                string[] noPosFamilies = appSettings["NoPosFamilies"].Value.Split(',');
                NoPosFamiliesList = noPosFamilies.Select(name => name.Trim()).ToList();

                // The watcher only gets its callback here and is not yet hooked to idle time;
                // addSelectionChangedEvent does that when the dialog opens.
                m_selectionChangedWatcher = new SelectionChangedWatcher(application);
                m_selectionChangedWatcher.OnSelectionChangedDelegate = OnSelectionChanged;

                application.ControlledApplication.DocumentOpened += OnDocumentOpened;
                application.ControlledApplication.DocumentChanged += OnDocumentChanged;
                application.ViewActivated += OnViewActivated;

                // Log settings come from a log4net XML file beside the assembly.
                LogConfigFilePath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "VelvaTro.log4net.xml");
                log4net.Config.XmlConfigurator.Configure(new System.IO.FileInfo(LogConfigFilePath));

                // Runs last, so a failure in an earlier step leaves the add-in without its button.
                CreateRibbonPanel(application);
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
                MessageBox.Show(exc.ToString());
                return Autodesk.Revit.UI.Result.Failed;
            }
            return Autodesk.Revit.UI.Result.Succeeded;
        }

        /// <summary>
        /// Idling and the watcher are unhooked only when a tooltip existed; the result is Succeeded
        /// in every case.
        /// </summary>
        public Result OnShutdown(UIControlledApplication application)
        {
            if (App.CloseTooltipForm())
            {
                application.Idling -= this.IdlingHandler;
                removeSelectionChangedEvent();
            }
            return Result.Succeeded;
        }

        /// <summary>
        /// The panel is added whether or not the "RALDERIO" tab already has a panel with that
        /// name. If reading the tab throws, the tab is created first.
        /// </summary>
        private static void CreateRibbonPanel(UIControlledApplication application)
        {
            string assySidDll = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

            try
            {
                // Throws when the tab does not exist yet.
                application.GetRibbonPanels("RALDERIO");
            }
            catch (Exception)
            {
                application.CreateRibbonTab("RALDERIO");
            }

            try
            {
                // The panel title and button text come from the localized resources, which is why
                // the UI culture is set earlier.
                RibbonPanel ribbonPanel = application.CreateRibbonPanel("RALDERIO", Resources.VelvaTro.RibbonTabName);
                ribbonPanel.Enabled = true;
                ribbonPanel.Visible = true;

                // Binds the button to the PositionNumbers.ManagePosNumbers command in this
                // assembly; Revit creates that command when the button is clicked.
                PushButtonData pbdata_CreatePosNumbers = new PushButtonData(
                    "CreatePosNumbers",
                    Resources.VelvaTro.createPosNumbers,
                    m_addInPath,
                    "PositionNumbers.ManagePosNumbers")
                {
                    ToolTip = "Positionsnummern erzeugen."
                };
                // A failure to load the image is only traced, so the button is still added.
                SetLargeImage(pbdata_CreatePosNumbers);

                ribbonPanel.AddItem(pbdata_CreatePosNumbers);

                // Runs after this add-in's own button exists; if it throws, the exception is only
                // traced and the button stays.
                EvroTix.App.registerPanel();

            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
                return;
            }

        }

        /// <summary>
        /// The button's image; where WPF is missing (Mono) the button stays without it.
        /// </summary>
        private static void SetLargeImage(PushButtonData data)
        {
            try
            {
                SetEmbeddedImage(data);
            }
            catch (Exception exc)
            {
                Trace.WriteLine(exc.Message);
            }
        }

        private static void SetEmbeddedImage(PushButtonData data)
        {
            data.LargeImage = GetEmbeddedImage("PositionNumbers.Resources.PosNumbers.png");
        }

        /// <summary>
        /// Any exception, including a resource name that does not exist, gives null rather than an
        /// error.
        /// </summary>
        public static BitmapSource GetEmbeddedImage(String name)
        {
            try
            {
                Assembly assembly = Assembly.GetExecutingAssembly();
                return BitmapFrame.Create(assembly.GetManifestResourceStream(name));
            }
            catch (Exception) { return null; }
        }

        /// <summary>
        /// Returns true whenever a form object was held, even an already disposed one, so callers
        /// know the Idling handler may still be attached.
        /// </summary>
        private static bool CloseTooltipForm()
        {
            var rst = TooltipForm != null;
            if (rst)
            {
                if (!TooltipForm.IsDisposed)
                    TooltipForm.Dispose();
                TooltipForm = null;
            }
            return rst;
        }

        /// <summary>
        /// A new form and Idling hook are made only when no live form exists. Because IdlingHandler
        /// unhooks itself once the form is gone, this does not stack handlers.
        /// </summary>
        public void CreateTooltipForm(UIApplication uiapp)
        {
            if (TooltipForm == null || TooltipForm.IsDisposed)
            {
                TooltipForm = new JtTooltipForm();
                TooltipForm.Show();
                uiapp.Idling += this.IdlingHandler;
            }
        }

        /// <summary>
        /// Instance form of the close, which also removes the Idling handler from the given
        /// UIApplication.
        /// </summary>
        public void CloseTooltipForm(UIApplication uiapp)
        {
            if (CloseTooltipForm())
            {
                uiapp.Idling -= this.IdlingHandler;
            }
        }

        /// <summary>
        /// Only one dialog is allowed at a time. Each opening creates a new request handler and
        /// ExternalEvent and passes them to the dialog.
        /// </summary>
        public void ShowForm(UIApplication uiapp)
        {
            if (!PosNumbers.IsInstance)
            {
                RequestHandler handler = new RequestHandler();
                ExternalEvent exEvent = ExternalEvent.Create(handler);
                // The dialog's closing leaves the watcher hooked; unhook it so it is hooked once.
                removeSelectionChangedEvent();
                addSelectionChangedEvent();
                MyForm = PosNumbers.Instance(uiapp, exEvent, handler);
                MyForm.Show();
            }
        }

        /// <summary>
        /// Only the tooltip field is cleared here; IdlingHandler sees the null form on its next
        /// call and unhooks itself.
        /// </summary>
        public void CloseForm()
        {
            App.CloseTooltipForm();
            removeSelectionChangedEvent();
        }

        /// <summary>
        /// Walks the parameter bindings of a project to find the definition named like the plant
        /// parameter that is a shared parameter, and stores its element id. If none matches,
        /// paramElmt stays null and the id line throws; the catch only traces it, so
        /// PlantParamNameId keeps its previous value.
        /// </summary>
        private static void OnDocumentOpened(object sender, DocumentOpenedEventArgs args)
        {
            Autodesk.Revit.DB.Document doc = args.Document;
            if (!doc.IsFamilyDocument)
            {
                try
                {
                    DefinitionBindingMapIterator mapIter = doc.ParameterBindings.ForwardIterator();
                    Autodesk.Revit.DB.Element paramElmt = null;
                    mapIter.Reset();
                    while (mapIter.MoveNext())
                    {
                        // A binding key that is not an InternalDefinition throws here, and the
                        // loop ends through the catch.
                        InternalDefinition definition = (InternalDefinition)mapIter.Key;
                        if (definition.Name == Resources.VelvaTro.PlantParamName)
                        {
                            var s_param = doc.GetElement(definition.Id) as SharedParameterElement;
                            if (s_param != null)
                            {
                                paramElmt = doc.GetElement(s_param.Id);
                                break;
                            }
                        }
                    }
                    PlantParamNameId = paramElmt.Id;
                }
                catch (Exception exc)
                {
                    Trace.WriteLine(exc.Message);
                    Trace.WriteLine(exc.StackTrace);
                    Trace.Flush();
                }
            }
        }

        private static void OnDocumentChanged(object sender, DocumentChangedEventArgs args)
        {

            Autodesk.Revit.DB.Document doc = args.GetDocument();
            if (!doc.IsFamilyDocument)
            {
                var db3file = Path.GetFileNameWithoutExtension(doc.PathName) + "_OpTrans.db3";
            }
        }
        /// <summary>
        /// Refreshes the dialog only when the new active view belongs to a different document than
        /// the old one, judged by the documents' hash codes; the first activation, which has no
        /// previous view, is skipped.
        /// </summary>
        private static void OnViewActivated(object sender, ViewActivatedEventArgs e)
        {
            Autodesk.Revit.DB.View previousView = e.PreviousActiveView;
            Autodesk.Revit.DB.View actView = e.CurrentActiveView;
            if (previousView != null && previousView.Document.GetHashCode() != actView.Document.GetHashCode())
            {
                RefreshForm(actView.Document);
            }
        }

        /// <summary>
        /// The dialog is reached only here: where WPF is missing (Mono) this fails when called, and
        /// the view handler itself still runs.
        /// </summary>
        private static void RefreshForm(Autodesk.Revit.DB.Document doc)
        {
            if (doc != null && !doc.IsFamilyDocument && PosNumbers.IsInstance)
            {
                // A temporary UIApplication around the document's application, disposed once the
                // dialog is updated.
                using (Autodesk.Revit.UI.UIApplication uiApp = new Autodesk.Revit.UI.UIApplication(doc.Application))
                {
                    // The main dictionary is rebuilt before the dialog redraws from it.
                    ManagePosNumbers.UpdateMainDict(uiApp);
                    if (PosNumbers.IsInstance)
                    {
                        MyForm.updateDialog(null, null);
                    }
                }
            }
        }

        /// <summary>
        /// Finds the open UI view whose id equals the document's active view, or returns null if
        /// none matches.
        /// </summary>
        private static UIView GetActiveUiView(UIDocument uidoc)
        {
            Autodesk.Revit.DB.View view = uidoc.Document.ActiveView;

            IList<UIView> uiviews = uidoc.GetOpenUIViews();
            UIView rc = null;
            foreach (UIView uiv in uiviews)
            {
                if (uiv.ViewId.Equals(view.Id))
                {
                    rc = uiv;
                    break;
                }
            }
            return rc;
        }

        /// <summary>
        /// Returns the first 3D view named "{3D}", or null when the project has none.
        /// </summary>
        public static View3D GetView3d(Autodesk.Revit.DB.Document doc)
        {
            using (FilteredElementCollector collector = new FilteredElementCollector(doc))
            {
                return collector
                 .OfClass(typeof(View3D))
                 .Cast<View3D>()
                 .FirstOrDefault<View3D>(v => v.Name.Equals("{3D}"));
            }
        }

        /// <summary>
        /// Joins the plant name, pipe system abbreviation and position number with " | ", skipping
        /// each one that is missing or empty. For values P1, SA and 12 the result is "P1 | SA |
        /// 12", and it is empty when all three are absent.
        /// </summary>
        private static string ElementDescription(Autodesk.Revit.DB.Element elem)
        {
            List<string> namelst = new List<string>();

            Parameter p = elem.LookupParameter(Resources.VelvaTro.PlantParamName);
            if (p != null && p.HasValue && p.AsString() != String.Empty)
            {
                namelst.Add(p.AsString());
            }
            p = elem.get_Parameter(BuiltInParameter.RBS_PIPE_SYSTEM_ABBREVIATION_PARAM);
            if (p != null && p.HasValue && p.AsString() != String.Empty)
            {
                namelst.Add(p.AsString());
            }
            p = elem.LookupParameter(Resources.VelvaTro.PosNrParamName);
            if (p != null && p.HasValue && p.AsString() != String.Empty)
            {
                namelst.Add(p.AsString());
            }

            if (!namelst.Any())
            {
                return string.Empty;
            }
            else
            {
                return string.Join(" | ", namelst);
            }
        }


        /// <summary>
        /// Runs on each Revit idle call while the tooltip is open and keeps the tooltip's text and
        /// position in step with the cursor.
        /// </summary>
        public void IdlingHandler(object sender, IdlingEventArgs args)
        {
            UIApplication uiapp = sender as UIApplication;
            UIDocument uidoc = uiapp.ActiveUIDocument;
            // The handler removes itself when there is no active document or the tooltip is gone;
            // this is how closing the tooltip takes effect.
            if (uidoc == null || TooltipForm == null || TooltipForm.IsDisposed)
            {
                uiapp.Idling -= this.IdlingHandler;
                return;
            }
            Autodesk.Revit.DB.Document doc = uidoc.Document;
            // A new hit test is made only when the cursor has moved; otherwise the stored rc is
            // reused.
            if (p != Cursor.Position)
            {
                UIView uiview = GetActiveUiView(uidoc);
                if (null != uiview)
                {
                    var rect = uiview.GetWindowRectangle();
                    p = Cursor.Position;
                    // Normalized cursor position with 0 at the left and bottom and 1 at the right
                    // and top. For Left 100, Right 500 and X 200, x is 0.25; for Top 50, Bottom
                    // 450 and Y 350, y is (350-450)/(50-450) = 0.25.
                    double x = (double)(p.X - rect.Left) / (double)(rect.Right - rect.Left);
                    double y = (double)(p.Y - rect.Bottom) / (double)(rect.Top - rect.Bottom);

                    // The active view's zoom corners in model coordinates; their difference spans
                    // the visible area.
                    var corners = uiview.GetZoomCorners();
                    var lowerLeft = corners[0];
                    var upperRight = corners[1];
                    var diff = upperRight - lowerLeft;

                    // Without a view named "{3D}" the active view is used when it is 3D; without
                    // either, nothing is hit.
                    var view3d = GetView3d(doc) ?? uidoc.ActiveView as View3D;
                    if (view3d == null)
                    {
                        rc = null;
                        return;
                    }
                    // The visible width and height measured along view3d's right and up
                    // directions. Abs below keeps both offsets pointing right and up from the
                    // lower-left corner.
                    double dotRight = view3d.RightDirection.DotProduct(upperRight.Subtract(lowerLeft));
                    double dotUp = view3d.UpDirection.DotProduct(upperRight.Subtract(lowerLeft));
                    XYZ point = lowerLeft + Math.Abs(x * dotRight) * view3d.RightDirection + Math.Abs(y * dotUp) * view3d.UpDirection;
                    XYZ viewdir = view3d.ViewDirection;

                    // The ray starts at the mapped point and runs against ViewDirection into the
                    // model, and it hits only elements of the duct categories. The directions come
                    // from view3d, which may be the "{3D}" view and not the active one.
                    using (ReferenceIntersector ri = new ReferenceIntersector(ElmntFilter, FindReferenceTarget.Element, view3d))
                    {
                        rc = ri.FindNearest(point, -viewdir);
                    }
                }
            }

            // Shown only when no element was hit, and the form is hidden in that case anyway.
            string posNr = "Element not found";
            if (rc != null)
            {
                Reference reference = rc.GetReference();
                posNr = ElementDescription(doc.GetElement(reference));
                TooltipForm.Show();
            }
            else
            {
                TooltipForm.Hide();
            }

            // The tooltip is placed at the cursor, shifted by the form's own Offset.
            TooltipForm.Location = p + new System.Drawing.Size(TooltipForm.Offset);
            TooltipForm.SetText(posNr);
        }
        internal SelectionChangedWatcher m_selectionChangedWatcher;
        /// <summary>
        /// Hooks the watcher to idle time only when OnStartup has created it and given it a
        /// callback.
        /// </summary>
        public void addSelectionChangedEvent()
        {
            if (m_selectionChangedWatcher != null && (m_selectionChangedWatcher.OnSelectionChangedDelegate != null))
            {
                m_selectionChangedWatcher.addHandlerToIdleTask(MyUiControlledApplication);
            }
        }

        public void removeSelectionChangedEvent()
        {
            if (m_selectionChangedWatcher != null && (m_selectionChangedWatcher.OnSelectionChangedDelegate != null))
            {
                m_selectionChangedWatcher.removeHandlerFromIdleTask(MyUiControlledApplication);
            }
        }

        /// <summary>
        /// Rebuilds the shared selection lists and enables the dialog controls that fit the
        /// selection. The lists are cleared before the dialog check, so they end empty whenever the
        /// dialog is closed. Any exception is only traced, and the dialog then keeps its controls
        /// disabled.
        /// </summary>
        private static void OnSelectionChanged(object sender, EventArgs e)
        {
            SelectionChangedWatcher watcher = sender as SelectionChangedWatcher;
            UIApplication uiApp = watcher.UIApp;

            SelectedPosElements.Clear();
            SelectedPlantElements.Clear();
            NoPlantElIds.Clear();
            PlantNames.Clear();

            if (watcher.Selection == null || !PosNumbers.IsInstance)
            {
                return;
            }
            try
            {
                var cntSel = watcher.Selection.Count;
                var activeControls = new List<PosNumberDlgControls>();
                string plant = null;
                string abbreviation = null;

                MyForm.disableFormControls();
                // With nothing selected, create stays disabled, while deleting, updating and plant
                // handling remain available for the whole model.
                if (cntSel == 0)
                {
                    activeControls.Add(PosNumberDlgControls.Button_close);
                    activeControls.Add(PosNumberDlgControls.Button_posNrUpdate);
                    activeControls.Add(PosNumberDlgControls.Button_deletePosNumbers);
                    activeControls.Add(PosNumberDlgControls.Button_changePlant);
                    activeControls.Add(PosNumberDlgControls.Button_deletePlant);
                    activeControls.Add(PosNumberDlgControls.Button_selectPlant);
                    activeControls.Add(PosNumberDlgControls.ComboBox_selectPlant);
                    activeControls.Add(PosNumberDlgControls.DataGrid_posNumbers);
                }
                else
                {
                    Autodesk.Revit.DB.Document doc = uiApp.ActiveUIDocument.Document;
                    Autodesk.Revit.DB.Element elmt = null;
                    // Where stores each found element in elmt and Select returns it straight away;
                    // this works because ToList evaluates both steps per item in turn. Ids with no
                    // element are dropped.
                    var elmts = watcher.Selection.Where(p => (elmt = doc.GetElement(p)) != null).Select(p => elmt).ToList();
                    foreach (var selElmt in elmts)
                    {
                        // Only MEP curves and the five duct categories contribute rows; other
                        // selected elements are ignored.
                        if (selElmt is MEPCurve || selElmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctSystem || selElmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctCurves
                          || selElmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctAccessory || selElmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctFitting || selElmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctTerminal)
                        {

                            var abbrev = selElmt.get_Parameter(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM)?.AsString();

                            Autodesk.Revit.DB.Parameter pNr = selElmt.LookupParameter(Resources.VelvaTro.PosNrParamName);
                            if (pNr != null && pNr.HasValue && pNr.AsString() != String.Empty)
                            {
                                var element = new SelectedElement();
                                string postext = pNr.AsString();
                                element.ActPos = postext;
                                element.ElId = selElmt.Id;
                                string name = selElmt.get_Parameter(BuiltInParameter.RBS_PIPE_SYSTEM_ABBREVIATION_PARAM)?.AsString();
                                // Display name is the position plus the pipe system abbreviation
                                // in brackets, for example "12  [SA]".
                                postext = postext + "  [" + (name ?? string.Empty) + "]";
                                element.Name = postext;
                                SelectedPosElements.Add(element);
                            }

                            // Every element that carries the plant parameter gets a plant row. An
                            // empty value also puts its id in NoPlantElIds.
                            var plantname = string.Empty;
                            pNr = selElmt.LookupParameter(Resources.VelvaTro.PlantParamName);
                            if (pNr != null)
                            {
                                if (pNr.HasValue && pNr.AsString() != String.Empty)
                                {
                                    plantname = pNr.AsString();
                                    PlantNames.Add(plantname);
                                }
                                else
                                {
                                    NoPlantElIds.Add(selElmt.Id);
                                }
                                SelectedPlantElements.Add(new SelectedElement(plantname, abbrev, selElmt.Id));
                            }
                        }
                    }


                    // The combo boxes follow only the first selected id; if it has no plant, the
                    // plant combo goes to its first entry.
                    var elmt1 = doc.GetElement(watcher.Selection[0]);
                    var param = elmt1.LookupParameter(Resources.VelvaTro.PlantParamName);
                    if (param != null && param.HasValue && param.AsString() != String.Empty)
                    {
                        MyForm.ComboBox_selectPlant.SelectedValue = plant = param.AsString();
                        MyForm.ComboBox_selectAbbreviation.SelectedValue = abbreviation = elmt1.get_Parameter(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM).AsString();
                    }
                    else
                    {
                        MyForm.ComboBox_selectPlant.SelectedIndex = 0;
                    }

                    // With one selected element, delete is offered only when it already has a
                    // position number; create is always offered.
                    if (1 == cntSel)
                    {
                        using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                        {
                            var elements = collector.OfClass(typeof(MEPSystem));
                            foreach (MEPSystem system in elements)
                            {
                                foreach (Connector connector in system.ConnectorManager.Connectors)
                                {
                                    var elmt1A = connector.Owner;
                                }
                                foreach (var el in system.Elements)
                                {
                                    var elmt1A = (Autodesk.Revit.DB.Element)el;
                                }
                            }

                            var cnt1 = elements.Count<Autodesk.Revit.DB.Element>();
                        }
                        param = elmt1.LookupParameter(Resources.VelvaTro.PosNrParamName);
                        if (param != null && param.HasValue && param.AsString() != String.Empty)
                        {
                            activeControls.Add(PosNumberDlgControls.Button_close);
                            activeControls.Add(PosNumberDlgControls.Button_posNrUpdate);
                            activeControls.Add(PosNumberDlgControls.Button_changePlant);
                            activeControls.Add(PosNumberDlgControls.Button_deletePlant);
                            activeControls.Add(PosNumberDlgControls.Button_selectPlant);
                            activeControls.Add(PosNumberDlgControls.ComboBox_selectPlant);
                            activeControls.Add(PosNumberDlgControls.Button_createPosNumbers);
                            activeControls.Add(PosNumberDlgControls.Button_deletePosNumbers);
                            activeControls.Add(PosNumberDlgControls.DataGrid_posNumbers);
                        }
                        else
                        {
                            activeControls.Add(PosNumberDlgControls.Button_close);
                            activeControls.Add(PosNumberDlgControls.Button_posNrUpdate);
                            activeControls.Add(PosNumberDlgControls.Button_changePlant);
                            activeControls.Add(PosNumberDlgControls.Button_deletePlant);
                            activeControls.Add(PosNumberDlgControls.Button_selectPlant);
                            activeControls.Add(PosNumberDlgControls.ComboBox_selectPlant);
                            activeControls.Add(PosNumberDlgControls.Button_createPosNumbers);
                            activeControls.Add(PosNumberDlgControls.DataGrid_posNumbers);
                        }
                    }
                    else
                    {
                        // Two or more selected elements get the full set of controls.
                        activeControls.Add(PosNumberDlgControls.Button_close);
                        activeControls.Add(PosNumberDlgControls.Button_posNrUpdate);
                        activeControls.Add(PosNumberDlgControls.Button_changePlant);
                        activeControls.Add(PosNumberDlgControls.Button_deletePlant);
                        activeControls.Add(PosNumberDlgControls.Button_selectPlant);
                        activeControls.Add(PosNumberDlgControls.ComboBox_selectPlant);
                        activeControls.Add(PosNumberDlgControls.Button_createPosNumbers);
                        activeControls.Add(PosNumberDlgControls.Button_deletePosNumbers);
                        activeControls.Add(PosNumberDlgControls.DataGrid_posNumbers);
                    }
                }

                // The combo sources are cleared after their values were set, so updateDialog
                // receives the first element's plant and abbreviation directly, or nulls.
                MyForm.EnableFormControls(activeControls);
                MyForm.ClearMessage();
                MyForm.ComboBox_selectPlant.ItemsSource = null;
                MyForm.ComboBox_selectAbbreviation.ItemsSource = null;
                MyForm.updateDialog(plant, abbreviation);
            }
            catch (Exception exc)
            {

                Trace.WriteLine(exc.Message);
                Trace.WriteLine(exc.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Registers the updater once and marks it optional. It triggers on duct-category elements
        /// when either of the two listed parameters changes, or when an element is added, deleted
        /// or changes geometry.
        /// </summary>
        public void RegisterUpdater()
        {
            if (Updater_PosNumbers == null)
            {
                ElementId abbreviatonParamId = new ElementId(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM);
                ElementId posNrParamId = new ElementId(BuiltInParameter.RBS_PIPE_SYSTEM_ABBREVIATION_PARAM);

                Updater_PosNumbers = new ElementUpdater_PosNumbers(MyUiControlledApplication.ActiveAddInId);
                UpdaterRegistry.RegisterUpdater(Updater_PosNumbers);

                UpdaterRegistry.SetIsUpdaterOptional(Updater_PosNumbers.GetUpdaterId(), true);

                UpdaterRegistry.AddTrigger(Updater_PosNumbers.GetUpdaterId(), ElmntFilter, Autodesk.Revit.DB.Element.GetChangeTypeParameter(abbreviatonParamId));
                UpdaterRegistry.AddTrigger(Updater_PosNumbers.GetUpdaterId(), ElmntFilter, Autodesk.Revit.DB.Element.GetChangeTypeParameter(posNrParamId));

                UpdaterRegistry.AddTrigger(Updater_PosNumbers.GetUpdaterId(), ElmntFilter, Autodesk.Revit.DB.Element.GetChangeTypeElementAddition());
                UpdaterRegistry.AddTrigger(Updater_PosNumbers.GetUpdaterId(), ElmntFilter, Autodesk.Revit.DB.Element.GetChangeTypeElementDeletion());
                UpdaterRegistry.AddTrigger(Updater_PosNumbers.GetUpdaterId(), ElmntFilter, Autodesk.Revit.DB.Element.GetChangeTypeGeometry());
            }
        }

        /// <summary>
        /// Removes the updater from Revit and clears the field, so RegisterUpdater can register it
        /// again.
        /// </summary>
        public void UnregisterUpdater()
        {
            if (Updater_PosNumbers != null)
            {
                UpdaterRegistry.UnregisterUpdater(Updater_PosNumbers.GetUpdaterId());
                Updater_PosNumbers = null;
            }
        }

        /// <summary>
        /// Maps Revit's UI language to a culture. German also sets the thread culture here, most
        /// other listed languages fall back to en-US, French and Italian get their own cultures,
        /// and any other language returns null, for which the caller uses de-DE. For example,
        /// Spanish gives en-US.
        /// </summary>
        private static CultureInfo LanguageCode(LanguageType lt)
        {
            CultureInfo culture = null;
            switch (lt)
            {
                case LanguageType.German: culture = Thread.CurrentThread.CurrentUICulture = new CultureInfo("de-DE"); break;
                case LanguageType.English_USA: case LanguageType.Spanish: case LanguageType.Dutch: case LanguageType.Chinese_Simplified: case LanguageType.Chinese_Traditional: case LanguageType.Japanese: case LanguageType.Korean: case LanguageType.Russian: case LanguageType.Czech: case LanguageType.Polish: case LanguageType.Hungarian: case LanguageType.Brazilian_Portuguese: case LanguageType.English_GB: culture = new CultureInfo("en-US"); break;
                case LanguageType.French: culture = new CultureInfo("fr-FR"); break;
                case LanguageType.Italian: culture = new CultureInfo("it-IT"); break;
            }
            return culture;
        }
    }
}
