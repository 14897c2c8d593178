// Stand-in for Revit's CompoundStructure: the layers of a wall (floor, roof) type.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public enum CompoundStructureError { None, LayerWidthTooSmall, MaterialMissing }

    public class CompoundStructure
    {
        private List<CompoundStructureLayer> layers = new List<CompoundStructureLayer>();

        private CompoundStructure() { }

        public static CompoundStructure CreateSimpleCompoundStructure(IList<CompoundStructureLayer> layers)
        {
            return new CompoundStructure { layers = layers.Select(l => l.Copy()).ToList() };
        }

        public int LayerCount { get { return layers.Count; } }

        public IList<CompoundStructureLayer> GetLayers() { return layers.Select(l => l.Copy()).ToList(); }
        public double GetWidth() { return layers.Sum(l => l.Width); }

        /// <summary>Valid when every layer has a positive width; errors by layer index.</summary>
        public bool IsValid(Document doc, out IDictionary<int, CompoundStructureError> errMap, out IDictionary<int, int> twoLayerErrorsMap)
        {
            // Only layer widths are checked here, with membrane layers allowed zero width, and
            // twoLayerErrorsMap is always left empty. Revit's IsValid also checks further layer
            // rules.
            errMap = new Dictionary<int, CompoundStructureError>();
            twoLayerErrorsMap = new Dictionary<int, int>();
            for (int i = 0; i < layers.Count; i++)
                if (layers[i].Width <= 0 && layers[i].Function != MaterialFunctionAssignment.Membrane) errMap[i] = CompoundStructureError.LayerWidthTooSmall;
            return layers.Count > 0 && errMap.Count == 0;
        }

        internal CompoundStructure Copy() { return CreateSimpleCompoundStructure(layers); }

        internal XElement Save()
        {
            return new XElement("CompoundStructure", layers.Select(l => new XElement("Layer",
                new XAttribute("width", ModelXml.Num(l.Width)), new XAttribute("function", l.Function), new XAttribute("material", l.MaterialId.IntegerValue))));
        }

        internal static CompoundStructure Load(XElement x)
        {
            return CreateSimpleCompoundStructure(x.Elements("Layer").Select(l => new CompoundStructureLayer(
                ModelXml.Num((string)l.Attribute("width")),
                (MaterialFunctionAssignment)System.Enum.Parse(typeof(MaterialFunctionAssignment), (string)l.Attribute("function") ?? "Structure"),
                new ElementId((int?)l.Attribute("material") ?? -1))).ToList());
        }
    }
}
