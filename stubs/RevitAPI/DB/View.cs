// Stand-in for Revit's View (its level; templates are never active).
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class View : Element
    {
        internal bool isTemplate;

        protected View() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_Views; } }

        public bool IsTemplate { get { return isTemplate; } }
        /// <summary>The direction the view looks along (plans and the plain view: straight down).</summary>
        public virtual XYZ ViewDirection { get { return XYZ.BasisZ.Negate(); } }
        public Level GenLevel { get { return doc == null ? null : doc.Lookup(levelId) as Level; } }
        public XYZ Origin { get { return XYZ.Zero; } }
        public virtual ViewType ViewType { get { return this is ViewPlan ? ViewType.FloorPlan : ViewType.Undefined; } }

        /// <summary>A plan view's horizontal sketch plane at its level's elevation (none for other views).</summary>
        public SketchPlane SketchPlane
        {
            get
            {
                var level = GenLevel;
                return level == null ? null : new SketchPlane { plane = Plane.CreateByNormalAndOrigin(XYZ.BasisZ, new XYZ(0, 0, level.Elevation)) };
            }
        }

        internal override void Save(XElement x)
        {
            base.Save(x);
            if (isTemplate) x.SetAttributeValue("template", "true");
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            isTemplate = (bool?)x.Attribute("template") ?? false;
        }
    }
}
