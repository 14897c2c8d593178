/*
 * Describes one wizard page: its hosted control, display texts and completion state.
 * OnEnterWizardPage and OnLeaveWizardPage are called on entry and exit, and events report changes
 * to completion and page number.
 */
using System;
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon.Wizard
{
    public interface IWizardPage
    {
        Control Control { get; }
        bool IsCompleted { get; }
        string PageDescription { get; }
        string PageName { get; }
        string PageNumber { get;}
        string PageTitle { get; }
        void OnEnterWizardPage();

        bool OnLeaveWizardPage();
        event EventHandler CompletedStatusChanged;
        event EventHandler PageNumberChanged;
    }
}
