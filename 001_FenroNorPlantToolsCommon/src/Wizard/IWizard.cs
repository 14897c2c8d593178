/*
 * Supplies wizard pages in order: a startup page, then the next and previous page relative to the
 * current one. It also raises an event when a page's completed status changes.
 */
using System;

namespace FenroNor.PlantToolsCommon.Wizard
{
    public interface IWizard: IDisposable
    {
        IWizardPage GetStartupPage();
        IWizardPage GetNextPage(IWizardPage currentPage);
        IWizardPage GetPreviousPage(IWizardPage currentPage);
        event EventHandler PageCompletedStatusChanged;
        string WizardName { get; }
    }
}
