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
