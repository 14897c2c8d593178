using Autodesk.Revit.UI;
using System;
using System.Windows.Forms;
using ViewTemplate_Add_In.Forms;
using ViewTemplate_Add_In.Resources;

namespace ViewTemplate_Add_In.ExternalEventHandlers
{
    /// <summary> Class for handling the selet external file handler for selecting an external file related to the Execute method </summary>
    internal class SelectExternalFileHandler : IExternalEventHandler
    {

        #region Private properties

        /// <summary> TemplatesForm where the event has been triggered </summary>
        TemplatesForm TemplatesForm { get; set; }

        #endregion

        /// <summary> Class for handling the select external file handler for selecting an external file related to the Execute method </summary>
        public SelectExternalFileHandler(TemplatesForm templatesForm)
        {
            // The form supplies the file path and receives the opened document and its
            // RevitOperations.
            TemplatesForm = templatesForm ?? throw new ArgumentNullException(nameof(templatesForm));
        }

        /// <summary> Method for selecting the external file </summary>
        public void Execute(UIApplication uiApp)
        {
            // Revit operations
            RevitOperations revitOperations = new RevitOperations(uiApp);
            
            // Every failure path calls SelectionFailed before the message box, so the form can
            // restore its state.
            try
            {
                // Select the external file
                if (TemplatesForm != null && !string.IsNullOrEmpty(TemplatesForm.FilePath))
                {
                    // This assigns the opened document to the form before checking it for null, so
                    // a failed open leaves ExternalFileDocument null.
                    TemplatesForm.ExternalFileDocument = revitOperations.OpenExternalDocumentForm(TemplatesForm.FilePath);
                }
                else
                {
                    // If TemplatesForm were null this line would throw, but the constructor
                    // prevents that, so only an empty path gets here.
                    TemplatesForm.SelectionFailed();
                    MessageBox.Show(VelvaTro.ErrorNotValidPath, VelvaTro.ErrorMessageTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                // Get the filters from the selected document
                if (TemplatesForm.ExternalFileDocument != null)
                {

                    // Gets the RevitOperations
                    revitOperations = new RevitOperations(TemplatesForm.ExternalFileDocument);
                    // A second RevitOperations is built on the external document so later reads
                    // target that file rather than the active one.
                    TemplatesForm.ExternalRevitOperations = revitOperations;

                    // Communicate the confirmation
                    TemplatesForm.SelectionConfirmed();
                }
                // Communicate
                else
                {
                    TemplatesForm.SelectionFailed();
                    MessageBox.Show(VelvaTro.ErrorExternalDocumentNotFound, VelvaTro.ErrorMessageTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            catch (Exception ex)
            {
                TemplatesForm.SelectionFailed();
                // Communicate
                string message = string.Format(VelvaTro.ErrorReadingExternalRevitFile, ex.Message);
                MessageBox.Show(message, VelvaTro.ErrorMessageTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary> Get the external handler's name </summary>
        public string GetName()
        {
            return "SelectExternalFileHandler";
        }

    }
}
