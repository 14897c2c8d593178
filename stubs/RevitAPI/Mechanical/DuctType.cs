// Stand-in for Revit's DuctType: its shape and, in place of the routing preferences, the fitting symbols that join its runs (model file: shape="Round|Rectangular" elbow="symbol id" transition="symbol id").
using System.Xml.Linq;

namespace Autodesk.Revit.DB.Mechanical
{
    public class DuctType : ElementType
    {
        internal bool round;
        internal int elbowId = -1, transitionId = -1;

        protected DuctType() { }

        internal override void Save(XElement x)
        {
            base.Save(x);
            x.SetAttributeValue("shape", round ? "Round" : "Rectangular");
            if (elbowId != -1) x.SetAttributeValue("elbow", elbowId);
            if (transitionId != -1) x.SetAttributeValue("transition", transitionId);
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            round = (string)x.Attribute("shape") == "Round";
            elbowId = (int?)x.Attribute("elbow") ?? -1;
            transitionId = (int?)x.Attribute("transition") ?? -1;
        }
    }
}
