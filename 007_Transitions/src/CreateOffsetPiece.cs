/*
 * Holds shared members of the partial CreateOffsetPiece command: a numeric tolerance, the add-in
 * assembly path and its folder, and TransformPoint. TransformPoint maps a point from a transform's
 * local coordinates into the outer system by adding each coordinate times its basis vector to the
 * origin. With an identity basis and origin (1, 2, 3), the point (1, 0, 0) becomes (2, 2, 3).
 */
using System.IO;
using System.IO.IsolatedStorage;
using System.Reflection;
using System.Security;
using System.Windows.Forms;
using Autodesk.Revit;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using DalroMex;
using Autodesk.Revit.Attributes;
using System.Xml.Linq;
namespace Transitions
{
	[Transaction(TransactionMode.Manual)]
	[Regeneration(RegenerationOption.Manual)]
	[Journaling(JournalingMode.UsingCommandData)]
	public partial class CreateOffsetPiece : IExternalCommand
	{
		private const double PRECISION = 0.000001;
		private static readonly string AddInPath = typeof(App).Assembly.Location;
		private static readonly string AddinDirectory = Path.GetDirectoryName(AddInPath);
		public static XYZ TransformPoint(XYZ point, Autodesk.Revit.DB.Transform transform)
		{
			double x = point.X;
			double y = point.Y;
			double z = point.Z;

			var basisX = transform.get_Basis(0);
			var basisY = transform.get_Basis(1);
			var basisZ = transform.get_Basis(2);
			var origin = transform.Origin;

			double new_x = (x * basisX.X) + (y * basisY.X) + (z * basisZ.X) + origin.X;
			double new_y = (x * basisX.Y) + (y * basisY.Y) + (z * basisZ.Y) + origin.Y;
			double new_z = (x * basisX.Z) + (y * basisY.Z) + (z * basisZ.Z) + origin.Z;

			return new XYZ(new_x, new_y, new_z);
		}
	}
}
