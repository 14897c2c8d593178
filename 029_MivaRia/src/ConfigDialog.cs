/*
 * Revit external command that checks a licence, loads wall and family data into the static Data
 * store, shows a configuration dialog and, when the dialog is accepted, writes the chosen settings
 * to a current-user registry key. Execute only gates on the licence and hands off to Run. Run
 * loads data first, because the dialog and the registry writes both read Data afterwards. Each
 * setting is stored under its own value name, with flags as DWords and most other values as
 * strings.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using DalroMex;
using Microsoft.Win32;
using System;
using System.Diagnostics;
using System.IO;
using System.Windows;
using EvroTix;
using log4net;
using System.Globalization;

namespace MivaRia
{
    /// <summary>
    /// Manual transaction mode means Revit opens no transaction around this command, so any model
    /// change would need to start its own.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class ConfigDialog : IExternalCommand
    {
        /// <summary>
        /// Shared logger for this type; Run configures log4net before the first message is written
        /// through it.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(ConfigDialog));

        public Autodesk.Revit.UI.Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            // A failed licence check returns Cancelled before the document, dialog or registry are
            // touched.
            var valid = Manager.Instance.IsValidLicense(false);
            if (!valid)
                return Result.Cancelled;
            return Run(commandData);
        }

        /// <summary>
        /// The command after the licence check.
        /// </summary>
        internal Result Run(ExternalCommandData commandData)
        {
            // Logging is configured again on every run from the file at App.LogConfigFilePath.
            log4net.Config.XmlConfigurator.Configure(new FileInfo(App.LogConfigFilePath));
            log.Debug("Start logging ConfigDialog");

            var uiDoc = commandData.Application.ActiveUIDocument;
            var doc = uiDoc.Document;

            // Subkey under HKEY_CURRENT_USER that receives every saved setting; it is opened, or
            // created if missing, only after the dialog is accepted.
            string RegistrypathCfgApp = @"SOFTWARE\RALDERIO\REVIT\2019\Openings\Parameter";

            try
            {
                // Walls and families are loaded before ObtainData runs, and both finish before the
                // dialog is built.
                Data.LoadWallandFamilies(doc);
                // A false result fails the command, and so does an exception from either call,
                // which is traced first.
                if (!Data.ObtainData(commandData))
                    return Result.Failed;
            }
            catch (Exception e)
            {
                // Failures here go to Trace output rather than the log4net logger.
                Trace.WriteLine(e.Message);
                Trace.WriteLine(e.StackTrace);
                Trace.Flush();
                return Result.Failed;
            }

            ConfigurationDialog dialog = new ConfigurationDialog(doc);

            // ShowDialog returns true only on acceptance; false or null skips the save block and
            // still returns Succeeded.
            bool? dialogRes = dialog.ShowDialog();

            if (dialogRes == true)
            {
                // All six family and type selections must be set; if any is null, Failed is
                // returned before the registry key is opened, so nothing is written.
                if (Data.OpeningsFamily_WD_straightWall == null || Data.OpeningsFamilySymbol_WD_straightWall == null
                    || Data.OpeningsFamily_WD_curvedWall == null || Data.OpeningsFamilySymbol_WD_curvedWall == null
                    || Data.OpeningsFamily_DD == null || Data.OpeningsFamilySymbol_DD == null)
                {
                    return Result.Failed;
                }
                RegistryKey rkApp = null;
                try
                {
                    // CreateSubKey opens the key if it exists or creates it, and returns it
                    // writable.
                    rkApp = Registry.CurrentUser.CreateSubKey(RegistrypathCfgApp);
                    NumberFormatInfo numberFormatInfo = new NumberFormatInfo();
                    numberFormatInfo.NumberDecimalSeparator = ".";
                    numberFormatInfo.NumberGroupSeparator = ",";


                    if (rkApp != null)
                    {
                        if (Data.Doc != null)
                        {
                            // The decimal symbol is saved only when Data.Doc is set; otherwise any
                            // earlier stored value is left as it was.
                            rkApp.SetValue("decimalSymbolType", Data.Doc.GetUnits().DecimalSymbol.ToString());
                        }
                        // Stored as 0 for RevitOpening and 1 for any other opening type.
                        rkApp.SetValue("openingSelectionType", Data.OpeningSelectionType == Data.OpeningType.RevitOpening ? 0 : 1, RegistryValueKind.DWord);
                        rkApp.SetValue("openingCommonType", Data.OpeningCommonType, RegistryValueKind.DWord);
                        //wall door
                        rkApp.SetValue("autoupdate", Data.Autoupdate ? 1 : 0, RegistryValueKind.DWord);
                        // Families and types are stored by name; each was checked for null before
                        // the key was opened.
                        rkApp.SetValue("openingsFamilyName_WD_straightWall", Data.OpeningsFamily_WD_straightWall.Name.ToString());
                        rkApp.SetValue("openingsFamilySymbolName_WD_straightWall", Data.OpeningsFamilySymbol_WD_straightWall.Name.ToString());
                        rkApp.SetValue("openingsFamilyName_WD_curvedWall", Data.OpeningsFamily_WD_curvedWall.Name.ToString());
                        rkApp.SetValue("openingsFamilySymbolName_WD_curvedWall", Data.OpeningsFamilySymbol_WD_curvedWall.Name.ToString());
                        // Offsets, level names and height are written as strings through
                        // ToString() rather than as numeric registry values.
                        rkApp.SetValue("openingOffsetX_WD", Data.OpeningOffsetX_WD.ToString());
                        rkApp.SetValue("openingOffsetY_WD", Data.OpeningOffsetY_WD.ToString());
                        rkApp.SetValue("startLevelNameWD", Data.StartLevelNameWD.ToString());
                        rkApp.SetValue("stopLevelNameWD", Data.StopLevelNameWD.ToString());
                        //door_door
                        rkApp.SetValue("openingsFamilyName_DD", Data.OpeningsFamily_DD.Name.ToString());
                        rkApp.SetValue("openingsFamilySymbolName_DD", Data.OpeningsFamilySymbol_DD.Name.ToString());
                        rkApp.SetValue("openingOffsetX_DD", Data.OpeningOffsetX_DD.ToString());
                        rkApp.SetValue("openingOffsetY_DD", Data.OpeningOffsetY_DD.ToString());
                        rkApp.SetValue("startLevelNameDD", Data.StartLevelNameDD.ToString());
                        rkApp.SetValue("stopLevelNameDD", Data.StopLevelNameDD.ToString());
                        //ceiling wall
                        rkApp.SetValue("linkedWalls", Data.LinkedWalls ? 1 : 0, RegistryValueKind.DWord);
                        rkApp.SetValue("groundPlanWall", Data.GroundPlanWall ? 1 : 0, RegistryValueKind.DWord);
                        rkApp.SetValue("between2Levels", Data.Between2Levels ? 1 : 0, RegistryValueKind.DWord);
                        rkApp.SetValue("levelAndHeight", Data.LevelAndHeight ? 1 : 0, RegistryValueKind.DWord);
                        rkApp.SetValue("openingHeight", Data.OpeningHeight.ToString());
                        // No value kind is given here, so the registry kind follows the runtime
                        // type of GroundPlanSelectionType.
                        rkApp.SetValue("groundPlanSelectionType", Data.GroundPlanSelectionType);
                    }
                }
                catch (Exception e)
                {
                    Trace.WriteLine(e.Message);
                    Trace.WriteLine(e.StackTrace);
                    Trace.Flush();
                    return Result.Failed;
                }
                finally
                {
                    // The key is closed on both success and exception; the null check covers a
                    // CreateSubKey call that threw before assignment.
                    rkApp?.Close();
                }
            }

            // Succeeded is returned when the dialog was cancelled or the settings were saved.
            return Result.Succeeded;
        }
    }
}
