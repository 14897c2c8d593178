using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using log4net;
using UIApp = Autodesk.Revit.UI.UIApplication;
using DalroMex;

namespace TorraRia
{
    [Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)]
    public class TransmitParameter : IExternalCommand
    {

        /// <summary>
        /// Logs under the UpdateParameter type name.
        /// </summary>
        static readonly ILog log = LogManager.GetLogger(typeof(UpdateParameter));

        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            //Check if license for magicWall is valid. If not add-in will not execute.
            if (!Manager.Instance.IsValidLicense(false))
            {
                // return result cancelled because add-in was properly loaded
                // but magicWall license is invalid
                return Result.Cancelled;
            }
            return Run(commandData);
        }

        /// <summary>
        /// The command's work once the licence check has passed.
        /// </summary>
        internal Result Run(ExternalCommandData commandData)
        {
            Document doc = commandData.Application.ActiveUIDocument.Document;

            TorraRia.Data info = new TorraRia.Data();

            //get selection EntityTypes and ParameterGroups (for not opened Documents)
            if (!(TorraRia.Data.ObtainData(doc)))
                return Result.Failed;

            App.m_thisApp.ShowForm();


            return Result.Succeeded;
        }
    }
}
