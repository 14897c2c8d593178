// Stand-in for Revit's AreaVolumeSettings: the document's area and volume computation switches.
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class AreaVolumeSettings : Element
    {
        private bool computeVolumes;

        protected AreaVolumeSettings() { }

        public bool ComputeVolumes { get { return computeVolumes; } set { Touch(); computeVolumes = value; } }

        /// <summary>The document's settings element, made on first use.</summary>
        public static AreaVolumeSettings GetAreaVolumeSettings(Document document)
        {
            return document.elements.Values.OfType<AreaVolumeSettings>().FirstOrDefault() ?? document.Add(new AreaVolumeSettings { name = "Area and Volume Computations" });
        }
    }
}
