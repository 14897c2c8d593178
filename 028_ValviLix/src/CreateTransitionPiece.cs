/*
 * Holds shared members of the transition-piece command class: the folder of the assembly that
 * contains App, used to locate add-in files, a precision constant, a logger, and a point-mapping
 * helper whose arithmetic is the same as the one in CreateOffsetPiece.
 */
using System.IO;
using System.Reflection;
using log4net;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Electrical;
using ADB.Revit.Fitting;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using System.Xml.Linq;
using DalroMex;

using MeasurementUnit = Autodesk.Revit.DB.DisplayUnitType;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.DB.Events;

namespace ValviLix
{
    [TransactionAttribute(TransactionMode.Manual),
    RegenerationAttribute(RegenerationOption.Manual),
     JournalingAttribute(JournalingMode.UsingCommandData)]
    public partial class CreateTransitionPiece : IExternalCommand
    {
        const double PRECISION = 0.000001;
        /// <summary>
        /// The logger is keyed on IExternalCommand rather than this class, so its entries share a
        /// logger name with CmdParameterUnitConverter's.
        /// </summary>
        static readonly ILog log = LogManager.GetLogger(typeof(IExternalCommand));
        static string AddInPath = typeof(App).Assembly.Location;
        static string AddinDirectory = Path.GetDirectoryName(AddInPath);



        /// <summary>
        /// Maps a local point into parent coordinates. For example, an identity basis with origin
        /// (10,0,5) moves (1,2,3) to (11,2,8).
        /// </summary>
        public static XYZ TransformPoint(XYZ point, Transform transform)
        {
            double px = point.X;
            double py = point.Y;
            double pz = point.Z;
            XYZ trsfBasisX = transform.get_Basis(0);
            XYZ trsfBasisY = transform.get_Basis(1);
            XYZ trsfBasisZ = transform.get_Basis(2);
            XYZ trsfOrigin = transform.Origin;
            double x = (px * trsfBasisX.X) + (py * trsfBasisY.X) + (pz * trsfBasisZ.X) + trsfOrigin.X;
            double y = (px * trsfBasisX.Y) + (py * trsfBasisY.Y) + (pz * trsfBasisZ.Y) + trsfOrigin.Y;
            double z = (px * trsfBasisX.Z) + (py * trsfBasisY.Z) + (pz * trsfBasisZ.Z) + trsfOrigin.Z;
            return new XYZ(x, y, z);
        }
    }
}
