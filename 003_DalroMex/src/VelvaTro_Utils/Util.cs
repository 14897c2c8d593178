using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using Autodesk.Revit.DB;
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

        public static bool IsZero(this double a)
        {
            return Math.Abs(a) < Eps;
        }

        public static bool IsZero(double a, double tolerance)
        {
            return Math.Abs(a) < tolerance;
        }

        public static bool IsEqual(double a, double b)
        {
            return IsZero(b - a);
        }

        /// <summary>
        /// A point as text, e.g. "(1.5,2,0)", rounded to nine decimals so that equal points give equal text.
        /// </summary>
        public static string PointString(XYZ p)
        {
            return string.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", Math.Round(p.X, 9), Math.Round(p.Y, 9), Math.Round(p.Z, 9));
        }

        /// <summary>
        /// The document's levels, lowest first.
        /// </summary>
        public static List<Level> FindAndSortLevels(Document doc)
        {
            return new FilteredElementCollector(doc).OfClass(typeof(Level)).Cast<Level>().OrderBy(l => l.Elevation).ToList();
        }

        /// <summary>
        /// The insulation or lining that the element (a duct, pipe, ...) hosts; null when it has none.
        /// </summary>
        public static InsulationLiningBase GetInsulationLiningBaseFromElement(Element e)
        {
            if (e == null) return null;
            return new FilteredElementCollector(e.Document).WhereElementIsNotElementType().OfType<InsulationLiningBase>().FirstOrDefault(i => i.HostElementId == e.Id);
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

        public static void InfoMsg(string title, string instruction, string content)
        {
            using (TaskDialog dialog = new TaskDialog(title))
            {
                dialog.MainInstruction = instruction;
                dialog.MainContent = content;
                dialog.Show();
            }
        }

        public static void ErrorMsg(string msg)
        {
            TaskDialog.Show(Caption + " - Error", msg);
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
