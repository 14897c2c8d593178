// Stand-in for Revit's BuiltInCategory: the names the suite uses (numbers are this stand-in's own; any int casts in).
namespace Autodesk.Revit.DB
{
    public enum BuiltInCategory
    {
        INVALID = -1,
        OST_Walls = -2900001,
        OST_Doors = -2900002,
        OST_Windows = -2900003,
        OST_ProjectInformation = -2900004,
        OST_Levels = -2900005,
        OST_Materials = -2900006,
        OST_GenericModel = -2900007,
        OST_Floors = -2900008,
        OST_Roofs = -2900009,
        OST_Ceilings = -2900010,
        OST_Rooms = -2900011,
        OST_Views = -2900012,
        OST_DuctCurves = -2900013,
        OST_PipeCurves = -2900014,
        OST_DuctFitting = -2900015,
        OST_PipeFitting = -2900016,
        OST_MechanicalEquipment = -2900017,
        OST_StructuralColumns = -2900018,
        OST_StructuralFraming = -2900019,
        OST_Furniture = -2900020,
        OST_ImportObjectStyles = -2900021,
        OST_EnergyAnalysisModel = -2900022,
        OST_AppearanceAsset = -2900023,
        OST_CableTray = -2900024,
        OST_PipeAccessory = -2900025,
        OST_RvtLinks = -2902101,
        OST_PipeSegments = -2902701,
        OST_DuctInsulations = -2902703,
        OST_PipeInsulations = -2902704,
        OST_CableTrayFitting = -2902705,
    }
}
