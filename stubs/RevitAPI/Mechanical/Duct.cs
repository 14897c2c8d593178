// Stand-in for Revit's Autodesk.Revit.DB.Mechanical.Duct: Create draws a straight run of a duct type on a level, round (diameter) or rectangular (width, height) as the type's shape (sizes 0 until set).
namespace Autodesk.Revit.DB.Mechanical
{
    public class Duct : MEPCurve
    {
        protected Duct() { }
        /// <summary>
        /// Always false here, unlike Revit, where ducts made by CreatePlaceholder report true.
        /// </summary>
        public bool IsPlaceholder { get { return false; } }
        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_DuctCurves; } }

        public static Duct Create(Document document, ElementId systemTypeId, ElementId ductTypeId, ElementId levelId, XYZ startPoint, XYZ endPoint)
        {
            var type = document.GetElement(ductTypeId) as DuctType;
            if (type == null) throw new Autodesk.Revit.Exceptions.ArgumentException("The element is not a duct type.", "ductTypeId");
            var duct = document.Add(new Duct { typeId = type.id, levelId = levelId.IntegerValue, name = type.Name });
            duct.location = new LocationCurve(duct, Line.CreateBound(startPoint, endPoint));
            duct.AddBuiltIn(BuiltInParameter.RBS_DUCT_SYSTEM_TYPE_PARAM, "System Type", StorageType.ElementId, systemTypeId);
            if (type.shape == ConnectorProfileType.Round) duct.AddBuiltIn(BuiltInParameter.RBS_CURVE_DIAMETER_PARAM, "Diameter", StorageType.Double, 0.0);
            else
            {
                duct.AddBuiltIn(BuiltInParameter.RBS_CURVE_WIDTH_PARAM, "Width", StorageType.Double, 0.0);
                duct.AddBuiltIn(BuiltInParameter.RBS_CURVE_HEIGHT_PARAM, "Height", StorageType.Double, 0.0);
            }
            return duct;
        }
    }
}
