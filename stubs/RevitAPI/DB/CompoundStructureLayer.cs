// Stand-in for Revit's CompoundStructureLayer and MaterialFunctionAssignment.
namespace Autodesk.Revit.DB
{
    public enum MaterialFunctionAssignment { None, Structure, Substrate, Insulation, Finish1, Finish2, Membrane, StructuralDeck }

    public class CompoundStructureLayer
    {
        public CompoundStructureLayer() : this(0, MaterialFunctionAssignment.Structure, ElementId.InvalidElementId) { }

        public CompoundStructureLayer(double width, MaterialFunctionAssignment function, ElementId materialId)
        {
            Width = width; Function = function; MaterialId = materialId;
        }

        public double Width { get; set; }
        public MaterialFunctionAssignment Function { get; set; }
        public ElementId MaterialId { get; set; }

        internal CompoundStructureLayer Copy() { return new CompoundStructureLayer(Width, Function, MaterialId); }
    }
}
