// Stand-in for Revit's MEPCurve: a duct, pipe or cable tray run.
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class MEPCurve : HostObject
    {
        /// <summary>The section (model file: width and height, or diameter, in feet).</summary>
        internal ConnectorProfileType shape = ConnectorProfileType.Rectangular;
        internal double width, height, diameter;

        protected MEPCurve() { }

        public ConnectorManager ConnectorManager { get { return new ConnectorManager(this); } }

        internal override void Save(XElement x)
        {
            base.Save(x);
            if (shape == ConnectorProfileType.Round) x.SetAttributeValue("diameter", ModelXml.Num(diameter));
            else if (width != 0 || height != 0) { x.SetAttributeValue("width", ModelXml.Num(width)); x.SetAttributeValue("height", ModelXml.Num(height)); }
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            shape = x.Attribute("diameter") != null ? ConnectorProfileType.Round : ConnectorProfileType.Rectangular;
            diameter = ModelXml.Num(x, "diameter", 0);
            width = ModelXml.Num(x, "width", 0);
            height = ModelXml.Num(x, "height", 0);
        }
    }
}
