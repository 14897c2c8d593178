/*
 * Lets the user pick one element in the active document and walks through its parameters, singling
 * out those stored as doubles for the guarded block inside the loop. Cancelling the pick returns
 * Cancelled; otherwise the command reports Succeeded.
 */
using System;
using System.Diagnostics;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.Exceptions;
namespace Transitions
{
	/// <summary>
	/// ReadOnly mode means the command may read the document but cannot start a transaction to
	/// change it.
	/// </summary>
	[Transaction(TransactionMode.ReadOnly)]
	class CmdParameterUnitConverter : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref String message, ElementSet elements)
		{
			UIDocument uidoc = commandData.Application.ActiveUIDocument;
			Document doc = uidoc.Document;
			Reference rfPickedElement;
			try
			{
				rfPickedElement = uidoc.Selection.PickObject(ObjectType.Element);
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException)
			{
				return Result.Cancelled;
			}
			Element elePickedElement = doc.GetElement(rfPickedElement.ElementId);
			foreach (Parameter param in elePickedElement.Parameters)
			{
				if (StorageType.Double == param.StorageType)
				{
					try
					{
					}
					catch (Exception e)
					{
						Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
						Trace.Indent();
						Trace.WriteLine(e.StackTrace);
						Trace.Unindent();
						Trace.Flush();
					}
				}
			}
			return Result.Succeeded;
		}
	}
}
