// Stand-in for Revit's Parameter: a stored value of an element (or one computed from it), typed by StorageType.
using System;
using System.Globalization;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class Parameter
    {
        internal Element owner;
        internal Definition definition;
        internal StorageType storage;
        internal object value;
        internal bool readOnly;
        internal Guid guid = Guid.Empty;

        internal Parameter(Element owner, Definition definition, StorageType storage, object value)
        {
            this.owner = owner; this.definition = definition; this.storage = storage; this.value = value;
        }

        internal static Parameter Computed(Element owner, BuiltInParameter bip, string name, StorageType storage, object value)
        {
            return new Parameter(owner, new InternalDefinition(name, bip, ParameterType.Invalid), storage, value) { readOnly = true };
        }

        internal BuiltInParameter BuiltIn { get { var d = definition as InternalDefinition; return d == null ? BuiltInParameter.INVALID : d.BuiltInParameter; } }

        public Definition Definition { get { return definition; } }
        public StorageType StorageType { get { return storage; } }
        public bool IsReadOnly { get { return readOnly; } }
        public bool IsShared { get { return guid != Guid.Empty; } }
        public bool HasValue { get { return value != null; } }
        public Element Element { get { return owner; } }
        public ElementId Id { get { return new ElementId(BuiltIn != BuiltInParameter.INVALID ? (int)BuiltIn : Math.Abs(definition.Name.GetHashCode() % 1000000) + 1); } }

        public Guid GUID
        {
            get
            {
                if (!IsShared) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The parameter is not a shared parameter.");
                return guid;
            }
        }

        public double AsDouble() { return storage == StorageType.Double && value != null ? (double)value : 0; }
        public int AsInteger() { return storage == StorageType.Integer && value != null ? (int)value : 0; }
        public string AsString() { return storage == StorageType.String ? (string)value : null; }
        public ElementId AsElementId() { return storage == StorageType.ElementId && value != null ? (ElementId)value : ElementId.InvalidElementId; }

        public string AsValueString()
        {
            switch (storage)
            {
                case StorageType.Double: return AsDouble().ToString("0.###", CultureInfo.CurrentCulture);
                case StorageType.Integer: return definition.ParameterType == ParameterType.YesNo ? (AsInteger() != 0 ? "Yes" : "No") : AsInteger().ToString(CultureInfo.CurrentCulture);
                case StorageType.ElementId:
                    var e = owner.doc == null ? null : owner.doc.GetElement(AsElementId());
                    return e == null ? (AsElementId().IntegerValue == -1 ? "" : AsElementId().ToString()) : e.Name;
                case StorageType.String: return AsString();
            }
            return null;
        }

        /// <summary>Angles show in degrees, lengths in millimetres, other doubles as stored.</summary>
        public DisplayUnitType DisplayUnitType
        {
            get
            {
                if (storage != StorageType.Double) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The parameter does not hold a number.");
                return definition.ParameterType == ParameterType.Angle ? DisplayUnitType.DUT_DECIMAL_DEGREES : definition.ParameterType == ParameterType.Length ? DisplayUnitType.DUT_MILLIMETERS : DisplayUnitType.DUT_GENERAL;
            }
        }

        /// <summary>Sets a number given in the parameter's display unit (current culture's digits).</summary>
        public bool SetValueString(string valueString)
        {
            double v;
            if (storage != StorageType.Double || !double.TryParse(valueString, NumberStyles.Float, CultureInfo.CurrentCulture, out v)) return false;
            return Set(UnitUtils.ConvertToInternalUnits(v, DisplayUnitType));
        }

        public bool Set(double v) { return Put(StorageType.Double, v); }
        public bool Set(int v) { return Put(StorageType.Integer, v); }
        public bool Set(string v) { return Put(StorageType.String, v); }
        public bool Set(ElementId v) { return Put(StorageType.ElementId, v); }

        private bool Put(StorageType kind, object v)
        {
            if (readOnly) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The parameter is read-only.");
            if (kind != storage) return false;
            owner.Touch();
            value = v;
            owner.ParameterChanged(this);
            return true;
        }

        // ---- the model file ----

        internal XElement Save()
        {
            var x = new XElement("Parameter");
            if (BuiltIn != BuiltInParameter.INVALID)
            {
                x.SetAttributeValue("bip", Enum.IsDefined(typeof(BuiltInParameter), BuiltIn) ? BuiltIn.ToString() : ((int)BuiltIn).ToString(CultureInfo.InvariantCulture));
                if (definition.Name != BuiltIn.ToString()) x.SetAttributeValue("name", definition.Name);
            }
            else x.SetAttributeValue("name", definition.Name);
            x.SetAttributeValue("type", storage.ToString());
            if (definition.ParameterType != ParameterType.Invalid) x.SetAttributeValue("ptype", definition.ParameterType.ToString());
            if (value != null)
                x.SetAttributeValue("value", storage == StorageType.Double ? ModelXml.Num((double)value) : storage == StorageType.ElementId ? ((ElementId)value).IntegerValue.ToString() : Convert.ToString(value, CultureInfo.InvariantCulture));
            if (IsShared) x.SetAttributeValue("guid", guid.ToString());
            if (readOnly) x.SetAttributeValue("readonly", "true");
            return x;
        }

        internal static Parameter Load(Element owner, XElement x)
        {
            var storage = (StorageType)Enum.Parse(typeof(StorageType), (string)x.Attribute("type") ?? "String", true);
            var ptype = x.Attribute("ptype") == null ? ParameterType.Invalid : (ParameterType)Enum.Parse(typeof(ParameterType), (string)x.Attribute("ptype"), true);
            var guid = x.Attribute("guid") == null ? Guid.Empty : Guid.Parse((string)x.Attribute("guid"));
            string name = (string)x.Attribute("name");
            Definition def;
            if (x.Attribute("bip") != null)
            {
                var bip = (BuiltInParameter)ModelXml.ParameterId((string)x.Attribute("bip"));
                def = new InternalDefinition(name ?? bip.ToString(), bip, ptype);
            }
            else def = owner.doc != null ? owner.doc.DefinitionFor(name, guid, ptype) : new InternalDefinition(name, BuiltInParameter.INVALID, ptype);
            string v = (string)x.Attribute("value");
            object value = null;
            if (v != null)
                switch (storage)
                {
                    case StorageType.Double: value = ModelXml.Num(v); break;
                    case StorageType.Integer: value = int.Parse(v, CultureInfo.InvariantCulture); break;
                    case StorageType.ElementId: value = new ElementId(int.Parse(v, CultureInfo.InvariantCulture)); break;
                    default: value = v; break;
                }
            return new Parameter(owner, def, storage, value) { guid = guid, readOnly = (bool?)x.Attribute("readonly") ?? false };
        }
    }
}
