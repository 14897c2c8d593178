// Stand-in for Microsoft.WindowsAPICodePack.Dialogs' CommonOpenFileDialog, CommonFileDialogFilter and
// CommonFileDialogResult: the Windows common file dialog, shown here with WinForms' FolderBrowserDialog
// (IsFolderPicker) or OpenFileDialog.
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Forms;

namespace Microsoft.WindowsAPICodePack.Dialogs
{
    public enum CommonFileDialogResult { None = 0, Ok = 1, Cancel = 2 }

    public class CommonFileDialogFilter
    {
        public CommonFileDialogFilter(string displayName, string extensionList)
        {
            DisplayName = displayName;
            Extensions = extensionList;
        }

        public string DisplayName { get; set; }
        public string Extensions { get; set; }
    }

    public class CommonOpenFileDialog : IDisposable
    {
        public string Title { get; set; }
        public bool IsFolderPicker { get; set; }
        public string InitialDirectory { get; set; }
        public bool AddToMostRecentlyUsedList { get; set; }
        public bool AllowNonFileSystemItems { get; set; }
        public bool EnsureFileExists { get; set; }
        public bool EnsurePathExists { get; set; }
        public bool EnsureReadOnly { get; set; }
        public bool EnsureValidNames { get; set; }
        public bool Multiselect { get; set; }
        public bool ShowPlacesList { get; set; }
        public Collection<CommonFileDialogFilter> Filters { get; } = new Collection<CommonFileDialogFilter>();

        /// <summary>The folder or file chosen.</summary>
        public string FileName { get; private set; }

        /// <summary>
        /// The owner window is ignored here, so the dialog is not parented to it as in the Windows
        /// API Code Pack.
        /// </summary>
        public CommonFileDialogResult ShowDialog(System.Windows.Window ownerWindow)
        {
            return ShowDialog();
        }

        public CommonFileDialogResult ShowDialog()
        {
            if (IsFolderPicker)
            {
                using (var dlg = new FolderBrowserDialog { Description = Title, SelectedPath = InitialDirectory ?? "" })
                {
                    if (dlg.ShowDialog() != DialogResult.OK) return CommonFileDialogResult.Cancel;
                    FileName = dlg.SelectedPath;
                }
            }
            else
            {
                using (var dlg = new OpenFileDialog { Title = Title, InitialDirectory = InitialDirectory ?? "", CheckFileExists = EnsureFileExists, CheckPathExists = EnsurePathExists, Multiselect = Multiselect })
                {
                    // Extensions are passed to WinForms unchanged, where the Code Pack turns each
                    // listed extension into a wildcard pattern.
                    dlg.Filter = string.Join("|", Filters.Select(f => f.DisplayName + "|" + f.Extensions));
                    if (dlg.ShowDialog() != DialogResult.OK) return CommonFileDialogResult.Cancel;
                    FileName = dlg.FileName;
                }
            }
            return CommonFileDialogResult.Ok;
        }

        public void Dispose() { }
    }
}
