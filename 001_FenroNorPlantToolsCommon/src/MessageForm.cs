/*
 * Adapts GenericDialogForm into a simple message box. It maps a MessageFormStyle onto a button set
 * and an icon, and passes only the title, the message and an optional verification text to the
 * base constructor. The No button can be promoted to default after construction, and the checkbox
 * state is read back through DoNotShowAgainFlag.
 */
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// The message box of UserMessage: a generic dialog whose icon and buttons follow the style,
    /// optionally with a "do not show again" box.
    /// </summary>
    public class MessageForm : GenericDialogForm
    {
        public MessageForm(MessageFormStyle style, string title, string message)
            : this(style, title, message, false)
        {
        }

        /// <summary>
        /// A null verification text leaves the base form without its checkbox, so
        /// DoNotShowAgainFlag is then false.
        /// </summary>
        public MessageForm(MessageFormStyle style, string title, string message, bool withDoNotShowAgain)
            : base(title, null, message, GetButtons(style), GetIcon(style), null, null, GenericDialogIcons.None,
                withDoNotShowAgain ? Resources.PlantToolsCommon.DoNotShowMsgAgain : null)
        {
        }

        /// <summary>
        /// Makes the No button the default (Enter) button.
        /// </summary>
        public bool SetNoButtonAsDefault
        {
            set
            {
                // Finds the button by the name GenericDialogForm gave it. Only the YesNo styles
                // have one, so for other styles the setter does nothing.
                Control[] noButtons = Controls.Find(DialogResult.No + "Btn", true);
                if (value && noButtons.Length > 0)
                {
                    AcceptButton = (Button)noButtons[0];
                    // Also moves focus, so the No button is the focused default when the form
                    // opens.
                    ActiveControl = noButtons[0];
                }
            }
        }

        public bool DoNotShowAgainFlag
        {
            get { return VerificationCheckBoxChecked; }
        }

        private static GenericDialogButtons GetButtons(MessageFormStyle style)
        {
            switch (style)
            {
                case MessageFormStyle.OkCancel: return GenericDialogButtons.OKCancel;
                case MessageFormStyle.YesNoQuestion: return GenericDialogButtons.YesNo;
                case MessageFormStyle.YesNoCancelQuestion: return GenericDialogButtons.YesNoCancel;
                default: return GenericDialogButtons.OK;
            }
        }

        private static GenericDialogIcons GetIcon(MessageFormStyle style)
        {
            switch (style)
            {
                case MessageFormStyle.Info: return GenericDialogIcons.Information;
                case MessageFormStyle.Warning: return GenericDialogIcons.Warning;
                case MessageFormStyle.Error: return GenericDialogIcons.Error;
                default: return GenericDialogIcons.Question;
            }
        }
    }
}
