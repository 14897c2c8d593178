/*
 * An external command that does no work: Execute returns Succeeded at once and ignores the command
 * data, message and element set.
 */
using System;
using System.IO.IsolatedStorage;
using Autodesk.Revit;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.Attributes;
using System.Security;
namespace Transitions
{
	[Transaction(TransactionMode.Manual)]
	[Regeneration(RegenerationOption.Manual)]
	public class CreateDummy : IExternalCommand
	{
		public Result Execute(ExternalCommandData revit, ref String message, ElementSet elements)
		{
			return Result.Succeeded;
		}
	}
}
