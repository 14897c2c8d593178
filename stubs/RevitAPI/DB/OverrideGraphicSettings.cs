// Stand-in for Revit's OverrideGraphicSettings (2019 API): the cut and projection fill and line pattern ids of a view's filter overrides, kept in the model file as attributes of the view's <Filter>.
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class OverrideGraphicSettings
    {
        public OverrideGraphicSettings() { }

        public OverrideGraphicSettings(OverrideGraphicSettings other)
        {
            CutFillPatternId = other.CutFillPatternId;
            CutLinePatternId = other.CutLinePatternId;
            ProjectionFillPatternId = other.ProjectionFillPatternId;
            ProjectionLinePatternId = other.ProjectionLinePatternId;
        }

        public ElementId CutFillPatternId { get; private set; } = ElementId.InvalidElementId;
        public ElementId CutLinePatternId { get; private set; } = ElementId.InvalidElementId;
        public ElementId ProjectionFillPatternId { get; private set; } = ElementId.InvalidElementId;
        public ElementId ProjectionLinePatternId { get; private set; } = ElementId.InvalidElementId;

        public OverrideGraphicSettings SetCutFillPatternId(ElementId id) { CutFillPatternId = id; return this; }
        public OverrideGraphicSettings SetCutLinePatternId(ElementId id) { CutLinePatternId = id; return this; }
        public OverrideGraphicSettings SetProjectionFillPatternId(ElementId id) { ProjectionFillPatternId = id; return this; }
        public OverrideGraphicSettings SetProjectionLinePatternId(ElementId id) { ProjectionLinePatternId = id; return this; }

        internal void Save(XElement x)
        {
            x.SetAttributeValue("cutFill", CutFillPatternId.IntegerValue);
            x.SetAttributeValue("cutLine", CutLinePatternId.IntegerValue);
            x.SetAttributeValue("projectionFill", ProjectionFillPatternId.IntegerValue);
            x.SetAttributeValue("projectionLine", ProjectionLinePatternId.IntegerValue);
        }

        internal static OverrideGraphicSettings Load(XElement x)
        {
            System.Func<string, ElementId> id = n => new ElementId((int?)x.Attribute(n) ?? -1);
            return new OverrideGraphicSettings { CutFillPatternId = id("cutFill"), CutLinePatternId = id("cutLine"), ProjectionFillPatternId = id("projectionFill"), ProjectionLinePatternId = id("projectionLine") };
        }
    }
}
