// Stand-in for Revit's FamilyParameter: a parameter of a family document (FamilyManager) with its value for the current type or its formula.
using System;
using System.Globalization;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class FamilyParameter
    {
        internal object value;
        internal Guid guid;

        internal FamilyParameter(string name, BuiltInParameterGroup group, ParameterType type, bool isInstance, Guid guid)
        {
            Definition = new InternalDefinition(name, BuiltInParameter.INVALID, type) { ParameterGroup = group };
            StorageType = StorageOf(type);
            IsInstance = isInstance;
            this.guid = guid;
        }

        public InternalDefinition Definition { get; private set; }
        /// <summary>The same id as the Parameter of that name that elements of the family carry here.</summary>
        public ElementId Id { get { return new ElementId(Math.Abs(Definition.Name.GetHashCode() % 1000000) + 1); } }
        public StorageType StorageType { get; private set; }
        public bool IsInstance { get; private set; }
        public bool IsShared { get { return guid != Guid.Empty; } }
        public Guid GUID { get { return guid; } }
        public bool IsReadOnly { get { return false; } }
        public bool IsReporting { get { return false; } }
        public bool UserModifiable { get { return true; } }
        public bool CanAssignFormula { get { return StorageType != StorageType.ElementId; } }
        public string Formula { get; internal set; }
        public bool IsDeterminedByFormula { get { return !string.IsNullOrEmpty(Formula); } }
        public DisplayUnitType DisplayUnitType { get { return StorageType == StorageType.Double ? DisplayUnitType.DUT_MILLIMETERS : DisplayUnitType.DUT_UNDEFINED; } }

        internal static StorageType StorageOf(ParameterType type)
        {
            switch (type)
            {
                case ParameterType.Integer: case ParameterType.YesNo: return StorageType.Integer;
                case ParameterType.Number: case ParameterType.Length: case ParameterType.Area: case ParameterType.Volume: case ParameterType.Angle: return StorageType.Double;
                case ParameterType.Material: case ParameterType.FamilyType: case ParameterType.Image: return StorageType.ElementId;
                default: return StorageType.String;
            }
        }

        // ---- the model file (a family document's <FamilyParameter> rows) ----

        internal XElement Save()
        {
            var x = new XElement("FamilyParameter", new XAttribute("name", Definition.Name), new XAttribute("group", Definition.ParameterGroup.ToString()),
                new XAttribute("ptype", Definition.ParameterType.ToString()), new XAttribute("instance", IsInstance ? "true" : "false"));
            if (IsShared) x.SetAttributeValue("guid", guid.ToString());
            if (IsDeterminedByFormula) x.SetAttributeValue("formula", Formula);
            if (value != null) x.SetAttributeValue("value", value is double ? ModelXml.Num((double)value) : value is ElementId ? ((ElementId)value).IntegerValue.ToString() : Convert.ToString(value, CultureInfo.InvariantCulture));
            return x;
        }

        internal static FamilyParameter Load(XElement x)
        {
            BuiltInParameterGroup group;
            if (!Enum.TryParse((string)x.Attribute("group") ?? "", out group)) group = BuiltInParameterGroup.INVALID;
            var p = new FamilyParameter((string)x.Attribute("name"), group, (ParameterType)Enum.Parse(typeof(ParameterType), (string)x.Attribute("ptype") ?? "Text", true),
                (bool?)x.Attribute("instance") ?? false, x.Attribute("guid") == null ? Guid.Empty : Guid.Parse((string)x.Attribute("guid")));
            p.Formula = (string)x.Attribute("formula");
            string v = (string)x.Attribute("value");
            if (v != null)
                switch (p.StorageType)
                {
                    case StorageType.Double: p.value = ModelXml.Num(v); break;
                    case StorageType.Integer: p.value = int.Parse(v, CultureInfo.InvariantCulture); break;
                    case StorageType.ElementId: p.value = new ElementId(int.Parse(v, CultureInfo.InvariantCulture)); break;
                    default: p.value = v; break;
                }
            return p;
        }
    }
}
