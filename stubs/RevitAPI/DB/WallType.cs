// Stand-in for Revit's WallType: kind and width (the compound structure's layers).
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public enum WallKind { Unknown = -1, Basic, Curtain, Stacked }

    public class WallType : HostObjAttributes
    {
        internal WallKind kind = WallKind.Basic;

        protected WallType() { }

        public WallKind Kind { get { return kind; } }
        public double Width { get { return structure == null ? 0 : structure.GetWidth(); } }
        public override string FamilyName { get { return kind == WallKind.Curtain ? "Curtain Wall" : kind == WallKind.Stacked ? "Stacked Wall" : "Basic Wall"; } }
        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_Walls; } }

        internal override IEnumerable<Parameter> ComputedParameters()
        {
            foreach (var p in base.ComputedParameters()) yield return p;
            yield return Parameter.Computed(this, BuiltInParameter.WALL_ATTR_WIDTH_PARAM, "Width", StorageType.Double, Width);
        }

        internal override void Save(XElement x)
        {
            base.Save(x);
            x.SetAttributeValue("kind", kind);
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            kind = x.Attribute("kind") == null ? WallKind.Basic : (WallKind)Enum.Parse(typeof(WallKind), (string)x.Attribute("kind"), true);
        }
    }
}
