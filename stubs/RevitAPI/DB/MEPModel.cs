// Stand-in for Revit's MEPModel: the MEP side of a family instance (its connectors).
namespace Autodesk.Revit.DB
{
    public class MEPModel
    {
        internal MEPModel(FamilyInstance owner) { ConnectorManager = new ConnectorManager(owner); }

        public ConnectorManager ConnectorManager { get; private set; }
    }
}
