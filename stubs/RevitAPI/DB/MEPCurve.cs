// Stand-in for Revit's MEPCurve: a duct, pipe or cable tray run.
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class MEPCurve : HostObject
    {
        protected MEPCurve() { }

        public ConnectorManager ConnectorManager { get { return new ConnectorManager(this); } }

        /// <summary>The system element named by this run's system name (RBS_SYSTEM_NAME_PARAM).</summary>
        public MEPSystem MEPSystem
        {
            get
            {
                string name = get_Parameter(BuiltInParameter.RBS_SYSTEM_NAME_PARAM)?.AsString();
                return doc.elements.Values.OfType<MEPSystem>().FirstOrDefault(s => s.Name == name);
            }
        }
    }
}
