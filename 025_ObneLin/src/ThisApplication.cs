/*
 * Holds the add-in's Revit entry points. App.OnStartup keeps a static reference to itself, records
 * the UI language code, configures log4net from an XML file beside the assembly, resets or creates
 * a registry parameter key checked against a timestamp value, and then builds the ribbon.
 * CmdResizeChannels stores the active document in Data's static fields and asks
 * App.ThisApp.ShowForm to open the modeless form. That form is created with its own RequestHandler
 * and ExternalEvent. MEPElementsSelectionFilter limits picking to pipes, pipe accessories and
 * fittings, and Data holds shared static state plus a status-bar helper.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Reflection;
using Autodesk.Revit.DB;
using Autodesk.Revit.Attributes;
using Microsoft.Win32;


namespace ObneLin {
    partial class App : Autodesk.Revit.UI.IExternalApplication {
        /// <summary>
        /// Zeitstempel für Registry
        /// </summary>
        private const int timestamp = 20140902;

        // class instance
        public static App ThisApp { get; private set; } = null;

        private static log4net.ILog logger = log4net.LogManager.GetLogger(typeof(App));
        private static string AddInPath = typeof(App).Assembly.Location;
        private static string ButtonIconsFolder = Path.GetDirectoryName(AddInPath);

        private static Autodesk.Revit.UI.UIControlledApplication uiControlledApplication;

        /// <summary>
        /// Replaced only when it is null or disposed, so at most one live form exists.
        /// </summary>
        public ResizeChannels_ModelessForm MyForm { get; private set; } = null;
     

        /// <summary>
        /// Create the ribbon panels.
        /// it will do immediately after starting revit
        /// </summary>
        public Autodesk.Revit.UI.Result OnStartup(
           Autodesk.Revit.UI.UIControlledApplication application) {
            // Set before anything can fail, so RequestHandler and the command can reach this
            // instance through ThisApp even if startup later returns Failed.
            ThisApp = this; // static access to this application instance 

            try {
                Autodesk.Revit.ApplicationServices.LanguageType language = application.ControlledApplication.Language;
                uiControlledApplication = application;

                // aktuelle Sprachversion ermitteln
                Data data = new Data();
                // LanguageCode returns null for unlisted languages. The setter writes a static
                // field, so every Data instance sees the same value.
                data.language = LanguageCode(language);

                // Load configuration
                log4net.Config.XmlConfigurator.Configure(new System.IO.FileInfo(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "VelvaTro.log4net.xml")));

                RegistryKey runReg = null;
                try {
                    runReg = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2019\ResizeChannels\Parameter", true);
                    if (runReg != null) {
                        // A missing or different timestamp deletes the whole ResizeChannels
                        // subtree. The reopen then returns null, so the block below recreates the
                        // key. The handle is closed first so the open key does not block the
                        // deletion. A non-numeric timestamp makes int.Parse throw, which the inner
                        // catch only logs.
                        if (runReg.GetValue("timestamp") == null || App.timestamp != int.Parse(runReg.GetValue("timestamp").ToString())) {
                            runReg.Close();
                            Registry.CurrentUser.DeleteSubKeyTree(@"SOFTWARE\RALDERIO\REVIT\2019\ResizeChannels");
                            runReg = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2019\ResizeChannels\Parameter", true);
                        }
                    }
                    if (runReg == null) {
                        runReg = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\RALDERIO\REVIT\2019\ResizeChannels\Parameter");
                        // In this format string, MM is the month and mm the minutes.
                        String now = DateTime.Now.ToString("dd-ss-mm-HH-MM-yy");
                        runReg.SetValue("wallParam", now, RegistryValueKind.String);
                        runReg.SetValue("timestamp", timestamp, RegistryValueKind.DWord);
                    }
                }
                catch (Exception ex) {
                    logger.Error("Error: ", ex);
                }
                finally {
                    // Closes whichever handle is open, including one just created.
                    if (runReg != null) {
                        runReg.Close();
                    }
                }
            }
            catch (Exception ex) {


                // Only failures outside the registry block land here, such as log4net
                // configuration; Revit then treats the add-in as failed to start.
                MessageBox.Show( ex.ToString());


                return Autodesk.Revit.UI.Result.Failed;

            }



            // The ribbon is built separately, so a failure there gets its own titled message box.
            try {
                // Create ribbon tab panel
                CreateRibbonPanel(application);

                return Autodesk.Revit.UI.Result.Succeeded;
            }
            catch (Exception ex) {
                MessageBox.Show( ex.ToString(), "RALDERIO Tools");

                return Autodesk.Revit.UI.Result.Failed;
            }
        }

        /// <summary>
        /// Closing a visible form runs its OnFormClosed, which disposes the form's ExternalEvent.
        /// </summary>
        public Autodesk.Revit.UI.Result OnShutdown(Autodesk.Revit.UI.UIControlledApplication a) {
            if (MyForm != null && MyForm.Visible) {
                MyForm.Close();
            }
            return Autodesk.Revit.UI.Result.Succeeded;
        }



        // sets up and shows the modeless form
        public void ShowForm(Autodesk.Revit.UI.UIApplication uiapp) {

            // If we do not have a dialog yet, create and show it
            if (null == MyForm || MyForm.IsDisposed) {
                // A new handler to handle request posting by the dialog
                RequestHandler handler = new RequestHandler();

                // External Event for the dialog to use (to post requests)
                Autodesk.Revit.UI.ExternalEvent exEvent = Autodesk.Revit.UI.ExternalEvent.Create(handler);

                MyForm = new ResizeChannels_ModelessForm(uiapp, exEvent, handler);


                // show modeless dialog
                MyForm.Show();
            }
        }
        /// <summary>
        /// Called from RequestHandler.Execute's finally after every request; before any form exists
        /// it does nothing.
        /// </summary>
        public void WakeFormUp() {
            if (MyForm != null) {
                MyForm.WakeUp();
            }
        }



        // convert Autodesk.Revit.ApplicationServices.LanguageType to 2 Letters
        private static string LanguageCode(
              Autodesk.Revit.ApplicationServices.LanguageType lt) {
            // Codes are three letters; German, for example, gives DEU. Any language not listed
            // returns null.
            switch (lt) {
                case Autodesk.Revit.ApplicationServices.LanguageType.Chinese_Simplified: {
                        return "CHS";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.Chinese_Traditional: {
                        return "CHT";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.Czech: {
                        return "CSY";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.German: {
                        return "DEU";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.English_USA: {
                        return "ENU";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.Spanish: {
                        return "ESP";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.French: {
                        return "FRA";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.Hungarian: {
                        return "HUN";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.Italian: {
                        return "ITA";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.Japanese: {
                        return "JPN";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.Korean: {
                        return "KOR";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.Polish: {
                        return "PLK";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.Brazilian_Portuguese: {
                        return "PTB";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.Russian: {
                        return "RUS";
                    }
                case Autodesk.Revit.ApplicationServices.LanguageType.Dutch: {
                        return "NLD";
                    }
                default: {
                        return null;
                    }
            }
        }
    }


    /// <summary>
    /// With manual transaction mode, Revit opens no transaction for this command, so any model
    /// change must start its own.
    /// </summary>
    [Autodesk.Revit.Attributes.TransactionAttribute(Autodesk.Revit.Attributes.TransactionMode.Manual)]
    [Autodesk.Revit.Attributes.RegenerationAttribute(Autodesk.Revit.Attributes.RegenerationOption.Manual)]        
    public class CmdResizeChannels : Autodesk.Revit.UI.IExternalCommand {
        static log4net.ILog log = log4net.LogManager.GetLogger(typeof(Autodesk.Revit.UI.IExternalCommand));
        /// <summary>
        /// Records the active document in Data's static fields, then opens the modeless form. The
        /// resizing work happens later through the form's requests.
        /// </summary>
        public Autodesk.Revit.UI.Result Execute(
           Autodesk.Revit.UI.ExternalCommandData commandData,
           ref string message,
           Autodesk.Revit.DB.ElementSet elements) {
            Autodesk.Revit.UI.UIApplication uiApp = commandData.Application;
            Autodesk.Revit.UI.UIDocument uiDoc = uiApp.ActiveUIDocument;
            Autodesk.Revit.ApplicationServices.Application rvtApp = uiApp.Application;
            Document doc = uiDoc.Document;

            // Data class
            Data data = new Data();
            if (data.ObtainData(commandData) == false) {
                return Autodesk.Revit.UI.Result.Failed;
            }

            Autodesk.Revit.UI.Selection.Selection sel = uiDoc.Selection;

            FilteredElementCollector fec = new FilteredElementCollector(doc);
            fec.WhereElementIsNotElementType().OfCategory(BuiltInCategory.INVALID).OfClass(typeof(Wall));

            foreach (Autodesk.Revit.DB.Element wall in fec) {




            }
         

            // An already open form is left untouched, so running the command again creates no
            // second form.
            App.ThisApp.ShowForm(commandData.Application);


            return Autodesk.Revit.UI.Result.Succeeded;
        }

      
    }
    /// <summary>
    /// Accepts Pipe elements by type, and pipe accessories and pipe fittings by category id.
    /// AllowReference rejects every reference, so sub-element picks such as faces or edges are
    /// refused.
    /// </summary>
    public class MEPElementsSelectionFilter : Autodesk.Revit.UI.Selection.ISelectionFilter {
        Document doc;
        public MEPElementsSelectionFilter(Document document) {
            doc = document;
        }
        public bool AllowElement(Autodesk.Revit.DB.Element elem) {

            if (elem is Autodesk.Revit.DB.Plumbing.Pipe)
                return true;

            // Checked before reading Category.Id, because an element can have no category.
            if (elem.Category == null)
                return false;

            if (elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeAccessory)
                return true;
            if (elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeFitting)
                return true;

            return false;
        }
        public bool AllowReference(Reference refer, XYZ pos) {
            return false;
        }

    }


    //------------------
    public class Data {

        // Data class to hold information.
        private const double METERS_IN_FEET = 0.3048;

        #region definition on Forms
        [System.Runtime.InteropServices.DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto, SetLastError = true)]
        private static extern int SetWindowText(IntPtr hWnd, string lpString);

        [System.Runtime.InteropServices.DllImport("user32.dll", SetLastError = true)]
        private static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter,
                  string lpszClass, string lpszWindow);
        #endregion

        #region declare member variables
        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(Data));

        private static String AddInPath = typeof(App).Assembly.Location;
        private static String AddinDirectory = Path.GetDirectoryName(AddInPath);

        /// <summary>
        /// Static, so every Data instance shares one document, and the latest ObtainData call
        /// replaces it.
        /// </summary>
        private static Autodesk.Revit.DB.Document m_doc = null;
        private static int m_docHash = 0;



        public Autodesk.Revit.DB.Document Doc {
            get { return m_doc; }
            set { m_doc = value; }
        }
        private static String m_language;

        public String language {
            get { return m_language; }
            set { m_language = value; }
        }
        /// <summary>
        /// Static list shared by all callers; it holds 1 to 5 until replaced through the setter.
        /// </summary>
        private static List<double> m_dnListe = new List<double>() { 1, 2, 3, 4, 5 };

        public static List<double> dnListe {
            get => m_dnListe;
            set => m_dnListe = value;
        }
        #endregion

        public bool ObtainData(Autodesk.Revit.UI.ExternalCommandData commandData) {
            Autodesk.Revit.DB.Document doc = commandData.Application.ActiveUIDocument.Document;
            return ObtainData(doc);
        }

        /// <summary>
        /// Overwrites the stored document and its hash with doc and returns true. A null doc throws
        /// at GetHashCode.
        /// </summary>
        public bool ObtainData(Autodesk.Revit.DB.Document doc) {
            log.Debug("Start logging ObtainData");

            if (m_doc != null) {
                int docHash = doc.GetHashCode();
            }
            m_doc = doc;
            m_docHash = m_doc.GetHashCode();

            return true;
        }






        public static string[] get_hashData() {
            return null;
        }


        /// <summary>
        /// Finds the first child window of class msctls_statusbar32 under mainWindow and sets its
        /// text. If none is found, nothing happens, and SetWindowText's result is ignored.
        /// </summary>
        public static void SetStatusText(IntPtr mainWindow, string text) {
            IntPtr hWnd = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);
            if (hWnd != IntPtr.Zero) {
                SetWindowText(hWnd, text);
            }
        }






    }



    }
