// Stand-in for Revit's MEPSystem and MEPSystemType: a system (an element the runs name by its id) and its type.
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class MEPSystem : Element
    {
        protected MEPSystem() { }

        /// <summary>Its members: the elements whose system name (RBS_SYSTEM_NAME_PARAM) is its name.</summary>
        public ElementSet Elements
        {
            get
            {
                var set = new ElementSet();
                foreach (var e in doc.elements.Values.Where(e => !(e is MEPSystem) && e.get_Parameter(BuiltInParameter.RBS_SYSTEM_NAME_PARAM)?.AsString() == Name)) set.Insert(e);
                return set;
            }
        }

        /// <summary>The system's own connectors (none here: its members carry them).</summary>
        public ConnectorManager ConnectorManager { get { return new ConnectorManager(this); } }
    }

    public class MEPSystemType : ElementType
    {
        protected MEPSystemType() { }
    }
}
