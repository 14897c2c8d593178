// Stand-in for Revit's View3D: a 3D view with its viewing directions (model file attributes viewDirection, upDirection; by default from above-front).
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class View3D : View
    {
        internal XYZ viewDirection = new XYZ(-1, 1, -1).Normalize(), upDirection;

        protected View3D() { }

        public override XYZ ViewDirection { get { return viewDirection; } }
        /// <summary>Up on the screen: as given, else the vertical turned square to the view direction (Y for a view straight along Z).</summary>
        public XYZ UpDirection { get { return upDirection ?? (System.Math.Abs(viewDirection.Z) > 0.999 ? XYZ.BasisY : (XYZ.BasisZ - viewDirection * viewDirection.Z).Normalize()); } }
        public XYZ RightDirection { get { return UpDirection.CrossProduct(viewDirection); } }

        internal override void Save(XElement x)
        {
            base.Save(x);
            x.SetAttributeValue("viewDirection", ModelXml.Xyz(viewDirection));
            if (upDirection != null) x.SetAttributeValue("upDirection", ModelXml.Xyz(upDirection));
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            if (x.Attribute("viewDirection") != null) viewDirection = ModelXml.ParseXyz((string)x.Attribute("viewDirection")).Normalize();
            if (x.Attribute("upDirection") != null) upDirection = ModelXml.ParseXyz((string)x.Attribute("upDirection")).Normalize();
        }
    }
}
