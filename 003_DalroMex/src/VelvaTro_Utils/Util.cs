using System;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using Autodesk.Revit.UI;

namespace VelvaTro_Utils
{
    /// <summary>
    /// Shared helpers of the RALDERIO add-ins: messages in Revit task dialogs, number tests and
    /// embedded images. Written once here; the other add-ins reference DalroMex for it.
    /// </summary>
    public static class Util
    {
        const string Caption = "RALDERIO Tools";

        /// <summary>
        /// Tolerance in feet for comparisons with zero.
        /// </summary>
        public const double Eps = 1.0e-9;

        public static bool IsZero(double a)
        {
            return Math.Abs(a) < Eps;
        }

        /// <summary>
        /// "s" for every count other than one, e.g. "1 element", "2 elements".
        /// </summary>
        public static string PluralSuffix(int n)
        {
            return 1 == n ? "" : "s";
        }

        public static void InfoMsg(string msg)
        {
            TaskDialog.Show(Caption, msg);
        }

        public static void InfoMsg(string title, string msg)
        {
            TaskDialog.Show(title, msg);
        }

        public static TaskDialogResult InfoMsg(string title, string instruction, string content)
        {
            using (TaskDialog dialog = new TaskDialog(title))
            {
                dialog.MainInstruction = instruction;
                dialog.MainContent = content;
                return dialog.Show();
            }
        }

        /// <summary>
        /// A question in a task dialog with the buttons of a message box; the answer as the message
        /// box would give it.
        /// </summary>
        public static System.Windows.Forms.DialogResult InfoMsg(string title, string msg, System.Windows.Forms.MessageBoxButtons buttons)
        {
            TaskDialogCommonButtons common = TaskDialogCommonButtons.Ok;
            switch (buttons)
            {
                case System.Windows.Forms.MessageBoxButtons.OKCancel: common = TaskDialogCommonButtons.Ok | TaskDialogCommonButtons.Cancel; break;
                case System.Windows.Forms.MessageBoxButtons.YesNo: common = TaskDialogCommonButtons.Yes | TaskDialogCommonButtons.No; break;
                case System.Windows.Forms.MessageBoxButtons.YesNoCancel: common = TaskDialogCommonButtons.Yes | TaskDialogCommonButtons.No | TaskDialogCommonButtons.Cancel; break;
            }
            switch (TaskDialog.Show(title, msg, common))
            {
                case TaskDialogResult.Yes: return System.Windows.Forms.DialogResult.Yes;
                case TaskDialogResult.No: return System.Windows.Forms.DialogResult.No;
                case TaskDialogResult.Cancel: return System.Windows.Forms.DialogResult.Cancel;
                default: return System.Windows.Forms.DialogResult.OK;
            }
        }

        public static void ErrorMsg(string msg)
        {
            TaskDialog.Show(Caption + " - Error", msg);
        }

        public static void ErrorMsg(string title, string msg)
        {
            TaskDialog.Show(title, msg);
        }

        /// <summary>
        /// The first element of the given class whose name is the given one, or null.
        /// </summary>
        public static Autodesk.Revit.DB.Element FindElementByName(Autodesk.Revit.DB.Document doc, Type targetType, string targetName)
        {
            return System.Linq.Enumerable.FirstOrDefault(new Autodesk.Revit.DB.FilteredElementCollector(doc).OfClass(targetType).ToElements(), e => e.Name.Equals(targetName));
        }

        /// <summary>
        /// The document's categories by name.
        /// </summary>
        public static System.Collections.Generic.Dictionary<string, Autodesk.Revit.DB.Category> GetAllCategories(Autodesk.Revit.DB.Document doc)
        {
            var categories = new System.Collections.Generic.Dictionary<string, Autodesk.Revit.DB.Category>();
            foreach (Autodesk.Revit.DB.Category c in doc.Settings.Categories)
                categories[c.Name] = c;
            return categories;
        }

        /// <summary>
        /// Loads an image embedded in the calling assembly, e.g. "DalroMex.Resources.x.png", as a
        /// WPF ImageSource (returned as object so that this class loads where WPF is absent).
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static object GetEmbeddedImage(string resName)
        {
            using (Stream stream = Assembly.GetCallingAssembly().GetManifestResourceStream(resName))
            {
                return System.Windows.Media.Imaging.BitmapFrame.Create(stream,
                    System.Windows.Media.Imaging.BitmapCreateOptions.None,
                    System.Windows.Media.Imaging.BitmapCacheOption.OnLoad);
            }
        }
    }
}
