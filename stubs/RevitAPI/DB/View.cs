// Stand-in for Revit's View (its level; templates are never active; its filters with their visibility and overrides, saved as <Filter> children).
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class View : Element
    {
        internal bool isTemplate;
        internal readonly List<int> filterIds = new List<int>();
        internal readonly Dictionary<int, bool> filterVisibility = new Dictionary<int, bool>();
        internal readonly Dictionary<int, OverrideGraphicSettings> filterOverrides = new Dictionary<int, OverrideGraphicSettings>();

        protected View() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_Views; } }

        public bool IsTemplate { get { return isTemplate; } }
        /// <summary>The direction the view looks along (plans and the plain view: straight down).</summary>
        public virtual XYZ ViewDirection { get { return XYZ.BasisZ.Negate(); } }
        public Level GenLevel { get { return doc == null ? null : doc.Lookup(levelId) as Level; } }
        /// <summary>
        /// Always the zero point here. In Revit this is the view's own origin.
        /// </summary>
        public XYZ Origin { get { return XYZ.Zero; } }
        /// <summary>
        /// Unless a subclass overrides it, a ViewPlan reports FloorPlan and any other view reports
        /// Undefined. Revit reports each view's own type.
        /// </summary>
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

        public string ViewName { get { return Name; } }

        /// <summary>View names are unique.</summary>
        public override string Name
        {
            get { return base.Name; }
            set { SetUniqueName(typeof(View), value); }
        }

        // ---- filters ----

        public ICollection<ElementId> GetFilters() { return filterIds.Select(i => new ElementId(i)).ToList(); }
        public bool IsFilterApplied(ElementId filterElementId) { return filterIds.Contains(filterElementId.IntegerValue); }

        public void AddFilter(ElementId filterElementId)
        {
            if (!(doc.GetElement(filterElementId) is FilterElement))
                throw new Autodesk.Revit.Exceptions.ArgumentException("The element is not a filter of this document.", "filterElementId");
            if (IsFilterApplied(filterElementId)) return;
            Touch();
            filterIds.Add(filterElementId.IntegerValue);
            filterVisibility[filterElementId.IntegerValue] = true;
            filterOverrides[filterElementId.IntegerValue] = new OverrideGraphicSettings();
        }

        public void RemoveFilter(ElementId filterElementId)
        {
            RequireFilter(filterElementId);
            Touch();
            filterIds.Remove(filterElementId.IntegerValue);
        }

        public bool GetFilterVisibility(ElementId filterElementId) { RequireFilter(filterElementId); return filterVisibility[filterElementId.IntegerValue]; }
        public OverrideGraphicSettings GetFilterOverrides(ElementId filterElementId) { RequireFilter(filterElementId); return new OverrideGraphicSettings(filterOverrides[filterElementId.IntegerValue]); }

        /// <summary>Adds the filter first when the view does not have it.</summary>
        public void SetFilterVisibility(ElementId filterElementId, bool visibility)
        {
            AddFilter(filterElementId);
            Touch();
            filterVisibility[filterElementId.IntegerValue] = visibility;
        }

        /// <summary>Adds the filter first when the view does not have it.</summary>
        public void SetFilterOverrides(ElementId filterElementId, OverrideGraphicSettings settings)
        {
            AddFilter(filterElementId);
            Touch();
            filterOverrides[filterElementId.IntegerValue] = new OverrideGraphicSettings(settings);
        }

        private void RequireFilter(ElementId filterElementId)
        {
            if (!IsFilterApplied(filterElementId))
                throw new Autodesk.Revit.Exceptions.ArgumentException("The filter is not applied to the view.", "filterElementId");
        }

        /// <summary>A copy in another document: the filter and pattern ids of the source document mapped to the target's.</summary>
        internal void MapReferences(System.Func<ElementId, ElementId> map)
        {
            var ids = filterIds.ToList();
            var visible = new Dictionary<int, bool>(filterVisibility);
            var overrides = new Dictionary<int, OverrideGraphicSettings>(filterOverrides);
            filterIds.Clear(); filterVisibility.Clear(); filterOverrides.Clear();
            foreach (int i in ids)
            {
                int j = map(new ElementId(i)).IntegerValue;
                var o = overrides[i];
                filterIds.Add(j);
                filterVisibility[j] = visible[i];
                filterOverrides[j] = new OverrideGraphicSettings().SetCutFillPatternId(map(o.CutFillPatternId)).SetCutLinePatternId(map(o.CutLinePatternId))
                    .SetProjectionFillPatternId(map(o.ProjectionFillPatternId)).SetProjectionLinePatternId(map(o.ProjectionLinePatternId));
            }
        }

        internal override void Save(XElement x)
        {
            base.Save(x);
            if (isTemplate) x.SetAttributeValue("template", "true");
            foreach (int i in filterIds)
            {
                var f = new XElement("Filter", new XAttribute("id", i), new XAttribute("visible", filterVisibility[i]));
                filterOverrides[i].Save(f);
                x.Add(f);
            }
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            isTemplate = (bool?)x.Attribute("template") ?? false;
            filterIds.Clear(); filterVisibility.Clear(); filterOverrides.Clear();
            foreach (var f in x.Elements("Filter"))
            {
                int i = (int)f.Attribute("id");
                filterIds.Add(i);
                filterVisibility[i] = (bool?)f.Attribute("visible") ?? true;
                filterOverrides[i] = OverrideGraphicSettings.Load(f);
            }
        }
    }
}
