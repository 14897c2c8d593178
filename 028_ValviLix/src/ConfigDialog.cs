/*
 * Command that first runs a license check, then confirms that the add-in's settings key exists
 * under HKEY_CURRENT_USER by logging its name, and then hands the command data to Data.ObtainData.
 * A failed license check gives Cancelled, while a false result from ObtainData or any exception is
 * logged and gives Failed.
 */
using System;
using log4net;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System.Windows;

namespace ValviLix
{
    [TransactionAttribute(TransactionMode.Manual),
    RegenerationAttribute(RegenerationOption.Manual)]
    public class ConfigDialog : IExternalCommand
    {
        static readonly ILog log = LogManager.GetLogger(typeof(ConfigDialog));

        public Result Execute(ExternalCommandData commandData,
        ref string message, ElementSet elements)
        {
            log.Debug("Start logging ConfigDialog");
            Document doc = commandData.Application.ActiveUIDocument.Document;
            // IsValidLicense is called with false; when it returns false nothing else runs, and
            // Revit sees the command as cancelled rather than failed.
            bool valid = DalroMex.Manager.Instance.IsValidLicense(false);
            if (!valid)
            {
                return Result.Cancelled;
            }
            Data data = new Data();
            try
            {
                Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                      "SOFTWARE\\RALDERIO\\REVIT\\2019\\Transitions\\Parameter");
                // regKey is null when the settings key does not exist; the NullReferenceException
                // is logged and the command fails.
                log.DebugFormat("RegistryKey: {0}", regKey.Name);
                // The key is only probed for existence, so its handle is released before
                // ObtainData runs.
                regKey.Dispose();



                // Data.ObtainData failing reports Failed to Revit too.
                if (!Data.ObtainData(commandData))
                {
                    return Result.Failed;
                }

            }
            catch (Exception ex)
            {
                log.Error("Error: ", ex);
                return Result.Failed;
            }

            return Result.Succeeded;
        }
    }
}
