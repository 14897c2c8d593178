using System;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Diagnostics;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI.Selection;
using DalroMex;
using log4net;
namespace Transitions
{
	[Transaction(TransactionMode.Manual)]
	[Regeneration(RegenerationOption.Manual)]
	public class ConfigDialog : IExternalCommand
	{
		private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(ConfigDialog));
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			log.Debug("Start logging ConfigDialog");
			Document doc = commandData.Application.ActiveUIDocument.Document;
			// Without a valid license the command ends as Cancelled before it reads any settings.
			if (!Manager.Instance.IsValidLicense(false))
			{
				return Result.Cancelled;
			}
			return Run(commandData);
		}

		/// <summary>
		/// The part behind the licence check: reads the settings key and the data.
		/// </summary>
		internal Result Run(ExternalCommandData commandData)
		{
			Data data = new Data();

			try
			{
				RegistryKey rk = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2019\Transitions\Parameter");
				// If the key is missing, rk is null and this line throws; the catch then logs the
				// error and the command fails.
				log.DebugFormat("RegistryKey: {0}", rk.Name);
				rk.Dispose();
				// A false result from ObtainData makes the command report Failed too.
				if (!Data.ObtainData(commandData)) { return Result.Failed; }
			}
			catch (Exception e) { log.Error("Error: ", e); return Result.Failed; }
			return Result.Succeeded;
		}
	}
}
