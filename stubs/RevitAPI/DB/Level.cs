// Stand-in for Revit's Level: a named elevation (feet).
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class Level : Element
    {
        internal double elevation;

        protected Level() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_Levels; } }

        /// <summary>A new level at the elevation (feet), named "Level n" until renamed.</summary>
        public static Level Create(Document document, double elevation)
        {
            var l = new Level { elevation = elevation };
            l.name = "Level " + (document.elements.Values.OfType<Level>().Count() + 1);
            return document.Add(l);
        }

        public double Elevation { get { return elevation; } set { Touch(); elevation = value; } }

        public Reference GetPlaneReference() { return new Reference(this); }

        internal override IEnumerable<Parameter> ComputedParameters()
        {
            yield return Parameter.Computed(this, BuiltInParameter.LEVEL_ELEV, "Elevation", StorageType.Double, elevation);
        }

        internal override void Save(XElement x)
        {
            base.Save(x);
            x.SetAttributeValue("elevation", ModelXml.Num(elevation));
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            elevation = ModelXml.Num(x, "elevation", 0);
        }
    }
}
