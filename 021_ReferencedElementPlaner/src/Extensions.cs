using Autodesk.Revit.DB;

namespace Referenced_Element_Planer
{
    /// <summary>
    /// Shortcuts on Revit elements and parameters that the planer's handlers and forms use.
    /// </summary>
    public static class Extensions
    {
        /// <summary>
        /// The level of the instance, or its host when that is a level (work-plane-based families).
        /// </summary>
        public static Level GetLevel(this FamilyInstance familyInstance)
        {
            return familyInstance.Document.GetElement(familyInstance.LevelId) as Level ?? familyInstance.Host as Level;
        }

        public static XYZ GetLocationPoint(this FamilyInstance familyInstance)
        {
            return (familyInstance.Location as LocationPoint)?.Point;
        }

        public static Element GetTypeAsElement(this Element element)
        {
            return element.Document.GetElement(element.GetTypeId());
        }

        /// <summary>
        /// Whether both parameters stand for the same definition (id and name), whatever their values.
        /// </summary>
        public static bool IsEqualTo(this Parameter parameter, Parameter other)
        {
            return parameter.Id.IntegerValue == other.Id.IntegerValue && parameter.Definition.Name == other.Definition.Name;
        }

        /// <summary>
        /// Gives the parameter the other's value, in a transaction of its own when none is open; both must
        /// store the same kind of value.
        /// </summary>
        public static void SetValue(this Parameter parameter, Parameter source)
        {
            if (parameter.StorageType != source.StorageType)
                throw new System.ArgumentException(string.Format(VelvaTro.ParametersDonNotHaveSameStorageType, parameter.Definition.Name, source.AsValueString(), source.StorageType));
            Document doc = parameter.Element.Document;
            using (Transaction trans = doc.IsModifiable ? null : new Transaction(doc, "Setting parameter."))
            {
                trans?.Start();
                switch (source.StorageType)
                {
                    case StorageType.Double: parameter.Set(source.AsDouble()); break;
                    case StorageType.Integer: parameter.Set(source.AsInteger()); break;
                    case StorageType.String: parameter.Set(source.AsString()); break;
                    case StorageType.ElementId: parameter.Set(source.AsElementId()); break;
                }
                trans?.Commit();
            }
        }
    }
}
