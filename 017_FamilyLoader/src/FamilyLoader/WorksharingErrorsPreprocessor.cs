/*
 * Decides how a Revit transaction ends when failures are posted. Each failure message is shown to
 * the user and its failing element ids are traced. Warnings are deleted, and the result becomes
 * rollback as soon as any failure's definition is one of the listed worksharing editing failures,
 * matched by Guid through FailureDefinitionIdComparer. Otherwise Continue is returned, leaving the
 * remaining errors to Revit.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;

using Autodesk.Revit.DB;

using Autodesk.Revit.UI;

namespace FamilyLoader 
{
    /// <summary>
    /// Shows every failure of a transaction, deletes the warnings among them, and rolls the transaction
    /// back if any failure is a worksharing editing failure from the list below.
    /// </summary>
    class WorksharingErrorsPreprocessor : IFailuresPreprocessor
    {        // A list of errors that we want to deal with here, rather than pass to a more advanced error handler.
       /// <summary>
       /// Editing failures that stop a change in a workshared model, such as elements owned by
       /// others or out of date. Any one of them among the failures turns the result into rollback.
       /// </summary>
       static FailureDefinitionId[] s_editingRelatedIds = {
            BuiltInFailures.EditingFailures.CannotBorrowBusyContention,
            BuiltInFailures.EditingFailures.CannotCheckoutWorksets,
            BuiltInFailures.EditingFailures.CannotEditDeletedElements,
            BuiltInFailures.EditingFailures.CannotEditDeletedWorkset,
            BuiltInFailures.EditingFailures.CannotEditEditingElements,
            BuiltInFailures.EditingFailures.CannotEditElements,
            BuiltInFailures.EditingFailures.CannotEditRenamedWorkset,
            BuiltInFailures.EditingFailures.HaveNoPermissionToEdit,
            BuiltInFailures.EditingFailures.OutOfDateElements,
            BuiltInFailures.EditingFailures.OwnedByOther,
            BuiltInFailures.EditingFailures.OwnElementsOutOfDate,
            BuiltInFailures.EditingFailures.ReloadBeforeMakeEditable,
            BuiltInFailures.EditingFailures.ReloadNoGood,
            BuiltInFailures.EditingFailures.TemporaryChangesOutOfDate,
            BuiltInFailures.EditingFailures.TemporaryChangesTransparentPermissions,
            BuiltInFailures.EditingFailures.UnableToMakeSourceWorksetEditable,
            BuiltInFailures.EditingFailures.WorksetHasChangedInCentralFile
            };

        public FailureProcessingResult PreprocessFailures(FailuresAccessor failuresAccessor)
        {
            // Stays Continue unless a listed failure is found. One match is enough, and no later
            // failure can reset it.
            FailureProcessingResult processingResult = FailureProcessingResult.Continue;

            IList<FailureMessageAccessor> failures
                = failuresAccessor.GetFailureMessages();

            foreach (FailureMessageAccessor failure in failures)
            {
                // One modal dialog is shown per failure message, so several failures show several
                // dialogs before the result is returned.
                TaskDialog taskDialog = new TaskDialog("Worksharing Fehler");
                taskDialog.MainInstruction = "Fehlermeldung: " + failure.GetSeverity().ToString();
                taskDialog.MainContent = failure.GetDescriptionText();
                taskDialog.ExpandedContent = "Fehler Element Ids: " + string.Join(", ", failure.GetFailingElementIds());
                taskDialog.Show();
                Trace.WriteLine(string.Format("[{0}]: {1}", DateTime.Now, taskDialog.ExpandedContent));
                // Contains uses the comparer, so a failure matches a listed definition when their
                // Guids are equal.
                if (s_editingRelatedIds.Contains(failure.GetFailureDefinitionId(), new FailureDefinitionIdComparer()))
                {
                    processingResult = FailureProcessingResult.ProceedWithRollBack;
                }
                // Deleting each warning keeps Revit from showing its own dialog for it as well.
                if (failure.GetSeverity() == FailureSeverity.Warning)
                {
                    failuresAccessor.DeleteWarning(failure);
                }
            }

            return processingResult;
        }
    }

    /// <summary>
    /// Equality by Guid alone, with a hash taken from the same Guid, so separate
    /// FailureDefinitionId objects for one definition compare equal.
    /// </summary>
    class FailureDefinitionIdComparer : IEqualityComparer<FailureDefinitionId>
    {
        public bool Equals(FailureDefinitionId x, FailureDefinitionId y)
        {
            return x.Guid.Equals(y.Guid);
        }

        public int GetHashCode(FailureDefinitionId obj)
        {
            return obj.Guid.GetHashCode();
        }
    }
}
