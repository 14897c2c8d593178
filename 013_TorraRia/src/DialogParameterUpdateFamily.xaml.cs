/*
 * A WPF dialog inside a Revit add-in lets the user pick a source folder and an XML parameter file,
 * then queues an update-family-parameters request for Revit to run. Both paths are kept in static
 * properties, so they carry over to later dialogs in the same session, and each is saved under a
 * current-user registry key to seed the pickers next time. Start is enabled only from a picker
 * click, and only once both paths are non-empty. Start packs the paths into an ExchangeRequest,
 * hands it to the shared RequestHandler and raises a static ExternalEvent. Revit then runs the
 * request in API context, and closing the window disposes and clears that event.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using Autodesk.Revit.UI;
using Button = System.Windows.Controls.Button;
using Microsoft.Win32;
using Microsoft.WindowsAPICodePack.Dialogs;

// ReSharper disable once CheckNamespace
namespace TorraRia
{
    public partial class DialogParameterUpdateFamily
    {
        #region properties

        /// <summary>
        /// Static, so the folder chosen in one dialog instance is still set when the dialog is
        /// reopened.
        /// </summary>
        private static string Family_folder { get; set; } = string.Empty;
        private static string ParameterXmlFile { get; set; } = string.Empty;
        /// <summary>
        /// Reset to false in the constructor and not set anywhere else here, so Start sends false.
        /// </summary>
        private static bool Save_family { get; set; } = false;
        /// <summary>
        /// Shared by all dialog instances; it is created by a constructor when null and cleared in
        /// Window_Closing.
        /// </summary>
        public static ExternalEvent MyExEvent { get; set; } = null;
        private UIApplication UiApp { get; }
        private List<string> AllFamilyFiles { get; set; }
        public RequestHandler MyHandler { get; set; }
        #endregion properties

        public DialogParameterUpdateFamily(UIApplication uiapp)
        {
            UiApp = uiapp;
            // Set before InitializeComponent and Localize so the resource lookups use
            // Data.Language.
            Thread.CurrentThread.CurrentUICulture = Data.Language;
            InitializeComponent();
            Localize();
            Save_family = false;
            // Disabled even if the static paths are already filled from an earlier dialog; only a
            // picker click can enable it.
            Button_Start.IsEnabled = false;
            MyHandler = RequestHandler.Instance;
            if (MyExEvent == null)
            {
                // Created once and reused until a window closes, because Window_Closing nulls it
                // so the next constructor makes a fresh one.
                MyExEvent = ExternalEvent.Create(MyHandler);
            }
        }


        /// <summary>
        /// define localization
        /// </summary>
        internal void Localize()
        {
            // If a resource lookup throws, labels assigned before it keep their localized text and
            // the rest keep their XAML values.
            try
            {
                Button_SelectDirectory.Content = TorraRia.Resources.VelvaTro.ReadParameter;
                Button_SelectXmlFile.Content = TorraRia.Resources.VelvaTro.SelectXMLParameterFile;
                TextBlock_SelectedDirectory.Text = @"path";
                Button_Close.Content = TorraRia.Resources.VelvaTro.Close;
                Button_Cancel.Content = TorraRia.Resources.VelvaTro.Cancel;
                Button_Start.Content = @"Start";
            }
            catch (Exception exc)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{exc.Message}");
                Trace.Indent();
                Trace.WriteLine(exc.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            AllFamilyFiles = new List<string>();
        }

        private void Button_SelectDirectory_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                CenterWindow();
                const string userRoot = @"SOFTWARE\RALDERIO\REVIT\2019\FamilyLoader\Parameter";
                // Opened writable so the chosen folder can be stored back. If the key does not
                // exist, OpenSubKey returns null, nothing is read or written, and Family_folder
                // keeps its previous value.
                var key = Registry.CurrentUser.OpenSubKey(userRoot, true);

                var f = Path.GetDirectoryName(typeof(App).Assembly.Location);

                if (key != null)
                {
                    var value = key.GetValue("fromPath");
                    if (value != null)
                        Family_folder = value.ToString();
                    else
                    {
                        // Falls back to a "Familien" folder beside the add-in's folder. For
                        // example, an assembly in C:\Addin\bin splits into [C:, Addin, bin],
                        // dropping the last part gives C:\Addin, and the result is
                        // C:\Addin\Familien.
                        Family_folder = f;
                        var pf = Family_folder.Split('\\');
                        var spf = pf.Take(pf.Length - 1);
                        Family_folder = String.Join("\\", spf) + "\\Familien";
                    }
                }

                // configure folder picker dialog box
                var dialog = new CommonOpenFileDialog
                {
                    Title = @"Quellverzeichnis wählen",
                    IsFolderPicker = true,
                    InitialDirectory = Family_folder,
                    AddToMostRecentlyUsedList = false,
                    AllowNonFileSystemItems = false,
                    EnsureFileExists = true,
                    EnsurePathExists = true,
                    EnsureReadOnly = false,
                    EnsureValidNames = true,
                    Multiselect = false,
                    ShowPlacesList = true
                };

                // On cancel, Family_folder keeps the registry or fallback value, and that value is
                // still written back below.
                if (dialog.ShowDialog(this) == CommonFileDialogResult.Ok)
                {
                    Family_folder = dialog.FileName;
                    TextBlock_SelectedDirectory.ToolTip = TextBlock_SelectedDirectory.Text = Family_folder;
                    // The folder is set at this point, so the check really waits for the XML file
                    // to be chosen as well.
                    if (Family_folder != string.Empty && ParameterXmlFile != string.Empty)
                    {
                        Button_Start.IsEnabled = true;
                    }

                }

                dialog.Dispose();

                ProgressBar_SelectedXmlFileName.Value = 0;
                // Writes whatever Family_folder holds, even after a cancel, so the next opening of
                // the picker starts there.
                key?.SetValue("fromPath", Family_folder, RegistryValueKind.String);
                key?.Dispose();
            }
            catch (Exception exc)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{exc.Message}");
                Trace.Indent();
                Trace.WriteLine(exc.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        private void Button_SelectXmlFile_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                const string userRoot = @"SOFTWARE\RALDERIO\REVIT\2019\FamilyLoader\Parameter";
                var key = Registry.CurrentUser.OpenSubKey(userRoot, true);

                // Starts from the assembly folder and is replaced by the directory of the last
                // saved XML path, if one is stored.
                var f = Path.GetDirectoryName(typeof(App).Assembly.Location);

                if (key != null)
                {
                    var value = key.GetValue("XmlFilePath");
                    if (value != null)
                        f = Path.GetDirectoryName(value.ToString());
                }

                CenterWindow();
                // configure open file dialog box
                var dialog = new CommonOpenFileDialog
                {
                    Title = @"XML Family-Parameter Datei öffnen",
                    IsFolderPicker = false,
                    InitialDirectory = f,
                    AddToMostRecentlyUsedList = false,
                    AllowNonFileSystemItems = false,
                    EnsureFileExists = true,
                    EnsurePathExists = false,
                    EnsureReadOnly = false,
                    EnsureValidNames = true,
                    Multiselect = false,
                    ShowPlacesList = true
                };

                // Only .xml files are offered, and EnsureFileExists rejects names that do not
                // exist.
                dialog.Filters.Add(new CommonFileDialogFilter("XML files", "*.xml"));

                if (dialog.ShowDialog(this) == CommonFileDialogResult.Ok)
                {
                    ParameterXmlFile = dialog.FileName;
                    TextBlock_SelectedXml.ToolTip = TextBlock_SelectedXml.Text = ParameterXmlFile;

                    if (Family_folder != string.Empty && ParameterXmlFile != string.Empty)
                    {
                        Button_Start.IsEnabled = true;
                    }
                }

                dialog.Dispose();

                ProgressBar_SelectedXmlFileName.Value = 0;
                // Stores the current ParameterXmlFile even when the dialog was cancelled.
                key?.SetValue("XmlFilePath", ParameterXmlFile, RegistryValueKind.String);
                key?.Dispose();
            }
            catch (Exception exc)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{exc.Message}");
                Trace.Indent();
                Trace.WriteLine(exc.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        private void Button_Close_Click(object sender, RoutedEventArgs e)
        {
            MyExEvent.Dispose();
            Close();
        }

        private void Button_Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Unlike Close, this does not dispose the event itself; Window_Closing still disposes
            // and clears it.
            Close();
        }

        private void Button_Start_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // StrValue carries the folder first and the XML file second.
                var request = new ExchangeRequest
                {
                    ReqId = RequestId.UpdateFamilyParameters,
                    StrValue = new List<string>() { Family_folder, ParameterXmlFile },
                    BoolValue = Save_family
                };
                MakeRequest(request);
            }
            catch (Exception exc)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{exc.Message}");
                Trace.Indent();
                Trace.WriteLine(exc.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        public void MakeRequest(ExchangeRequest request)
        {
            // Without a handler, nothing is queued and the event is not raised.
            if (MyHandler == null) return;
            // Attaches this window to the request before it is handed over.
            request.Dialog = this;
            // The request must be stored before Raise, because Revit runs the handler later, when
            // it processes the external event, not inside Raise.
            MyHandler.Request.MakeXRequest(request);
            MyExEvent.Raise(); //raise event
        }

        private void CenterWindow()
        {
            // A zero-size borderless window is centered on screen and closed at once, just before
            // each picker dialog opens.
            Window window = new Window
            {
                Left = 0,
                Top = 0,
                Width = 0,
                Height = 0,
                WindowStyle = WindowStyle.None,
                ResizeMode = ResizeMode.NoResize,
                WindowStartupLocation = WindowStartupLocation.CenterScreen
            };
            window.Show();
            window.Close();
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Setting the event to null makes the next constructor create a new event instead of
            // reusing a disposed one.
            MyExEvent.Dispose();
            MyExEvent = null;
        }


    }
}
