using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Windows.Forms;
using ViewTemplate_Add_In.Forms;
using ViewTemplate_Add_In.Resources;
using View = Autodesk.Revit.DB.View;

namespace ViewTemplate_Add_In.ExternalEventHandlers
{
    /// <summary> Class for handling the ApplyFilters external event related to the Execute method </summary>
    internal class ApplyFiltersHandler : IExternalEventHandler
    {

        #region Private properties

        /// <summary> TemplatesForm where the event has been triggered </summary>
        TemplatesForm TemplatesForm { get; set; }

        #endregion

        /// <summary> Class for handling the ApplyFiltersHandler external event related to the Execute method </summary>
        public ApplyFiltersHandler(TemplatesForm templatesForm)
        {
            // Execute checks TemplatesForm for null again, but this constructor already guarantees
            // it is never null.
            TemplatesForm = templatesForm ?? throw new ArgumentNullException(nameof(templatesForm));
        }

        /// <summary> Method for apply the filters </summary>
        public void Execute(UIApplication uiApp)
        {
            // Revit operations
            RevitOperations revitOperations = new RevitOperations(uiApp);

            try
            {
                // All four inputs must be set, otherwise nothing is applied and only the
                // input-data error is shown.
                if (TemplatesForm != null && TemplatesForm.ReferenceView != null && TemplatesForm.FiltersToBeApplied != null && TemplatesForm.TargetViews != null)
                {
                    // Get basic data
                    View referenceView = TemplatesForm.ReferenceView;
                    // Each entry holds three strings: the target view name, the count of newly
                    // applied filters and the count of filters processed.
                    var result = new System.Collections.Generic.List<string[]>();
                    // Filters resolved in this document, reused for every target view
                    var copiedFilters = new System.Collections.Generic.Dictionary<ElementId, FilterElement>();

                    // For each target view
                    foreach (View targetView in TemplatesForm.TargetViews)
                    {

                        // Detail of result per target view
                        string[] resultDetail = new string[3];
                        // This counter only counts filters that were not applied to the view
                        // before, so re-applying an existing filter leaves it unchanged.
                        int filterAppliedCounter = 0;
                        // Despite its name, this counter goes up once for every filter processed
                        // on this view, including ones that were already applied.
                        int filterDeletedCounter = 0;

                        // For each filter to be applied
                        foreach (FilterElement inputFilter in TemplatesForm.FiltersToBeApplied)
                        {

                            // Create variables
                            FilterElement filterToBeApplied = null;

                            // Get filter visibility in the reference view
                            bool isFilterVisible = referenceView.GetFilterVisibility(inputFilter.Id);

                            #region If an external file is being used: Get the filter in this document, rename it in this document or clone it and make it visible in this document

                            // A filter already resolved for an earlier target view is reused.
                            // If the filter does not belong to this document, it comes from
                            // the external file and must be copied or matched by name first.
                            if (copiedFilters.TryGetValue(inputFilter.Id, out filterToBeApplied))
                            {
                            }
                            else if (revitOperations.GetElementbyElementId(inputFilter.Id) == null || inputFilter.Document.Equals(TemplatesForm.ExternalFileDocument))
                            {
                                // If the filter is in the external file
                                if (TemplatesForm.ExternalFileDocument != null)
                                {
                                    // If there is an equal filter in this document communicate it
                                    FilterElement equalFilter = revitOperations.GetFilterElementHavingTheSameNameAs(inputFilter);
                                    // A filter with the same name in this document means the user
                                    // has to choose how to resolve the clash before anything is
                                    // copied.
                                    if (equalFilter != null)
                                    {
                                        using (CommunicationForm filterCommunicationForm = new CommunicationForm(inputFilter))
                                        {
                                        filterCommunicationForm.Icon = TemplatesForm.Icon;
                                        filterCommunicationForm.StartPosition = FormStartPosition.CenterScreen;
                                        filterCommunicationForm.ComminucationText = string.Format(VelvaTro.FilterInFileCommunication, inputFilter.Name);
                                        filterCommunicationForm.ShowDialog();

                                        // The action chosen here applies to this filter; unless it
                                        // is skipped, its result is reused for later target views.
                                        switch (filterCommunicationForm.Action)
                                        {
                                            case DialogResultAction.Replace:

                                                // Set the found filter 
                                                filterToBeApplied = equalFilter;

                                                break;
                                            // The copy is made before renaming, so if the user
                                            // cancels a later rename, the copied filter stays in
                                            // the document under its original name.
                                            case DialogResultAction.ImportAndRename:

                                                // Copy the filter in this document
                                                filterToBeApplied = revitOperations.CopyElementInThisDocument(inputFilter) as FilterElement;

                                                // Get the new name from th form
                                                while (true)
                                                {
                                                    // Only a "Name must be unique." error on the "name"
                                                    // parameter leads to asking again; any other
                                                    // ArgumentException ends the loop and keeps the
                                                    // copy's current name.
                                                    try
                                                    {
                                                        // Rename the new filter element
                                                        revitOperations.RenameElement(filterToBeApplied, filterCommunicationForm.NewName);
                                                        break;
                                                    }
                                                    catch (Autodesk.Revit.Exceptions.ArgumentException ex)
                                                    {
                                                        // Set if its not a name equality restriction
                                                        if (!ex.Message.Contains("Name must be unique.") || !ex.ParamName.Equals("name")) break;

                                                        // Allow to type another name if its a name equality restriction
                                                        filterCommunicationForm.ShowTheRenameForm();
                                                        // If the user leaves the rename prompt, the whole
                                                        // Execute returns at once, so later filters and
                                                        // target views are skipped and ApplyConfirmed is
                                                        // never called.
                                                        if (filterCommunicationForm.Action != DialogResultAction.ImportAndRename)
                                                        {
                                                            filterCommunicationForm.Close();
                                                            return;
                                                        }
                                                    }
                                                }

                                                filterCommunicationForm.Close();
                                                break;
                                            case DialogResultAction.ImportAndAutoRename:
                                                // Copy the filter in this document
                                                filterToBeApplied = revitOperations.CopyElementInThisDocument(inputFilter) as FilterElement;

                                                // Auto rename the new filter element
                                                revitOperations.AutoRenameFilterElement(filterToBeApplied);
                                                break;
                                            // If the user cancels or gives any other answer, only
                                            // this filter is skipped and processing goes on with
                                            // the next one.
                                            default:
                                                continue;
                                        }
                                        }
                                    }
                                    // If there is not an equal filter in this document
                                    else
                                    {
                                        // Copy the filter in this document
                                        filterToBeApplied = revitOperations.CopyElementInThisDocument(inputFilter) as FilterElement;
                                    }

                                }
                                // Communicate
                                else
                                {
                                    // A filter that is not in this document can only be imported
                                    // from an external file, so with no external file it is
                                    // reported and skipped.
                                    string message1 = string.Format(VelvaTro.ErrorFilterCanNotBeImported, inputFilter.Name);
                                    MessageBox.Show(message1, VelvaTro.ErrorMessageTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);

                                    // Go to next filter
                                    continue;
                                }
                            }
                            else
                            {
                                // The filter already belongs to this document, so it is applied as
                                // it is, with no copy.
                                filterToBeApplied = inputFilter;
                            }

                            #endregion

                            copiedFilters[inputFilter.Id] = filterToBeApplied;

                            // Check if the filter is being applied before applying it
                            if (!targetView.IsFilterApplied(filterToBeApplied.Id))
                            {
                                filterAppliedCounter++;
                            }

                            // The overrides are read with the id from the reference view
                            // (inputFilter), not with the id of the copied filter, because the
                            // reference view only knows its own filter ids.
                            OverrideGraphicSettings overrideGraphicSettings = referenceView.GetFilterOverrides(inputFilter.Id);
                            OverrideGraphicSettings overrideGraphicSettingsClone = revitOperations.ImportGraphicSettings(overrideGraphicSettings, TemplatesForm.ExternalFileDocument);

                            // Apply the filter and its information to the target view
                            revitOperations.ApplyOverrideGraphicSettings(targetView, filterToBeApplied, isFilterVisible, overrideGraphicSettingsClone);

                            // Increments the number of elements impoted
                            filterDeletedCounter++;

                            // Focus the form
                            TemplatesForm.Focus();
                        }

                        // These positions must match what ApplyConfirmed expects: 0 is the view
                        // name, 1 the applied count, 2 the processed count.
                        resultDetail.SetValue(targetView.Name, 0);
                        resultDetail.SetValue(filterAppliedCounter.ToString(), 1);
                        resultDetail.SetValue(filterDeletedCounter.ToString(), 2);
                        result.Add(resultDetail);
                    }
                    
                    // Communicate the result
                    TemplatesForm.ApplyConfirmed(result);
                }
                else
                {
                    MessageBox.Show(VelvaTro.ErrorApplyingFilterInputData, VelvaTro.ErrorMessageTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            catch (Exception ex)
            {
                // Communicate
                string message = string.Format(VelvaTro.ErrorApplyingFilter, ex.ToString());
                // ex.ToString() puts the full stack trace in the message box, while the other
                // handlers show only ex.Message.
                MessageBox.Show(message, VelvaTro.ErrorMessageTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary> Get the external handler's name </summary>
        public string GetName()
        {
            return "ApplyFiltersHandler";
        }

    }
}
