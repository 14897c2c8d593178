/*
 * Opens the configuration dialog for the active project after a license check. When the license is
 * invalid, the command shows a message and cancels. Otherwise it syncs Data with the configuration
 * database and gathers data from the command context. It then records the project's length display
 * unit and sets the thread's UI culture before showing the dialog modally. Any exception along the
 * way is logged, and the command still reports success.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Analysis;
using System.Windows;
using System.Windows.Controls;

using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.ApplicationServices;

using Autodesk.Revit.DB.Electrical;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;

using Dapper;
using Autodesk.Revit.DB.Events;
using Line = Autodesk.Revit.DB.Line;

using Autodesk.Revit.UI.Events;
using System.Diagnostics;
using VelvaTro_Utils;

namespace DalroMex
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class ConfigDialog : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            if (!Manager.Instance.IsValidLicense(true))
            {
                Util.InfoMsg("ProjectBox", Resources.VelvaTro.License, Resources.VelvaTro.LicenseInstructions);
                return Result.Cancelled;
            }
            log.Debug("Start logging ConfigDialog");
            Document doc = commandData.Application.ActiveUIDocument.Document;
            try
            {
                // The database sync runs before ObtainData; if ObtainData reports false, the
                // command fails without opening the dialog.
                Data.SyncWithDatabase(doc, App.ConfigDBFilePath);
                if (!Data.ObtainData(commandData))
                    return Result.Failed;

                Data.Unit = doc.GetUnits().GetFormatOptions(UnitType.UT_Length).DisplayUnits;
                // The thread's UI culture is set before the dialog is built, so any
                // culture-dependent resource lookups during its creation use Data.Language.
                System.Threading.Thread.CurrentThread.CurrentUICulture = Data.Language;
                ConfigurationDialog dlg = new ConfigurationDialog(doc);
                bool? dialogResult = dlg.ShowDialog();

                // Both a confirmed and a dismissed dialog end in Succeeded, since the path after
                // the try also returns Succeeded.
                if (dialogResult == true)
                    return Result.Succeeded;
            }
            catch (System.Exception ex)
            {
                log.Error("Error: ", ex);
            }
            return Result.Succeeded;
        }

        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(ConfigDialog));
    }
}
