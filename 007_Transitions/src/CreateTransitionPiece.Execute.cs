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
			return PickElements.JoinPicked(commandData, ref message, Resources.VelvaTro.Transition_piece,
				(doc, ends) => doc.Create.NewTransitionFitting(ends[0], ends[1]));
		}
	}
}
