using Autodesk.Revit.UI;
using System;
using System.Windows.Forms;
using ViewTemplate_Add_In.Forms;
using ViewTemplate_Add_In.Resources;

namespace ViewTemplate_Add_In.ExternalEventHandlers
{
    /// <summary> Class for handling the handler for closing an external Revit file for closing an external Revit file </summary>
    internal class DeselectExternalFileHandler : IExternalEventHandler
    {
        #region Private properties
        /// <summary> TemplatesForm where the event has been triggered </summary>
        TemplatesForm TemplatesForm { get; set; }
        #endregion

        /// <summary> Class for handling the handler for closing an external Revit file for closing an external Revit file </summary>
        public DeselectExternalFileHandler(TemplatesForm templatesForm)
        {
            // The form is kept so this handler can report success or failure back to it after the
            // event runs.
            TemplatesForm = templatesForm ?? throw new ArgumentNullException(nameof(templatesForm));
        }

        /// <summary> Method for closing the external file </summary>
        public void Execute(UIApplication uiApp)
        {

            // Every failure path calls DeselectionFailed before the message box, so the form can
            // restore its state whatever went wrong.
            try
            {
                // If the external document has being defined
                if (TemplatesForm.ExternalFileDocument != null)
                {
                    // Close the external file
                    TemplatesForm.ExternalFileDocument.Close(false);

                    // Communicate the confirmation
                    TemplatesForm.DeselectionConfirmed();
                }
                // Communicate
                else
                {
                    // Having no external document to close counts as a failure, not as a no-op
                    // success.
                    TemplatesForm.DeselectionFailed();
                    MessageBox.Show(VelvaTro.ErrorExternalDocumentNotFound, VelvaTro.ErrorMessageTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            catch (Exception ex)
            {
                TemplatesForm.DeselectionFailed();
                // Communicate
                string message = string.Format(VelvaTro.ErrorClosingExternalRevitFile, ex.Message);
                MessageBox.Show(message, VelvaTro.ErrorMessageTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary> Get the external handler's name </summary>
        public string GetName()
        {
            return "DeselectExternalFileHandler";
        }
    }
}
