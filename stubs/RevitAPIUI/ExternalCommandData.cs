// Stand-in for Revit's ExternalCommandData: what a command gets.
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
    public class ExternalCommandData
    {
        /// <summary>Stand-in only: the host (and tests) make it for a command run.</summary>
        public ExternalCommandData(UIApplication application) { Application = application; }

        public UIApplication Application { get; private set; }
        public IDictionary<string, string> JournalData { get; set; } = new Dictionary<string, string>();
        public View View { get { var d = Application.ActiveUIDocument; return d == null ? null : d.ActiveView; } }
    }
}
