/*
 * Runs as a Revit external application for duct elements. On startup it picks a UI culture from
 * the host language, reads a comma-separated family list from the add-in's own .config file, hooks
 * document-opened, document-changed and view-activated events, configures log4net and adds a
 * ribbon button. Static state is shared by the static event handlers and the instance methods: the
 * open PosNumbersDlg, the selection lists, the plant names and the shared-parameter id found when
 * a project opens. While the dialog is shown, a selection watcher rebuilds the selection lists and
 * chooses which dialog controls are enabled. An optional tooltip form is driven from Idling, which
 * ray casts from the cursor into a 3D view to describe the duct element under it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Media.Imaging;
using System.Windows.Media;
using System.IO;
using System.Threading;
using System.Globalization;
using System.Collections;
using System.Windows.Forms;
using System.Diagnostics;
using System.Configuration;

using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI.Events;

using log4net.Config;
using AlroZa.Resources;

namespace AlroZa
{
    /// <summary>
    /// Revit loads this class through IExternalApplication. Most members are static so the static
    /// event handlers can reach them; MyApp gives them the single instance.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.UsingCommandData)]
    class App : IExternalApplication
    {
        static readonly log4net.ILog logger = log4net.LogManager.GetLogger(typeof(App));
        /// <summary>
        /// Assembly path used as the command assembly for the ribbon push button.
        /// </summary>
        private static string m_addInPath = typeof(App).Assembly.Location;
        /// <summary>
        /// Its parent directory becomes RaldeRioPath in OnStartup.
        /// </summary>
        public static string AddinDirectory { get; } = Path.GetDirectoryName(m_addInPath);
        public static string RaldeRioPath { get; private set; }
        public static PosNumbersDlg MyForm { get; private set; }
        public static UIControlledApplication MyUiControlledApplication { get; private set; }
        public static App MyApp { get; private set; }
        public RequestHandler Handler { get; }
        public ExternalEvent ExEvent { get; }
        public ElementUpdater_PosNumbers Updater_PosNumbers { get; private set; }
        /// <summary>
        /// Null whenever no tooltip is open. CreateTooltipForm, CloseTooltipForm and IdlingHandler
        /// all read and reset it.
        /// </summary>
        internal static JtTooltipForm TooltipForm = null;
        /// <summary>
        /// Last cursor position in screen pixels. IdlingHandler repeats hit testing only when the
        /// cursor has moved away from it.
        /// </summary>
        internal static System.Drawing.Point p = System.Drawing.Point.Empty;
        /// <summary>
        /// Last ray-cast hit. It is kept between Idling calls so a still cursor reuses the previous
        /// result.
        /// </summary>
        internal ReferenceWithContext rc = null;
        internal SelectionChangedWatcher m_selectionChangedWatcher;
        /// <summary>
        /// The five duct categories. ElmntFilter is built from them, and both the tooltip ray cast
        /// and the updater triggers use that filter.
        /// </summary>
        internal static List<BuiltInCategory> bics = new List<BuiltInCategory>
        {
            BuiltInCategory.OST_DuctSystem,
            BuiltInCategory.OST_DuctCurves,
            BuiltInCategory.OST_DuctFitting,
            BuiltInCategory.OST_DuctTerminal,
            BuiltInCategory.OST_DuctAccessory
        };
        public static ElementFilter ElmntFilter { get; } = new ElementMulticategoryFilter(bics);
        /// <summary>
        /// This list and the three collections below are cleared and rebuilt on every selection
        /// change, so they describe only the current selection.
        /// </summary>
        public static List<SelectedElement> SelectedPosElements { get; set; } = new List<SelectedElement>();
        public static List<SelectedElement> SelectedPlantElements { get; set; } = new List<SelectedElement>();
        public static HashSet<string> PlantNames { get; set; } = new HashSet<string>();
        public static HashSet<ElementId> NoPlantElIds { get; set; } = new HashSet<ElementId>();
        public static string LogConfigFilePath { get; private set; }
        public static TextWriterTraceListener PosNrTraceListener { get; }
        /// <summary>
        /// Stays InvalidElementId until OnDocumentOpened finds a bound shared parameter with the
        /// plant name. It is a single value for the whole session, so the most recently opened
        /// project sets it.
        /// </summary>
        public static ElementId PlantParamNameId { get; private set; } = ElementId.InvalidElementId;
        /// <summary>
        /// Null until OnStartup reads the NoPosFamilies setting.
        /// </summary>
        public static List<string> NoPosFamiliesList { get; set; }
        /// <summary>
        /// The order matters: culture first, so later resource lookups are localized; then the
        /// shared instance references; then the config file, events, logging and ribbon. Any
        /// exception skips the remaining steps, shows a message box and returns Failed to Revit.
        /// </summary>
        public Result OnStartup(UIControlledApplication application)
        {
            try
            {
                // The add-in directory's parent. For an add-in in ...\X\AddIn, RaldeRioPath
                // becomes ...\X.
                DirectoryInfo raldeRioDirInfo = Directory.GetParent(AddinDirectory);

                LanguageType lt = application.ControlledApplication.Language;

                RaldeRioPath = raldeRioDirInfo.FullName;

                try
                {
                    // LanguageCode returns null for unlisted languages, so ?? selects German in
                    // that case. For German, LanguageCode has already set the thread UI culture
                    // itself.
                    Data.Language = LanguageCode(lt) ?? new CultureInfo("de-DE");
                }
                catch (Exception )
                {
                    Data.Language = new CultureInfo("de-DE");
                }

                // Resource lookups on this thread follow the host language. An unmapped language
                // has already fallen back to German above.
                Thread.CurrentThread.CurrentUICulture = Data.Language;

                // Lets static handlers such as OnSelectionChanged reach instance members through
                // App.MyApp.
                App.MyApp = this;

                App.MyUiControlledApplication = application;

                // The config file is the assembly path plus ".config". An assembly at C:\a\b.dll
                // is read from C:\a\b.dll.config.
                var exeConfigPath = new ExeConfigurationFileMap { ExeConfigFilename = typeof(App).Assembly.Location + ".config" };
                var config = ConfigurationManager.OpenMappedExeConfiguration(exeConfigPath, ConfigurationUserLevel.None);
                // The as-cast gives null if the section is missing or has another type. The next
                // line then throws, and the outer catch reports it and returns Failed.
                var projectBoxParams = config.GetSection("ProjectBoxParams") as AppSettingsSection;

                string noPosFamiliesParam = projectBoxParams.Settings["NoPosFamilies"].Value;

                var noPosArray = noPosFamiliesParam.Split(',');

                // Entries are split on commas and trimmed, so "A, B ,C" becomes A, B and C. "A,,B"
                // keeps an empty entry between them.
                NoPosFamiliesList = noPosArray.Select(name => name.Trim()).ToList();

                // Only the delegate is set here. The watcher does not run until
                // addSelectionChangedEvent hooks it into Idling when the dialog is shown.
                m_selectionChangedWatcher = new SelectionChangedWatcher(application);
                m_selectionChangedWatcher.OnSelectionChangedDelegate = OnSelectionChanged;

                application.ControlledApplication.DocumentOpened += OnDocumentOpened;

                application.ControlledApplication.DocumentChanged += OnDocumentChanged;

                application.ViewActivated += OnViewActivated;

                // log4net reads VelvaTro.log4net.xml from the executing assembly's directory.
                LogConfigFilePath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "VelvaTro.log4net.xml");
                XmlConfigurator.Configure(new FileInfo(LogConfigFilePath));

                // The ribbon is built last, so a failure in any earlier step leaves the add-in
                // without its button.
                CreateRibbonPanel(application);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();

                MessageBox.Show(ex.ToString());

                return Result.Failed;
            }

            return Result.Succeeded;
        }

        /// <summary>
        /// Removing an Idling handler with a new delegate instance works because delegates compare
        /// equal by target and method. It is done only when a tooltip was actually open.
        /// </summary>
        public Result OnShutdown(UIControlledApplication application)
        {
            UnregisterUpdater();

            if(CloseTooltipForm())
            { 
                // remove idle process when form is open
                application.Idling -= new EventHandler<IdlingEventArgs>(IdlingHandler);

                // remove selection changed process when form is open
                removeSelectionChangedEvent();
            }

            return Result.Succeeded;
        }

        /// <summary>
        /// Adds the panel and the position-number button to the shared RALDERIO tab, creating the
        /// tab if needed. Errors are written to Trace and do not abort startup.
        /// </summary>
        private static void CreateRibbonPanel(UIControlledApplication application)
        {
            // Traced through both paths: if the tab exists, raldeRioState stays true; if it is
            // missing, the catch sets raldeRioCreated to false. Either way the condition below is
            // true.
            var raldeRioState = true;
            var raldeRioCreated = false;
            var assemblyDir = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            // Try to get the RaldeRio tab. If the tab does not exist, the exception is caught and the tab is created.
            try
            {

                // GetRibbonPanels throws when the tab is missing, and the catch creates the tab.
                // When the tab has to be created, the panel and button are added right after.
                var panels = application.GetRibbonPanels("RALDERIO");
                foreach (RibbonPanel panel in panels)
                {
                    if (panel.Name == "RALDERIO")
                    {
                        raldeRioCreated = true;
                    }
                }

            }
            catch (Exception)
            {
                raldeRioState = false;
                raldeRioCreated = false;
                application.CreateRibbonTab("RALDERIO");
            }
            try
            {
                // Non-short-circuit | is used, but both sides are plain bools, so the outcome
                // matches ||.
                if (raldeRioState == true | raldeRioCreated == false)
                {
                    // The panel is added to the shared tab whether or not a panel named like the
                    // tab already exists there.
                    RibbonPanel ribbonPanel = application.CreateRibbonPanel("RALDERIO", VelvaTro.RibbonTabName);
                    ribbonPanel.Enabled = true;
                    ribbonPanel.Visible = true;

                    // Text for Command Button           
                    PushButtonData pbd_createPosNumbers = new PushButtonData("CreatePosNumbers", VelvaTro.createPosNumbers, m_addInPath, "AlroZa.ManagePosNumbers");
                    // GetEmbeddedImage returns null on failure, which leaves the button without a
                    // large image.
                    pbd_createPosNumbers.LargeImage = GetEmbeddedImage("AlroZa.Resources.PosNumbers.png");

                    pbd_createPosNumbers.ToolTip = "Positionsnummern erzeugen.";

                    PushButtonData pbd = pbd_createPosNumbers;
                    ribbonPanel.AddItem(pbd);

                    // Called only after this panel and its button have been added. Exceptions from
                    // it are written to Trace by the catch below.
                    EvroTix.App.registerPanel();
                }

            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// The name must be the full manifest resource name, qualified by namespace. An unknown
        /// name makes GetManifestResourceStream return null, BitmapFrame.Create then throws, and
        /// the catch turns that into a null result.
        /// </summary>
        public static BitmapSource GetEmbeddedImage(String name)
        {
            try
            {
                Stream manifestResourceStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(name);
                return BitmapFrame.Create(manifestResourceStream);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Reports whether a form existed, so callers unhook IdlingHandler only when it was hooked.
        /// It disposes the form if needed and always clears the field.
        /// </summary>
        private static bool CloseTooltipForm()
        {
            bool ret = (TooltipForm != null);
            if (ret)
            {
                if (!TooltipForm.IsDisposed)
                {
                    TooltipForm.Dispose();
                }
                TooltipForm = null;
            }
            return ret;
        }

        /// <summary>
        /// Idling is hooked only when a new form is created, so calling this twice while the form
        /// is open adds no second handler.
        /// </summary>
        public void CreateTooltipForm(UIApplication uiapp)
        {
            if (TooltipForm == null || TooltipForm.IsDisposed)
            {
                TooltipForm = new JtTooltipForm();
                TooltipForm.Show();
                uiapp.Idling += new EventHandler<IdlingEventArgs>(IdlingHandler);
            }
        }

        /// <summary>
        /// Instance variant that also unhooks IdlingHandler from the given UIApplication.
        /// </summary>
        public void CloseTooltipForm(UIApplication uiapp)
        {
            // no Tooltip form without PosNumber form
            if (CloseTooltipForm())
            {
                // remove idle process when form is open
                uiapp.Idling -= new EventHandler<IdlingEventArgs>(IdlingHandler);
            }
        }

        /// <summary>
        /// Keeps at most one dialog. The handler and external event created here are passed only to
        /// the new dialog; the Handler and ExEvent properties are not set.
        /// </summary>
        public void ShowForm(UIApplication uiapp)
        {
            // If there is no form or the form is disposed, create a new one.
            if (MyForm == null || MyForm.IsDisposed)
            {
                // Let's create our own request handler and external event
                RequestHandler handler = new RequestHandler();
                ExternalEvent exEvent = ExternalEvent.Create(handler);

                // add selection changed event when form is open; closing the form leaves it
                // hooked, so it is unhooked first to be hooked once
                removeSelectionChangedEvent();
                addSelectionChangedEvent();

                // Finally, show our AddIn form
                MyForm = new PosNumbersDlg(uiapp, exEvent, handler);
                MyForm.Show();
            }
        }

        /// <summary>
        /// Does not unhook Idling. IdlingHandler removes itself on its next call once TooltipForm
        /// is null.
        /// </summary>
        public void CloseForm()
        {
            // no Tooltip form without PosNumber form
            CloseTooltipForm();
            // remove selection changed process when form is open
            removeSelectionChangedEvent();
        }

        /// <summary>
        /// For project documents, walks the parameter bindings looking for a definition named
        /// VelvaTro.PlantParamName that is backed by a SharedParameterElement, and stores that
        /// element's id. Errors are written to Trace.
        /// </summary>
        private static void OnDocumentOpened(object sender, DocumentOpenedEventArgs args)
        {
            if (args.Document is Document doc)
            {
                if (!doc.IsFamilyDocument)
                {
                    try
                    {
                        DefinitionBindingMapIterator pit = doc.ParameterBindings.ForwardIterator();
                        Element elem = null;
                        pit.Reset();
                        while (pit.MoveNext())
                        {
                            InternalDefinition paramdef = pit.Key as InternalDefinition;
                            if (paramdef.Name == VelvaTro.PlantParamName)
                            {
                                if (doc.GetElement(paramdef.Id) is SharedParameterElement pe)
                                {
                                    // Looking up pe.Id returns pe itself, so the stored id is the
                                    // shared parameter element's id.
                                    elem = doc.GetElement(pe.Id);
                                    break;
                                }
                            }
                        }
                        PlantParamNameId = elem.Id;
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(ex.Message);
                        Trace.WriteLine(ex.StackTrace);
                        Trace.Flush();
                    }
                }
            }
        }

        private static void OnDocumentChanged(object sender, DocumentChangedEventArgs args)
        {
            Document doc = args.GetDocument();
            if (!doc.IsFamilyDocument)
            {
                string dbPath = doc.PathName;
                string transTabPath = Path.GetFileNameWithoutExtension(dbPath) + "_OpTrans.db3";
            }
        }

        /// <summary>
        /// Refreshes the open dialog when the user switches to a view in a different document.
        /// Document identity is compared through GetHashCode. The first activation has no previous
        /// view and is ignored.
        /// </summary>
        private static void OnViewActivated(object sender, ViewActivatedEventArgs e)
        {
            Autodesk.Revit.DB.View prevView = e.PreviousActiveView;
            Autodesk.Revit.DB.View activeView = e.CurrentActiveView;

            if (prevView != null && prevView.Document.GetHashCode() != activeView.Document.GetHashCode())
            {
                Document doc = activeView.Document;

                if (doc != null && !doc.IsFamilyDocument)
                {
                    if (MyForm != null && !MyForm.IsDisposed)
                    {
                        // A temporary UIApplication wrapper around the document's application,
                        // disposed when the refresh finishes.
                        using (UIApplication uiapp = new UIApplication(doc.Application))
                        {
                            ManagePosNumbers.UpdateMainDict(uiapp);

                            if ( MyForm != null && !MyForm.IsDisposed)
                            {
                                MyForm.updateDialog(null, null);
                            }
                        }
                    }
                }
                
            }
        }

        /// <summary>
        /// Finds the open UIView whose ViewId equals the active view's id. Returns null when the
        /// active view has no open UIView, and IdlingHandler then skips hit testing.
        /// </summary>
        private static UIView GetActiveUiView(UIDocument uidoc)
        {
            Autodesk.Revit.DB.View view = uidoc.Document.ActiveView;
            IList<UIView> uiviews = uidoc.GetOpenUIViews();
            UIView uiview = null;
            foreach (UIView uv in uiviews)
            {
                if (uv.ViewId.Equals(view.Id))
                {
                    uiview = uv;
                    break;
                }
            }
            return uiview;
        }

        /// <summary>
        /// Returns the first View3D whose name is exactly "{3D}", which is Revit's default 3D view
        /// name, or null if there is none.
        /// </summary>
        public static View3D GetView3d(Document doc)
        {
            using (FilteredElementCollector fleV3d = new FilteredElementCollector(doc))
            {
                return
                  fleV3d.OfClass(typeof(View3D)).Cast<View3D>().FirstOrDefault(v => v.Name.Equals("{3D}"));
            }
        }

        /// <summary>
        /// Joins up to three non-empty values in a fixed order: plant, curve schedule type,
        /// position number. Plant "P1", type "R" and position "7" give "P1 | R | 7"; with no values
        /// the result is an empty string.
        /// </summary>
        private static string ElementDescription(Element elem)
        {
            List<string> vals = new List<string>();

            Parameter param = elem.LookupParameter(VelvaTro.PlantParamName);
            if (param != null && param.HasValue && param.AsString() != String.Empty)
            {
                vals.Add(param.AsString());
            }

            param = elem.get_Parameter(BuiltInParameter.RBS_DUCT_PIPE_CURVE_SCHEDULE_TYPE_PARAM);
            if (param != null && param.HasValue && param.AsString() != String.Empty)
            {
                vals.Add(param.AsString());
            }

            param = elem.LookupParameter(VelvaTro.PosNrParamName);
            if (param != null && param.HasValue && param.AsString() != String.Empty)
            {
                vals.Add(param.AsString());
            }

            if(!vals.Any())
            {
                return String.Empty;
            }
            return String.Join(" | ", vals);
        }

        /// <summary>Idling event processing shows the 
        /// description of the element below the mouse cursor, 
        /// if any, found by a ReferenceIntersector in the 
        /// document of the sender; removes the event handler 
        /// if there is no active uidocument.</summary>
        public void IdlingHandler(object sender, IdlingEventArgs args)
        {
            // Revit passes the UIApplication as the Idling sender.
            UIApplication uiapp = sender as UIApplication;

            UIDocument uidoc = uiapp.ActiveUIDocument;

            // Unhooks itself once no document is active or the tooltip has been disposed or cleared, so the
            // handler stops firing after the tooltip closes without going through
            // CloseTooltipForm.
            if (uidoc == null || TooltipForm == null || TooltipForm.IsDisposed)
            {
                uiapp.Idling -= new EventHandler<IdlingEventArgs>(IdlingHandler);
                return;
            }

            Document doc = uidoc.Document;

            // Hit testing is repeated only when the cursor moves. Otherwise rc from the last pass
            // is reused and only the tooltip position and text are refreshed.
            if (!p.Equals(Cursor.Position))
            {
                UIView view = GetActiveUiView(uidoc);

                if (view != null)
                {
                    Autodesk.Revit.DB.Rectangle bnd = view.GetWindowRectangle();
                    p = Cursor.Position;

                    // The cursor as a fraction of the view window. With Left 100, Right 500 and
                    // cursor X 200, dx is 100/400 = 0.25. Math.Abs is applied later, so the sign
                    // of dy does not matter.
                    double dx = (p.X - bnd.Left) / (double)(bnd.Right - bnd.Left);
                    double dy = (p.Y - bnd.Bottom) / (double)
                      (bnd.Top - bnd.Bottom);

                    // Model-space corners of the visible area: index 0 is bottom-left and index 1
                    // is top-right.
                    IList<XYZ> corners = view.GetZoomCorners();
                    XYZ bottomLeft = corners[0];
                    XYZ topRight = corners[1];
                    XYZ diagonal = topRight - bottomLeft;

                    // Projection and ray casting use the view named "{3D}", or the active view when
                    // it is 3D and no such view exists. Without either, hit testing is skipped.
                    View3D view3d = GetView3d(doc) ?? uidoc.ActiveView as View3D;
                    if (view3d == null)
                    {
                        rc = null;
                        return;
                    }

                    XYZ right = view3d.RightDirection;
                    XYZ up = view3d.UpDirection;
                    XYZ viewDir = view3d.ViewDirection;

                    // Width and height of the zoom diagonal, measured along the 3D view's right
                    // and up directions.
                    double horiz = right.DotProduct(topRight.Subtract(bottomLeft));
                    double vert = up.DotProduct(topRight.Subtract(bottomLeft));

                    // Maps the screen fraction onto the plane through bottomLeft. With horiz 40
                    // and dx 0.25, the origin moves 10 model units along right.
                    XYZ origin = bottomLeft
                      + Math.Abs(dx * horiz) * right
                      + Math.Abs(dy * vert) * up;

                    using (ReferenceIntersector referenceIntersector = new ReferenceIntersector(
                          ElmntFilter,
                          FindReferenceTarget.Element,
                          view3d))
                    {
                        // Casts from the origin along -ViewDirection, away from the viewer and
                        // into the model. Only the five duct categories can be hit, and the
                        // nearest element reference wins.
                        rc = referenceIntersector.FindNearest(origin, -viewDir);
                    }
                }
            }

            // The text is still set when nothing is hit, but the form is hidden in that case.
            string mouseHoverContent = "Element not found";
            if (rc != null)
            {
                Reference r = rc.GetReference();

                mouseHoverContent = ElementDescription(doc.GetElement(r));
                TooltipForm.Show();
            }
            else
            {
                TooltipForm.Hide();
            }

            // The form follows the cursor, shifted by its own Offset so it does not sit under the
            // pointer.
            TooltipForm.Location = p + new System.Drawing.Size(TooltipForm.Offset);
            TooltipForm.SetText(mouseHoverContent);
        }

        /// <summary>
        /// Needs the watcher and its delegate, both set in OnStartup, and the
        /// UIControlledApplication stored there.
        /// </summary>
        public void addSelectionChangedEvent()
        {
            if (m_selectionChangedWatcher != null)
            {
                if (m_selectionChangedWatcher.OnSelectionChangedDelegate != null)
                {
                    m_selectionChangedWatcher.addHandlerToIdleTask(MyUiControlledApplication);
                }
            }
        }

        public void removeSelectionChangedEvent()
        {
            if (m_selectionChangedWatcher != null)
            {
                if (m_selectionChangedWatcher.OnSelectionChangedDelegate != null)
                {
                    m_selectionChangedWatcher.removeHandlerFromIdleTask(MyUiControlledApplication);
                }
            }
        }

        /// <summary>
        /// Rebuilds the shared selection collections and then decides which dialog controls to
        /// enable. The collections are cleared before the early returns, so they are empty when
        /// there is no selection or no open dialog. Errors are written to Trace.
        /// </summary>
        private static void OnSelectionChanged(object sender, EventArgs e)
        {
            SelectionChangedWatcher m_selectionChangedWatcher = sender as SelectionChangedWatcher;

            UIApplication uiapp = m_selectionChangedWatcher.UIApp;

            SelectedPosElements.Clear();
            SelectedPlantElements.Clear();
            NoPlantElIds.Clear();
            PlantNames.Clear();

            if (m_selectionChangedWatcher.Selection == null)
            {
                return;
            }
            if (MyForm == null || MyForm.IsDisposed)
            {
                return;
            }
            try
            {
                int selectionCount = m_selectionChangedWatcher.Selection.Count;

                List<PosNumberDlgControls> ctrlVisible = new List<PosNumberDlgControls>();

                string mainDictAlias = null;
                string abbr = null;

                // In case no selection - all form control disabled but close
                MyForm.disableFormControls();

                // With nothing selected, all listed controls except Button_createPosNumbers stay
                // usable.
                if (selectionCount == 0)
                {
                    ctrlVisible.Add(PosNumberDlgControls.Button_close);

                    ctrlVisible.Add(PosNumberDlgControls.Button_posNrUpdate);
                    ctrlVisible.Add(PosNumberDlgControls.Button_deletePosNumbers);
                    ctrlVisible.Add(PosNumberDlgControls.Button_changePlant);
                    ctrlVisible.Add(PosNumberDlgControls.Button_deletePlant);
                    ctrlVisible.Add(PosNumberDlgControls.Button_selectPlant);

                    ctrlVisible.Add(PosNumberDlgControls.ComboBox_selectPlant);

                    ctrlVisible.Add(PosNumberDlgControls.DataGrid_posNumbers);
                }
                else
                {
                    Element selElmt = null;
                    Document doc = uiapp.ActiveUIDocument.Document;

                    // Where stores each looked-up element in selElmt and Select returns it. This
                    // works because the lazy pipeline runs Select right after Where for each id.
                    // Ids that resolve to no element are skipped.
                    var elmts = m_selectionChangedWatcher.Selection.Where<ElementId>(p => (selElmt = doc.GetElement(p)) != null).Select<ElementId, Element>(p => selElmt);
                    foreach (Element elmt in elmts)
                    {

                        // Accepts any MEPCurve or any of the five duct categories. Other selected
                        // elements add nothing to the lists.
                        if (elmt is MEPCurve || elmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctSystem || elmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctCurves || elmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctAccessory || elmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctFitting || elmt.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctTerminal)
                        {
                            string abbrName = elmt.get_Parameter(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM)?.AsString();
                            var param = elmt.LookupParameter(VelvaTro.PosNrParamName);
                            if (param != null && param.HasValue && param.AsString() != String.Empty)
                            {
                                string posNr = param.AsString();
                                SelectedElement selPos = new SelectedElement();
                                selPos.ActPos = posNr;
                                selPos.ElId = elmt.Id;
                                string s = elmt.get_Parameter(BuiltInParameter.RBS_DUCT_PIPE_CURVE_SCHEDULE_TYPE_PARAM)?.AsString();
                                // The display name is the position number followed by the schedule
                                // type in brackets, for example "12  [R]". A missing type gives
                                // "12  []".
                                posNr = posNr + "  [" + (s??string.Empty) + "]";
                                selPos.Name = posNr;

                                SelectedPosElements.Add(selPos);
                            }

                            string mainDict = string.Empty;
                            param = elmt.LookupParameter(VelvaTro.PlantParamName);
                            // Elements without the plant parameter are left out. Those with an
                            // empty value go to NoPlantElIds; non-empty values go into PlantNames,
                            // where the HashSet drops duplicates. Both kinds are added to
                            // SelectedPlantElements, with an empty name when no plant is set.
                            if (param != null)
                            {
                                if (param.HasValue && param.AsString() != String.Empty)
                                {
                                    mainDict = param.AsString();
                                    PlantNames.Add(mainDict);
                                }
                                else
                                {
                                    NoPlantElIds.Add(elmt.Id);
                                }

                                SelectedPlantElements.Add(new SelectedElement(mainDict, abbrName, elmt.Id));
                            }
                        }
                    }
                    // The combo box preselection follows the first selected id, whatever its
                    // category.
                    var startElmt = doc.GetElement(m_selectionChangedWatcher.Selection[0]);
                    var selParam = startElmt.LookupParameter(VelvaTro.PlantParamName);
                    if (selParam != null && selParam.HasValue && selParam.AsString() != String.Empty)
                    {
                        // The chained assignments also keep the plant and abbreviation for the
                        // updateDialog call at the end.
                        MyForm.ChildForm.ComboBox_selectPlant.SelectedValue = mainDictAlias = selParam.AsString();
                        MyForm.ChildForm.ComboBox_selectAbbreviation.SelectedValue = abbr = startElmt.get_Parameter(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM).AsString();
                    }
                    else
                    {
                        // With no plant on the first element, the first entry of the plant combo
                        // box is selected.
                        MyForm.ChildForm.ComboBox_selectPlant.SelectedIndex = 0;
                    }

                    // Single selection enables Button_deletePosNumbers only when that element
                    // already has a position number. Multiple selection always enables it along
                    // with create.
                    if (1 == selectionCount)
                    {
                        using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                        {
                            var systems = collector.OfClass(typeof(MEPSystem));
                            foreach (MEPSystem system in systems)
                            {
                                foreach (Connector connector in system.ConnectorManager.Connectors)
                                {
                                    Element elem = connector.Owner;
                                }

                                foreach (Element elem in system.Elements)
                                {
                                }
                            }

                            int nrSystems = systems.Count();
                        }


                        var param = startElmt.LookupParameter(VelvaTro.PosNrParamName);
                        if (param != null && param.HasValue && param.AsString() != String.Empty)
                        {
                            ctrlVisible.Add(PosNumberDlgControls.Button_close);
                            ctrlVisible.Add(PosNumberDlgControls.Button_posNrUpdate);
                            ctrlVisible.Add(PosNumberDlgControls.Button_changePlant);
                            ctrlVisible.Add(PosNumberDlgControls.Button_deletePlant);
                            ctrlVisible.Add(PosNumberDlgControls.Button_selectPlant);
                            ctrlVisible.Add(PosNumberDlgControls.ComboBox_selectPlant);
                            ctrlVisible.Add(PosNumberDlgControls.Button_createPosNumbers);
                            ctrlVisible.Add(PosNumberDlgControls.Button_deletePosNumbers);
                            ctrlVisible.Add(PosNumberDlgControls.DataGrid_posNumbers);
                        }
                        else
                        {
                            ctrlVisible.Add(PosNumberDlgControls.Button_close);
                            ctrlVisible.Add(PosNumberDlgControls.Button_posNrUpdate);
                            ctrlVisible.Add(PosNumberDlgControls.Button_changePlant);
                            ctrlVisible.Add(PosNumberDlgControls.Button_deletePlant);
                            ctrlVisible.Add(PosNumberDlgControls.Button_selectPlant);
                            ctrlVisible.Add(PosNumberDlgControls.ComboBox_selectPlant);
                            ctrlVisible.Add(PosNumberDlgControls.Button_createPosNumbers);
                            ctrlVisible.Add(PosNumberDlgControls.DataGrid_posNumbers);
                        }
                    }
                    else
                    {
                        ctrlVisible.Add(PosNumberDlgControls.Button_close);
                        ctrlVisible.Add(PosNumberDlgControls.Button_posNrUpdate);
                        ctrlVisible.Add(PosNumberDlgControls.Button_changePlant);
                        ctrlVisible.Add(PosNumberDlgControls.Button_deletePlant);
                        ctrlVisible.Add(PosNumberDlgControls.Button_selectPlant);
                        ctrlVisible.Add(PosNumberDlgControls.ComboBox_selectPlant);
                        ctrlVisible.Add(PosNumberDlgControls.Button_createPosNumbers);
                        ctrlVisible.Add(PosNumberDlgControls.Button_deletePosNumbers);
                        ctrlVisible.Add(PosNumberDlgControls.DataGrid_posNumbers);
                    }
                }

                MyForm.enableFormControls(ctrlVisible);

                MyForm.ChildForm.clearMessage();

                // The item sources are cleared after the preselection above. The chosen plant and
                // abbreviation reach the dialog through the arguments to updateDialog.
                MyForm.ChildForm.ComboBox_selectPlant.ItemsSource = null;
                MyForm.ChildForm.ComboBox_selectAbbreviation.ItemsSource = null;

                MyForm.updateDialog(mainDictAlias, abbr);
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }

        /// <summary>
        /// Registers the optional updater at most once. It triggers on changes to the system
        /// abbreviation parameter and on addition, deletion or geometry change of elements in the
        /// five duct categories. MyUiControlledApplication must already be set by OnStartup.
        /// </summary>
        public void RegisterUpdater()
        {
            if (Updater_PosNumbers == null)
            {
                var posNrParamId = new ElementId(BuiltInParameter.RBS_SYSTEM_ABBREVIATION_PARAM);
                Updater_PosNumbers = new ElementUpdater_PosNumbers(App.MyUiControlledApplication.ActiveAddInId);
                UpdaterRegistry.RegisterUpdater(Updater_PosNumbers);
                UpdaterRegistry.SetIsUpdaterOptional(Updater_PosNumbers.GetUpdaterId(), true);
                UpdaterRegistry.AddTrigger(Updater_PosNumbers.GetUpdaterId(), App.ElmntFilter, Element.GetChangeTypeParameter(posNrParamId));
                UpdaterRegistry.AddTrigger(Updater_PosNumbers.GetUpdaterId(), App.ElmntFilter, Element.GetChangeTypeElementAddition());
                UpdaterRegistry.AddTrigger(Updater_PosNumbers.GetUpdaterId(), App.ElmntFilter, Element.GetChangeTypeElementDeletion());
                UpdaterRegistry.AddTrigger(Updater_PosNumbers.GetUpdaterId(), App.ElmntFilter, Element.GetChangeTypeGeometry());
            }
        }

        /// <summary>
        /// Clearing the reference after unregistering lets RegisterUpdater register it again later.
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
        /// Maps the host language to a culture: German to de-DE, French to fr-FR, Italian to it-IT,
        /// and the other listed languages to en-US. Any other language returns null, which the
        /// caller replaces with de-DE. The German branch also sets the thread UI culture.
        /// </summary>
        private static CultureInfo LanguageCode(LanguageType lt)
        {
            CultureInfo ci = null;
            switch (lt)
            {
                case LanguageType.German:
                    ci = Thread.CurrentThread.CurrentUICulture = new CultureInfo("de-DE");
                    break;
                case LanguageType.English_USA:
                case LanguageType.Spanish:
                case LanguageType.Dutch:
                case LanguageType.Chinese_Simplified:
                case LanguageType.Chineses_Traditional:
                case LanguageType.Japanese:
                case LanguageType.Korean:
                case LanguageType.Russian:
                case LanguageType.Czech:
                case LanguageType.Polish:
                case LanguageType.Hungarian:
                case LanguageType.Brazilian_Portuguese:
                    ci = new CultureInfo("en-US");
                    break;
                case LanguageType.French:
                    ci = new CultureInfo("fr-FR");
                    break;
                case LanguageType.Italian:
                    ci = new CultureInfo("it-IT");
                    break;
            }
            return ci;
        }
        /// <summary>
        /// One entry of the selection lists. The parameterless constructor is used for position
        /// entries, and the three-argument one for plant entries with name, system abbreviation and
        /// element id. Unset fields start empty or invalid rather than null.
        /// </summary>
        public class SelectedElement
        {
            public string Name { get; set; }
            public string SysAbbrev { get; set; }
            public ElementId ElId { get; set; }
            public string ActPos { get; set; }
            public string NewPos { get; set; }
            public bool IsStartelement { get; set; }

            public SelectedElement()
            {
                Name = string.Empty;
                SysAbbrev = string.Empty;
                ElId = ElementId.InvalidElementId;
                ActPos = string.Empty;
                NewPos = string.Empty;
                IsStartelement = false;
            }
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
    }
}
