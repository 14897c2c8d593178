using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;
namespace Transitions
{
	/// <summary>
	/// The command part: the user picks two parallel ducts that lie offset from each other; a
	/// duct of the first one's type and size runs from one open end to the other, with an elbow
	/// at each end (an "Etage").
	/// </summary>
	public partial class CreateOffsetPiece
	{
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			return PickElements.JoinPicked(commandData, ref message, Resources.VelvaTro.Floor_piece, (doc, ends) =>
			{
				MEPCurve first = (MEPCurve)ends[0].Owner;
				ElementId systemTypeId = first.get_Parameter(BuiltInParameter.RBS_DUCT_SYSTEM_TYPE_PARAM).AsElementId();
				Duct link = Duct.Create(doc, systemTypeId, first.GetTypeId(), first.ReferenceLevel.Id, ends[0].Origin, ends[1].Origin);
				foreach (BuiltInParameter size in new[] { BuiltInParameter.RBS_CURVE_WIDTH_PARAM, BuiltInParameter.RBS_CURVE_HEIGHT_PARAM, BuiltInParameter.RBS_CURVE_DIAMETER_PARAM })
				{
					Parameter p = link.get_Parameter(size);
					if (p != null && !p.IsReadOnly) { p.Set(first.get_Parameter(size).AsDouble()); }
				}
				doc.Create.NewElbowFitting(ends[0], PickElements.FacingEnds(first, link)[1]);
				doc.Create.NewElbowFitting(PickElements.FacingEnds(link, (MEPCurve)ends[1].Owner)[0], ends[1]);
			});
		}
	}
}
