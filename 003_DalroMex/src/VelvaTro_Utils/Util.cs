using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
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

        /// <summary>
        /// Tolerance in feet for a point to count as lying on a plane.
        /// </summary>
        public const double TolPointOnPlane = Eps;

        public static bool IsZero(double a)
        {
            return Math.Abs(a) < Eps;
        }

        public static bool IsEqual(this double a, double b)
        {
            return IsZero(b - a);
        }

        public static bool IsZero(this double a, double tolerance = Eps)
        {
            return Math.Abs(a) < tolerance;
        }

        public static bool IsEqual(XYZ p, XYZ q)
        {
            return IsZero(p.DistanceTo(q));
        }

        public static double FootToMeter(this double feet)
        {
            return feet * 0.3048;
        }

        /// <summary>
        /// "x,y,z" in feet with '.' decimals, whatever the culture; e.g. "1.5,0,-2".
        /// </summary>
        public static string PointString(this XYZ p)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0:R},{1:R},{2:R}", p.X, p.Y, p.Z);
        }

        /// <summary>
        /// The document's levels, lowest first.
        /// </summary>
        public static List<Level> FindAndSortLevels(Document doc)
        {
            return new FilteredElementCollector(doc).OfClass(typeof(Level)).Cast<Level>().OrderBy(l => l.Elevation).ToList();
        }

        /// <summary>
        /// The first element of the class with the given name, or null.
        /// </summary>
        public static Element FindElementByName(Document doc, Type targetType, string targetName)
        {
            return new FilteredElementCollector(doc).OfClass(targetType).FirstOrDefault(e => e.Name.Equals(targetName));
        }

        public static double MmToFoot(double mm)
        {
            return mm / 304.8;
        }

        /// <summary>
        /// The element for messages, e.g. "Walls <12 Basic Wall>".
        /// </summary>
        public static string ElementDescription(Element e)
        {
            return (e.Category == null ? e.GetType().Name : e.Category.Name) + " <" + e.Id.IntegerValue + " " + e.Name + ">";
        }

        /// <summary>
        /// ":" before a list that follows, "." when nothing follows.
        /// </summary>
        public static string DotOrColon(int n)
        {
            return 0 < n ? ":" : ".";
        }

        /// <summary>
        /// The insulation or lining of a duct or pipe, or null when it has none.
        /// </summary>
        public static InsulationLiningBase GetInsulationLiningBaseFromElement(Element e)
        {
            return new FilteredElementCollector(e.Document).OfClass(typeof(InsulationLiningBase)).Cast<InsulationLiningBase>().FirstOrDefault(i => i.HostElementId == e.Id);
        }

        /// <summary>
        /// The four corners of the box's bottom face, in model coordinates.
        /// </summary>
        public static XYZ[] GetBottomCorners(this BoundingBoxXYZ b)
        {
            return new[] { new XYZ(b.Min.X, b.Min.Y, b.Min.Z), new XYZ(b.Max.X, b.Min.Y, b.Min.Z), new XYZ(b.Max.X, b.Max.Y, b.Min.Z), new XYZ(b.Min.X, b.Max.Y, b.Min.Z) }.Select(b.Transform.OfPoint).ToArray();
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

        public static DialogResult InfoMsg(string title, string msg, MessageBoxButtons buttons)
        {
            return MessageBox.Show(msg, title, buttons);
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
        /// <summary>
        /// Lets WPF draw the element now (e.g. a status text during a long run).
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Refresh(this System.Windows.UIElement element)
        {
            element.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Render, new Action(delegate { }));
        }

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
