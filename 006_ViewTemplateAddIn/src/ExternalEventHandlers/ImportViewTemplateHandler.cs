using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Linq;
using System.Windows.Forms;
using ViewTemplate_Add_In.Forms;
using ViewTemplate_Add_In.Resources;
using View = Autodesk.Revit.DB.View;

namespace ViewTemplate_Add_In.ExternalEventHandlers
{
    /// <summary> Class for handling the import view template handler for importing a view template related to the Execute method </summary>
    internal class ImportViewTemplateHandler : IExternalEventHandler
    {

        #region Private properties

        /// <summary> TemplatesForm where the event has been triggered </summary>
        TemplatesForm TemplatesForm { get; set; }

        #endregion

        /// <summary> Class for handling the import view template handler for importing a view template related to the Execute method </summary>
        public ImportViewTemplateHandler(TemplatesForm templatesForm)
        {
            // The form supplies the reference view and the external document, and receives the
            // confirmations.
            TemplatesForm = templatesForm ?? throw new ArgumentNullException(nameof(templatesForm));
        }

        /// <summary> Method for importing the view template </summary>
        public void Execute(UIApplication uiApp)
        {
            // Create a variable for the name of the imported view template
            string viewTemplateName = string.Empty;

            // Revit operations
            RevitOperations revitOperations = new RevitOperations(uiApp);

            try
            {
                // ReferenceView is needed for every branch below, because it is both the name
                // being matched and the element that gets copied.
                if (TemplatesForm != null && TemplatesForm.ReferenceView != null)
                {
                    // Get the view template having the same name
                    View existingViewTemplate = revitOperations.GetViewTemplateHavingTheSameNameAs(TemplatesForm.ReferenceView);

                    // If there is an existing view template with the same name
                    if (existingViewTemplate != null)
                    {
                        // Communicate the replacement
                        using (CommunicationForm templateCommunicationForm = new CommunicationForm(TemplatesForm.ReferenceView))
                        {
                        templateCommunicationForm.Icon = TemplatesForm.Icon;
                        templateCommunicationForm.StartPosition = FormStartPosition.CenterScreen;
                        templateCommunicationForm.ComminucationText = string.Format(VelvaTro.ViewTemplateCommunication, TemplatesForm.ReferenceView.Name);
                        templateCommunicationForm.ShowDialog();

                        // When names clash, the user's choice decides between merging filters into
                        // the existing template and importing a renamed copy.
                        switch (templateCommunicationForm.Action)
                        {
                            // Replace does not copy the template itself; it only clears the
                            // filters of the existing template and fills them again from the
                            // reference view.
                            case DialogResultAction.Replace:

                                // If there is an external document
                                if (TemplatesForm.ExternalFileDocument != null)
                                {
                                    // Remove all the filters by the found view template
                                    revitOperations.RemoveAllFiltersOf(existingViewTemplate);

                                    // Import all the filters of the reference view to the view template found
                                    var filterElements = TemplatesForm.ReferenceView.GetFilters().Select(id => TemplatesForm.ExternalFileDocument.GetElement(id) as FilterElement).DefaultIfEmpty();

                                    // DefaultIfEmpty yields one null when the view has no filters,
                                    // and the null check below skips it.
                                    foreach (FilterElement filterElement in filterElements)
                                    {
                                        if (filterElement != null)
                                        {
                                            bool isFilterVisible = TemplatesForm.ReferenceView.GetFilterVisibility(filterElement.Id);
                                            // Every filter is copied again, with no same-name
                                            // check, unlike the prompt used in
                                            // ApplyFiltersHandler.
                                            FilterElement filterToBeApplied = revitOperations.CopyElementInThisDocument(filterElement) as FilterElement;

                                            OverrideGraphicSettings overrideGraphicSettings = TemplatesForm.ReferenceView.GetFilterOverrides(filterElement.Id);
                                            OverrideGraphicSettings overrideGraphicSettingsClone = revitOperations.ImportGraphicSettings(overrideGraphicSettings, TemplatesForm.ExternalFileDocument);

                                            // Apply the filter and its information to the found view template
                                            revitOperations.ApplyOverrideGraphicSettings(existingViewTemplate, filterToBeApplied, isFilterVisible, overrideGraphicSettingsClone);
                                        }
                                    }

                                    // Focus the form
                                    TemplatesForm.Focus();

                                    // Communicate the confirmation
                                    TemplatesForm.ReplacedConfirmed(TemplatesForm.ReferenceView.Name);
                                    // This returns early so ImportConfirmed is not called as well;
                                    // Replace reports through ReplacedConfirmed instead.
                                    return;
                                }
                                // Communicate
                                else
                                {
                                    MessageBox.Show(VelvaTro.ErrorExternalDocumentNotFound, VelvaTro.ErrorMessageTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    return;
                                }
                            case DialogResultAction.ImportAndRename:

                                // Clone the reference view in this document
                                View viewToBeApplied = revitOperations.CopyElementInThisDocument(TemplatesForm.ReferenceView) as View;

                                // Change the name in this document
                                revitOperations.RenameElement(viewToBeApplied, templateCommunicationForm.NewName);
                                viewTemplateName = viewToBeApplied.Name;
                                break;
                            case DialogResultAction.ImportAndAutoRename:
                                // No rename is applied here; the name reported is whatever the
                                // copy gets in this document.
                                viewTemplateName = revitOperations.CopyElementInThisDocument(TemplatesForm.ReferenceView).Name;
                                break;
                            default:
                                // Cancel ends the handler with no confirmation and without giving
                                // focus back to the form.
                                return;
                        }
                        }
                    }
                    // If there is not an existing view template with the same name
                    else
                    {
                        viewTemplateName = revitOperations.CopyElementInThisDocument(TemplatesForm.ReferenceView).Name;
                    }

                    // Focus the form
                    TemplatesForm.Focus();

                    // Communicate the confirmation
                    TemplatesForm.ImportConfirmed(viewTemplateName);
                }
                else
                {
                    MessageBox.Show(VelvaTro.ErrorImportViewTemplateInputData, VelvaTro.ErrorMessageTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    TemplatesForm.Focus();
                }
            }
            catch (Exception ex)
            {
                // Communicate
                string message = string.Format(VelvaTro.ErrorImportViewTemplate, ex.ToString());
                MessageBox.Show(message, VelvaTro.ErrorMessageTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);

                // Focus the form
                TemplatesForm.Focus();
            }
        }

        /// <summary> Get the external handler's name </summary>
        public string GetName()
        {
            return "ImportViewTemplateHandler";
        }

    }
}
