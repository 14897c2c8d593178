// Stand-in for Revit's Autodesk.Revit.DB.Analysis.EnergyAnalysisDetailModel.
using System.Linq;

namespace Autodesk.Revit.DB.Analysis
{
    public class EnergyAnalysisDetailModel : Element
    {
        protected EnergyAnalysisDetailModel() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_EnergyAnalysisModel; } }

        public static EnergyAnalysisDetailModel GetMainEnergyAnalysisDetailModel(Document document)
        {
            return new FilteredElementCollector(document).OfClass(typeof(EnergyAnalysisDetailModel)).Cast<EnergyAnalysisDetailModel>().FirstOrDefault();
        }
    }
}
