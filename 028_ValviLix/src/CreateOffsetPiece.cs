/*
 * Holds shared members of the offset-piece command class: the folder of the assembly that contains
 * App, a small precision constant, a logger, and a helper that maps a point out of a transform's
 * local frame into its parent coordinates.
 */
using log4net;
using System.IO;
using System.Windows.Forms;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Electrical;
using ADB.Revit.Fitting;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using System.Xml.Linq;
using MeasurementUnit = Autodesk.Revit.DB.DisplayUnitType;

namespace ValviLix
{
    [TransactionAttribute(TransactionMode.Manual),
    RegenerationAttribute(RegenerationOption.Manual),
    JournalingAttribute(JournalingMode.UsingCommandData)]
    public partial class CreateOffsetPiece : IExternalCommand
    {
        const double PRECISION = 0.000001;
        static readonly ILog log = LogManager.GetLogger(typeof(CreateOffsetPiece));
        static readonly string AddInPath = typeof(App).Assembly.Location;
        static readonly string AddinDirectory = Path.GetDirectoryName(AddInPath);
        /// <summary>
        /// Computes origin + X·BasisX + Y·BasisY + Z·BasisZ one component at a time. For example,
        /// with BasisX (0,1,0), BasisY (-1,0,0), BasisZ (0,0,1) and origin (2,0,0), the point
        /// (1,0,0) becomes (2,1,0). The bases are used exactly as given, so a scaled basis scales
        /// the result.
        /// </summary>
        public static XYZ TransformPoint( XYZ point, Transform transform )
        {
            double px = point.X;
            double py = point.Y;
            double pz = point.Z;
            XYZ trsfBasisX = transform.get_Basis( 0 );
            XYZ trsfBasisY = transform.get_Basis( 1 );
            XYZ trsfBasisZ = transform.get_Basis( 2 );
            XYZ trsfOrigin = transform.Origin;
            double x = ( px * trsfBasisX.X ) + ( py * trsfBasisY.X ) + ( pz * trsfBasisZ.X ) + trsfOrigin.X;
            double y = ( px * trsfBasisX.Y ) + ( py * trsfBasisY.Y ) + ( pz * trsfBasisZ.Y ) + trsfOrigin.Y;
            double z = ( px * trsfBasisX.Z ) + ( py * trsfBasisY.Z ) + ( pz * trsfBasisZ.Z ) + trsfOrigin.Z;
            return new XYZ( x, y, z );
        }
    }
}
