// Stand-in for Revit's DuctType: a duct run type with its routing preferences (see MEPCurveType) and the profile of its ducts (model file: shape="Round"; default rectangular).
using System;
using System.Xml.Linq;

namespace Autodesk.Revit.DB.Mechanical
{
    public class DuctType : MEPCurveType
    {
        internal ConnectorProfileType shape = ConnectorProfileType.Rectangular;

        protected DuctType() { }

        internal override void Save(XElement x) { base.Save(x); if (shape != ConnectorProfileType.Rectangular) x.SetAttributeValue("shape", shape); }
        internal override void Load(XElement x) { base.Load(x); shape = x.Attribute("shape") == null ? ConnectorProfileType.Rectangular : (ConnectorProfileType)Enum.Parse(typeof(ConnectorProfileType), (string)x.Attribute("shape"), true); }
    }
}
