// Stand-in for Revit's FamilyParameter: a parameter of a family document (FamilyManager: name, group, type, instance or type
// parameter, shared GUID) with the formula or value of the family's type; kept in the family file as <FamilyParameter> rows.
using System;
using System.Globalization;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class FamilyParameter
    {
        internal FamilyParameter(string name, BuiltInParameterGroup group, ParameterType type, bool isInstance, Guid guid)
        {
            Definition = new InternalDefinition(name, BuiltInParameter.INVALID, type) { ParameterGroup = group };
            IsInstance = isInstance;
            GUID = guid;
        }

        public InternalDefinition Definition { get; private set; }
        /// <summary>The same id as the Parameter of that name that elements of the family carry here.</summary>
        public ElementId Id { get { return new ElementId(Math.Abs(Definition.Name.GetHashCode() % 1000000) + 1); } }
        public bool IsInstance { get; private set; }
        public bool IsShared { get { return GUID != Guid.Empty; } }
        public Guid GUID { get; private set; }
        public bool IsReadOnly { get { return false; } }
        public bool IsReporting { get { return false; } }
        public bool UserModifiable { get { return true; } }
        public bool CanAssignFormula { get { return StorageType != StorageType.ElementId; } }
        public string Formula { get; internal set; }
        public bool IsDeterminedByFormula { get { return !string.IsNullOrEmpty(Formula); } }
        public StorageType StorageType { get { return BindingMap.StorageFor(Definition.ParameterType); } }
        public DisplayUnitType DisplayUnitType { get { return StorageType == StorageType.Double ? DisplayUnitType.DUT_MILLIMETERS : DisplayUnitType.DUT_UNDEFINED; } }

        /// <summary>Stand-in only: the value of the family's type (double, int, string or ElementId; null when unset).</summary>
        public object Value { get; internal set; }

        // ---- the model file: <FamilyParameter name group="PG_.." ptype="Length" instance="true|false" [guid] [formula] [value]/> ----

        internal XElement Save()
        {
            var x = new XElement("FamilyParameter", new XAttribute("name", Definition.Name), new XAttribute("group", Definition.ParameterGroup),
                new XAttribute("ptype", Definition.ParameterType), new XAttribute("instance", IsInstance));
            if (IsShared) x.SetAttributeValue("guid", GUID);
            if (Formula != null) x.SetAttributeValue("formula", Formula);
            if (Value != null) x.SetAttributeValue("value", Value is double d ? ModelXml.Num(d) : Value is ElementId id ? id.IntegerValue.ToString() : Convert.ToString(Value, CultureInfo.InvariantCulture));
            return x;
        }

        internal static FamilyParameter Load(XElement x)
        {
            var p = new FamilyParameter((string)x.Attribute("name"),
                (BuiltInParameterGroup)Enum.Parse(typeof(BuiltInParameterGroup), (string)x.Attribute("group") ?? "PG_GENERAL"),
                (ParameterType)Enum.Parse(typeof(ParameterType), (string)x.Attribute("ptype") ?? "Text"),
                (bool?)x.Attribute("instance") ?? false, x.Attribute("guid") == null ? Guid.Empty : new Guid((string)x.Attribute("guid")));
            p.Formula = (string)x.Attribute("formula");
            string v = (string)x.Attribute("value");
            if (v != null)
            {
                switch (p.StorageType)
                {
                    case StorageType.Double: p.Value = ModelXml.Num(v); break;
                    case StorageType.Integer: p.Value = int.Parse(v, CultureInfo.InvariantCulture); break;
                    case StorageType.ElementId: p.Value = new ElementId(int.Parse(v, CultureInfo.InvariantCulture)); break;
                    default: p.Value = v; break;
                }
            }
            return p;
        }
    }
}
