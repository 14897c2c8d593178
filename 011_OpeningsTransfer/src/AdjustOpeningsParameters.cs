/*
 * Revit command that, after a license check, closes any open write and read forms. It then reads
 * element data from the active document into the shared App.OpeningsList and opens the exchange
 * form only when that list has entries.
 */
using System.Data.SQLite;
using System.Linq;

using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB.Structure;
using log4net;

using OpeningsTransfer.Properties;

namespace OpeningsTransfer
{
	[Transaction(TransactionMode.Manual)]
	public class AdjustOpeningsParameters : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			// A failed license check returns Cancelled before the document is touched.
			if (!DalroMex.Manager.Instance.IsValidLicense(false))
			{
				return Result.Cancelled;
			}
			return Run(commandData);
		}

		internal Result Run(ExternalCommandData commandData)
		{
			UIApplication uiApp = commandData.Application;
			UIDocument uiDoc = uiApp.ActiveUIDocument;
			Autodesk.Revit.ApplicationServices.Application app = uiApp.Application;
			Document doc = uiDoc.Document;
			string docTitle = doc.Title;
			string docPath = doc.PathName;

			if (App.ThisApp.MyOTWriteForm != null)
			{
				App.ThisApp.MyOTWriteForm.Close();
			}
			if (App.ThisApp.MyOTReadForm != null)
			{
				App.ThisApp.MyOTReadForm.Close();
			}

			// The shared list is replaced on every run, so later forms see only this read.
			App.OpeningsList = OpeningsTransferHelper.ReadElementDBParameters(doc, false, true);

			// When nothing is read, no form opens, but the command still returns Succeeded.
			if (App.OpeningsList.Any())
			{
				App.ThisApp.ShowOTXchangeForm(commandData.Application);
			}
			return Result.Succeeded;
		}
	}
}
