using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
namespace Transitions
{
	/// <summary>
	/// The command part: the user picks two ducts of different size and their facing open ends
	/// are joined by a transition fitting (the one that the duct type's routing preferences name).
	/// </summary>
	public partial class CreateTransitionPiece
	{
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			UIDocument uidoc = commandData.Application.ActiveUIDocument;
			Document doc = uidoc.Document;
			try
			{
				Connector[] ends = PickElements.PickFacingEnds(uidoc);
				using (Transaction t = new Transaction(doc, Resources.VelvaTro.Transition_piece))
				{
					t.Start();
					doc.Create.NewTransitionFitting(ends[0], ends[1]);
					t.Commit();
				}
				return Result.Succeeded;
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException) { return Result.Cancelled; }
			catch (Exception e)
			{
				message = e.Message;
				return Result.Failed;
			}
		}
	}
}
