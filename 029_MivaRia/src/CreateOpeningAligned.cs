/*
 * Runs the opening-creation command in aligned mode: it sets the shared static
 * App.CreateAlignedOpenings flag and then hands the same arguments to CreateOpening.ExecuteCmd,
 * returning its result unchanged.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.ExtensibleStorage;
using log4net.Config;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.UI;
using System.Windows.Forms;

namespace MivaRia
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.UsingCommandData)]
    public class CreateOpeningAligned : IExternalCommand
    {

        static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(CreateOpening));

        public Result Execute(
          ExternalCommandData commandData,
          ref string message,
          ElementSet elements)
        {

            // Set before the call so that code reached from ExecuteCmd can read it; nothing here
            // resets it afterwards.
            App.CreateAlignedOpenings = true;
            return CreateOpening.ExecuteCmd(commandData, ref message, elements);



        }

    }
}
