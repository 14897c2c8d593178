// Stand-in for Revit's MEPModel: the MEP side of a family instance (its connectors).
namespace Autodesk.Revit.DB
{
    public class MEPModel
    {
        private readonly FamilyInstance owner;

        internal MEPModel(FamilyInstance owner) { this.owner = owner; }

        public ConnectorManager ConnectorManager { get { return new ConnectorManager(owner); } }
    }
}
