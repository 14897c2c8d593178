using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// The result of a generic dialog together with the state of its "do not show again" box.
    /// </summary>
    public class DoNotShowAgainFlagDialogResult
    {
        public DoNotShowAgainFlagDialogResult(DialogResult dlgResult, bool doNotShowAgainFlag)
        {
            DlgResult = dlgResult;
            DoNotShowAgainFlag = doNotShowAgainFlag;
        }

        public DialogResult DlgResult { get; private set; }
        public bool DoNotShowAgainFlag { get; private set; }
    }
}
