/*
 * Creates a Schieber and calls its Show, then returns Succeeded at once; the active document is
 * read into a local and not passed on.
 */
using System;
using Autodesk.Revit;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.Attributes;
using DalroMex;
namespace Transitions
{
	/// <summary>
	/// Manual mode leaves transactions to the command's own code; none is opened here.
	/// </summary>
	[Transaction(TransactionMode.Manual)]
	public class RevitCommand : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref String message, ElementSet elements)
		{
			Document doc = commandData.Application.ActiveUIDocument.Document;
			Schieber schieber = new Schieber();
			schieber.Show();
			return Result.Succeeded;
		}
	}
}
