using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Plumbing;
namespace Transitions
{
	/// <summary>
	/// Limits picking to duct, pipe and cable tray runs and to their fittings, accessories and
	/// equipment.
	/// </summary>
	public class ChannelSelectionFilter : ISelectionFilter
	{
		public ChannelSelectionFilter(Document document)
		{
			Doc = document;
		}
		private Document Doc { get; }
		public bool AllowElement(Element elem)
		{
			if (elem is Duct)
			{
				return true;
			}
			if (elem is Pipe)
			{
				return true;
			}
			if (elem is CableTray)
			{
				return true;
			}

			// The German category name is matched as text in addition to the built-in ids, so the
			// outcome depends on the language the categories are shown in. An element without a
			// category is rejected.
			if (elem.Category == null)
			{
				return false;
			}
			if (elem.Category.Name.ToString() == "Luftkanalformteile" || elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctAccessory
				|| elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_DuctFitting || elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_MechanicalEquipment
				|| elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeAccessory || elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_PipeFitting
				|| elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_ElectricalEquipment || elem.Category.Id.IntegerValue == (int)BuiltInCategory.OST_CableTrayFitting)
			{
				return true;
			}

			return false;
		}
		public bool AllowReference(Reference refer, XYZ pos)
		{
			// Returning false rejects every reference, so face and edge picks are never allowed,
			// only whole elements.
			return false;
		}
	}
}
