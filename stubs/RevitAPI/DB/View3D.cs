// Stand-in for Revit's View3D: a 3D view with its viewing directions (model file attributes viewDirection, upDirection; a plan from above by default).
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class View3D : View
    {
        internal XYZ viewDirection = XYZ.BasisZ, upDirection = XYZ.BasisY;

        protected View3D() { }

        /// <summary>Points from the model towards the viewer.</summary>
        public XYZ ViewDirection { get { return viewDirection; } }
        public XYZ UpDirection { get { return upDirection; } }
        public XYZ RightDirection { get { return upDirection.CrossProduct(viewDirection); } }

        internal override void Save(XElement x)
        {
            base.Save(x);
            x.SetAttributeValue("viewDirection", ModelXml.Xyz(viewDirection));
            x.SetAttributeValue("upDirection", ModelXml.Xyz(upDirection));
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            if (x.Attribute("viewDirection") != null) viewDirection = ModelXml.ParseXyz((string)x.Attribute("viewDirection")).Normalize();
            if (x.Attribute("upDirection") != null) upDirection = ModelXml.ParseXyz((string)x.Attribute("upDirection")).Normalize();
        }
    }
}
