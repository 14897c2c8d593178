namespace PositionNumbers
{
    using Autodesk.Revit.Attributes;
    using Autodesk.Revit.DB;
    using Autodesk.Revit.UI;

    /// <summary>
    /// Implements a configuration dialog
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    public class ConfigDialog : IExternalCommand
    {
        /// <summary>
        /// Runs the dialog
        /// </summary>
        /// <param name="commandData">the main command data</param>
        /// <param name="message">the error message (if any)</param>
        /// <param name="elements">the elements to display on failure</param>
        /// <returns>the status of the command</returns>
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            // Always reports failure without showing any dialog.
            return Result.Failed;
        }
    }
}
