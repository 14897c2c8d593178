/*
 * Revit command that checks the license through Manager.Instance and, when it is valid, hands the
 * Revit application to App.ThisApp.ShowOTReadForm; an invalid license ends the command with
 * Result.Failed and no message. The class also holds a helper that turns a Revit LanguageType into
 * a three-letter code and a small record pairing a template path and default name with a list of
 * template names.
 */
using System.Collections.Generic;
using System.Data.OleDb;
using System.ComponentModel;
using System.Windows.Media;
using System.Runtime.InteropServices;

using OwnExt = System.Windows.Forms;
using OwnDraw = System.Drawing;

using log4net;

using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using VelvaTro_Utils;

using LanvaRen;

using EvroTix;

namespace SyroRen
{
    /// <summary>
    /// Class attaches to the Revit button to perform the update Openings at CAx-project.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class ImportOpeningsFromDatabase : IExternalCommand
    {
        /// <summary>
        /// Logs under the ExportOpeningsToDatabase type, so entries from both commands share one
        /// logger name.
        /// </summary>
        private static readonly ILog logger = LogManager.GetLogger(typeof(ExportOpeningsToDatabase));

        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            UIApplication uiApp = commandData.Application;
            UIDocument uiDoc = uiApp.ActiveUIDocument;
            Autodesk.Revit.ApplicationServices.Application rvtApp = uiApp.Application;
            Document doc = uiDoc.Document;
            string sName = doc.Title;
            string saPath = doc.PathName;

            // Check for license
            if (!Manager.Instance.IsValidLicense(false))
                return Result.Failed;

            App.ThisApp.ShowOTReadForm(commandData.Application);

            return Result.Succeeded;
        }

        /// <summary>
        /// Returns the three-letter code for seven Revit languages, e.g. German gives "DEU"; any
        /// other language falls through to null, which callers must handle.
        /// </summary>
        private static string LanguageCode(LanguageType lt)
        {
            switch (lt)
            {
                case LanguageType.German: return "DEU";
                case LanguageType.English_USA: return "ENU";
                case LanguageType.French: return "FRA";
                case LanguageType.Dutch: return "NLD";
                case LanguageType.Spanish: return "ESP";
                case LanguageType.Russian: return "RUS";
                case LanguageType.Hungarian: return "HUN";
                default: break;
            }
            return null;
        }
        #region NestedTypes
        //In diesem Objekt werden mehrere Daten verknüpft, um im weiteren Verlauf einfacher verwendet 
        //zu können.
        private class ArchFamiliesObject
        {
            public string TemplatePath { get; private set; }
            public string DefaultName { get; private set; }
            public List<string> TemplateNames { get; private set; }
            /// <summary>
            /// TemplateNames starts as an empty list.
            /// </summary>
            public ArchFamiliesObject(string templatePath, string defaultName)
            {
                TemplatePath = templatePath;
                DefaultName = defaultName;
                TemplateNames = new List<string>();
            }
            /// <summary>
            /// Appends without checking for duplicates and returns true in every case.
            /// </summary>
            public bool addName(string name)
            {
                TemplateNames.Add(name);
                return true;
            }
        }
        #endregion NestedTypes

    } // class
} // namespace
