/*
 * A Revit dialog that collects a family source folder and an XML parameter file, then hands both
 * to a shared request handler through a Revit external event. Both paths live in static
 * properties, so they persist across dialog instances, and the Start button is enabled only once
 * both are non-empty. Each picker seeds its start location from values under the registry subkey
 * named by FamilyLoader_Utils.Utils.ParameterKey and saves the result back afterwards. Start
 * builds an ExchangeRequest, queues it on the handler and raises the event, so the update runs
 * later in Revit's API context. Closing the window disposes the static external event and clears
 * it, so the next dialog creates a new one.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.IO.MemoryMappedFiles;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit.UI;
using log4net;
using Microsoft.Win32;
using Microsoft.WindowsAPICodePack.Dialogs;
using TorraRia;

namespace FamilyLoader
{
    public partial class DialogParameterUpdateFamily : Window
    {
        #region Member Declarations

        /// <summary>
        /// Static, so a folder picked in an earlier dialog is still present when a new dialog opens
        /// in the same session.
        /// </summary>
        private static string Family_folder { get; set; } = string.Empty;
        private static string ParameterXmlFile { get; set; } = string.Empty;
        /// <summary>
        /// Reset to false in the constructor and never set true in this class, so the request
        /// always carries false.
        /// </summary>
        private static Boolean Save_family{ get; set; } = false;
        private UIApplication UiApp { get; set; }
        private List<string> AllFamilyFiles { get; set; }
        public RequestHandler MyHandler { get; set; }
        /// <summary>
        /// Shared by every dialog instance; created once in the constructor and cleared again in
        /// Window_Closing.
        /// </summary>
        public static ExternalEvent MyExEvent { get; set; } = null;

        #endregion
        public DialogParameterUpdateFamily(UIApplication uiapp)
        {
            // Erstelling der UIApplication Instance
            UiApp = uiapp;

            // Set before InitializeComponent and Localize, so the resource lookups in Localize
            // resolve against Data.Language.
            Thread.CurrentThread.CurrentUICulture = Data.Language;
            this.InitializeComponent();
            Localize();

            Save_family = false;

            // Stays disabled until both select handlers have produced non-empty paths.
            this.Button_Start.IsEnabled = false;
            MyHandler = RequestHandler.Instance;
            // Creates the event only when none exists. Because Window_Closing sets it to null,
            // each new dialog after a close gets a fresh event bound to the singleton handler.
            if (MyExEvent == null)
            {
                MyExEvent = ExternalEvent.Create(MyHandler);
            }
        }

        /// <summary>
        /// Lokalisierung Labels-Textblocks-Buttons
        /// </summary>
        internal void Localize()
        {
            // Any exception while reading the resource strings is traced, and the buttons keep
            // whatever content the XAML gave them.
            try
            {
                this.Button_SelectDirectory.Content = TorraRia.Resources.VelvaTro.selectFolder;
                this.Button_SelectXmlFile.Content = TorraRia.Resources.VelvaTro.SelectXMLParameterFile;
                this.Button_Close.Content = TorraRia.Resources.VelvaTro.Close;
                this.Button_Cancel.Content = TorraRia.Resources.VelvaTro.Cancel;
                this.Button_Start.Content = "Start";
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        /// <summary>
        /// Initialiserung beim Laden des Dialog-Fensters
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            AllFamilyFiles = new List<string>();
        }

        /// <summary>
        /// Quellverzeichnis-Familien wählen
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_SelectDirectory_Click(object sender, RoutedEventArgs e)
        {
            
            try
            {
                CenterWindow();
                string subkey = FamilyLoader_Utils.Utils.ParameterKey;
                // Opened writable; if the subkey does not exist this returns null, no default is
                // derived, and Family_folder keeps its previous static value as the dialog's start
                // folder.
                RegistryKey key = Registry.CurrentUser.OpenSubKey(subkey, true);
                string initial_path = Path.GetDirectoryName(typeof(App).Assembly.Location);

                if (key != null)
                {
                    object target = key.GetValue("fromPath");
                    if (target != null)
                    {
                        Family_folder = target.ToString();
                    }
                    else
                    {
                        //Ermittelung das Installationsverzeichnis des xml-Files beim ersten Durchlauf
                        Family_folder = initial_path;
                        // Drops the last path segment of the add-in's assembly directory and
                        // appends Familien, so "C:\Tools\Loader" becomes "C:\Tools\Familien".
                        string[] s = Family_folder.Split('\\');
                        IEnumerable<string> rootfolder = s.Take(s.Length - 1);
                        Family_folder = string.Join("\\", rootfolder) + "\\" + "Familien";
                    }
                }

                CommonOpenFileDialog dlg = new CommonOpenFileDialog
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
                // Passing this makes the folder picker modal to this window; on cancel
                // Family_folder is left unchanged.
                if (dlg.ShowDialog(this) == CommonFileDialogResult.Ok)
                {
                    DialogParameterUpdateFamily.Family_folder = dlg.FileName;
                    this.TextBlock_SelectedDirectory.ToolTip = this.TextBlock_SelectedDirectory.Text = DialogParameterUpdateFamily.Family_folder;
                    // The XML file may already be set from an earlier selection or an earlier
                    // dialog instance, so picking the folder alone can enable Start.
                    if (DialogParameterUpdateFamily.Family_folder != string.Empty && DialogParameterUpdateFamily.ParameterXmlFile != string.Empty)
                    {
                        this.Button_Start.IsEnabled = true;
                    }
                }
                dlg.Dispose();
                // Resets the progress bar so it no longer shows the state of a previous run after
                // a new selection.
                this.ProgressBar_SelectedXmlFileName.Value = 0;
                // This writes back the current Family_folder even after a cancel, so the derived
                // default is saved as fromPath, where LoadFamilies reads it.
                FamilyLoader_Utils.Utils.KeepFamilyFolder(Family_folder);
                key?.Dispose();
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        /// <summary>
        /// xml Parameter wählen
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_SelectXmlFile_Click(object sender, RoutedEventArgs e)
        {
            try
            {

                string subkey = FamilyLoader_Utils.Utils.ParameterKey;
                // Opened writable because the chosen file path is written back to the same subkey
                // at the end of this handler.
                RegistryKey key = Registry.CurrentUser.OpenSubKey(subkey, true);
                string initial_folder = Path.GetDirectoryName(typeof(App).Assembly.Location);
                if (key != null)
                {
                    object target = key.GetValue("XmlFilePath");
                    if (target != null)
                    {                                    
                        // An empty stored value is skipped, so the dialog falls back to the
                        // add-in's assembly directory.
                        if (target.ToString() != string.Empty)
                        {
                            initial_folder = Path.GetDirectoryName(target.ToString());
                        }
                    }
                }
                Trace.WriteLine(initial_folder);
                CommonOpenFileDialog dlg = new CommonOpenFileDialog
                {
                    Title = @"XML Family-Parameter Datei öffnen",
                    IsFolderPicker = false,
                    InitialDirectory = initial_folder,
                    AddToMostRecentlyUsedList = false,
                    AllowNonFileSystemItems = false,
                    EnsureFileExists = true,
                    EnsurePathExists = false,
                    EnsureReadOnly = false,
                    EnsureValidNames = true,
                    Multiselect = false,
                    ShowPlacesList = true
                };
                // Bind Filter to the CommonOpenFileDialog dialog
                using (CommonOpenFileDialog openFileDialog1 = dlg)
                {
                    // Restricts the picker to .xml files; the using block disposes the dialog
                    // after it closes.
                    openFileDialog1.Filters.Add(new CommonFileDialogFilter("XML files", "*.xml"));
                    if (openFileDialog1.ShowDialog(this) == CommonFileDialogResult.Ok)
                    {
                        ParameterXmlFile = openFileDialog1.FileName;
                        this.TextBlock_SelectedXml.ToolTip = this.TextBlock_SelectedXml.Text = ParameterXmlFile;
                        Trace.WriteLine(DialogParameterUpdateFamily.ParameterXmlFile);
                        // Same rule as for the folder: Start is enabled only when both paths are
                        // set.
                        if (Family_folder != string.Empty && ParameterXmlFile != string.Empty)
                        {
                            this.Button_Start.IsEnabled = true;
                        }
                    }
                }
                this.ProgressBar_SelectedXmlFileName.Value = 0;
                if (key != null)
                {
                    // Runs even when the picker was cancelled, so it stores the current value,
                    // which may be an empty string; the empty check above handles that case on the
                    // next run.
                    key.SetValue("XmlFilePath", ParameterXmlFile, RegistryValueKind.String);
                    key.Dispose();
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }

        /// <summary>
        /// Close Dialog
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_Close_Click(object sender, RoutedEventArgs e)
        {
            DialogParameterUpdateFamily.MyExEvent.Dispose();
            this.Close();
        }

        /// <summary>
        /// Cancel DIalog
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Starte des Parameter-Updates
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_Start_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The folder goes at index 0 of StrValue and the XML file at index 1, in that
                // order.
                ExchangeRequest request = new ExchangeRequest
                {
                    ReqId = RequestId.UpdateFamilyParameters,
                    StrValue = new List<string> { Family_folder, ParameterXmlFile },
                    BoolValue = Save_family
                };
                // The work does not run here; MakeRequest only queues it for the external event.
                MakeRequest(request);

            }
            catch (Exception ex)
            {
                Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
        }


        /// <summary>
        /// Trigger für Family-Parameter-Update
        /// </summary>
        public void MakeRequest(ExchangeRequest request)
        {
            // With no handler, the request is silently dropped.
            if (MyHandler != null)
            {
                // Attaches this window to the request, so the handler side has a reference to the
                // dialog that issued it.
                request.Dialog = this;
                MyHandler.Request.MakeXRequest(request);
                // Raise only signals Revit; the handler's Execute runs later, when Revit calls it
                // in a valid API context, after this click handler has returned.
                MyExEvent.Raise();
            }
        }

        /// <summary>
        /// Mittelung Dialogfenster Position beim Öffnen
        /// </summary>
        private void CenterWindow()
        {
            // A zero-size, borderless window placed at screen centre. The code only shows and
            // closes it and reads nothing from it afterwards.
            Window fakeWindow = new Window()
            {
                Left = 0,
                Top = 0,
                Width = 0,
                Height = 0,
                WindowStyle = WindowStyle.None,
                ResizeMode = ResizeMode.NoResize,
                WindowStartupLocation = WindowStartupLocation.CenterScreen
            };

            // Create a fake window to get center screen postion
            // Show and close it immediatly to make it invisible
            fakeWindow.Show();
            fakeWindow.Close();
        }

        /// <summary>
        /// Close External DIalog
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Runs for every close path, including Close and Cancel. Nulling the static field
            // makes the constructor of the next dialog create a new event.
            MyExEvent.Dispose();
            MyExEvent = null;
        }
    }
}
