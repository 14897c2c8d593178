// Stand-in for Revit's PipingSystem, PipingSystemType and PipeSystemType: a piping system names its classification (model attribute systemType).
using System.Xml.Linq;

namespace Autodesk.Revit.DB.Plumbing
{
    public enum PipeSystemType { UndefinedSystemType = 0, SupplyHydronic = 7, ReturnHydronic = 8, SanitaryDrain = 16, DomesticHotWater = 19, DomesticColdWater = 20, OtherPipe = 24 }

    public class PipingSystem : MEPSystem
    {
        internal PipeSystemType systemType;
        protected PipingSystem() { }
        /// <summary>
        /// Pipe category here, unlike Revit, where piping systems are in the piping system
        /// category.
        /// </summary>
        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_PipeCurves; } }
        public PipeSystemType SystemType { get { return systemType; } }

        internal override void Save(XElement x) { base.Save(x); x.SetAttributeValue("systemType", systemType); }
        internal override void Load(XElement x)
        {
            base.Load(x);
            systemType = x.Attribute("systemType") == null ? PipeSystemType.UndefinedSystemType : (PipeSystemType)System.Enum.Parse(typeof(PipeSystemType), (string)x.Attribute("systemType"));
        }
    }

    public class PipingSystemType : MEPSystemType
    {
        protected PipingSystemType() { }
    }
}
