// Stand-in for Revit's MEPModel and MechanicalFitting: the MEP side of a family instance whose symbol defines connectors (fittings tell their part type).
namespace Autodesk.Revit.DB
{
    public enum PartType { Undefined, Normal, DuctMounted, JunctionBoxTee, JunctionBoxCross, JunctionBoxElbow, Elbow, Tee, Transition, Cross, Cap, TapPerpendicular, TapAdjustable, Offset, Union, PanelBoard, Transformer, SwitchBoard, OtherPanel, EquipmentSwitch, Switch, MultiPort, ValveBreaksInto, SpudPerpendicular, SpudAdjustable, Damper, Wye, LateralTee, LateralCross, Pants, ValveNormal }

    public class MEPModel
    {
        internal readonly FamilyInstance owner;
        internal MEPModel(FamilyInstance owner) { this.owner = owner; }
        public ConnectorManager ConnectorManager { get { return new ConnectorManager(owner); } }
    }

    public class MechanicalFitting : MEPModel
    {
        internal MechanicalFitting(FamilyInstance owner) : base(owner) { }
        public PartType PartType { get { var s = owner.Symbol?.partType; return s == null ? PartType.Normal : (PartType)System.Enum.Parse(typeof(PartType), s); } }
    }
}
