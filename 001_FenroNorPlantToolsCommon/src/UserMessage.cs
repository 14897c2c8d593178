/*
 * Static front end for modal dialogs. Most public overloads pick a MessageFormStyle and, where
 * detail text is given, merge it in with PrepareMessage. They then pass to one of three private
 * ShowMessage overloads, which create a MessageForm in a using block, show it modally with the
 * given owner or none, and return its DialogResult. Exception overloads use ExceptionMessageForm
 * directly and discard the result. ShowYNQuestion with selectNoAsDefault builds its form itself.
 */
using System;
using System.Text;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon.Resources;

namespace FenroNor.PlantToolsCommon
{
    public static class UserMessage
    {
        #region ShowError

        /// <summary>
        /// No owner window is passed; the owner variants below differ only in the argument given to
        /// ShowDialog.
        /// </summary>
        public static void ShowError(string title, Exception exception)
        {
            using (ExceptionMessageForm form = new ExceptionMessageForm(title, exception))
            {
                form.ShowDialog((IWin32Window)null);
            }
        }

        public static void ShowError(IWin32Window owner, string title, Exception exception)
        {
            using (ExceptionMessageForm form = new ExceptionMessageForm(title, exception))
            {
                form.ShowDialog(owner);
            }
        }

        /// <summary>
        /// mainErrorMsg and the exception both go to ExceptionMessageForm, which decides how they
        /// are shown together.
        /// </summary>
        public static void ShowError(string title, string mainErrorMsg, Exception exception)
        {
            using (ExceptionMessageForm form = new ExceptionMessageForm(title, mainErrorMsg, exception))
            {
                form.ShowDialog((IWin32Window)null);
            }
        }

        public static void ShowError(IWin32Window owner, string title, string mainErrorMsg, Exception exception)
        {
            using (ExceptionMessageForm form = new ExceptionMessageForm(title, mainErrorMsg, exception))
            {
                form.ShowDialog(owner);
            }
        }

        /// <summary>
        /// The plain message and error overloads display the text as given; only the errorDetail
        /// overloads change it.
        /// </summary>
        public static void ShowError(string title, string message)
        {
            ShowMessage(MessageFormStyle.Error, title, message);
        }

        /// <summary>
        /// When errorDetail is null or empty, PrepareMessage returns message unchanged, so this
        /// then behaves like ShowError(title, message).
        /// </summary>
        public static void ShowError(string title, string message, string errorDetail)
        {
            // Transform message
            string coupleMessage = PrepareMessage(message, errorDetail);

            ShowMessage(MessageFormStyle.Error, title, coupleMessage);
        }

        public static void ShowError(IWin32Window owner, string title, string message, string errorDetail)
        {
            // Transform message
            string coupleMessage = PrepareMessage(message, errorDetail);

            ShowMessage(owner, MessageFormStyle.Error, title, coupleMessage);
        }

        public static void ShowError(IWin32Window owner, string title, string message)
        {
            ShowMessage(owner, MessageFormStyle.Error, title, message);
        }

        #endregion

        #region ShowInfo

        public static void ShowInfo(string title, string message)
        {
            ShowMessage(MessageFormStyle.Info, title, message);
        }

        public static void ShowInfo(IWin32Window owner, string title, string message)
        {
            ShowMessage(owner, MessageFormStyle.Info, title, message);
        }

        /// <summary>
        /// The flag holds the form's DoNotShowAgainFlag after the dialog closes; keeping or acting
        /// on it is left to the caller.
        /// </summary>
        public static void ShowInfo(IWin32Window owner, string title, string message, out bool doNotShowAgainFlag)
        {
            ShowMessage(owner, MessageFormStyle.Info, title, message, out doNotShowAgainFlag);
        }

        #endregion

        #region ShowWarning

        public static void ShowWarning(string title, string message)
        {
            ShowMessage(MessageFormStyle.Warning, title, message);
        }

        public static void ShowWarning(string title, string message, string errorDetail)
        {
            // Transform message
            string coupleMessage = PrepareMessage(message, errorDetail);

            ShowMessage(MessageFormStyle.Warning, title, coupleMessage);
        }

        public static void ShowWarning(IWin32Window owner, string title, string message)
        {
            ShowMessage(owner, MessageFormStyle.Warning, title, message);
        }

        public static void ShowWarning(IWin32Window owner, string title, string message, string errorDetail)
        {
            // Transform message
            string coupleMessage = PrepareMessage(message, errorDetail);

            ShowMessage(owner, MessageFormStyle.Warning, title, coupleMessage);
        }

        #endregion

        #region ShowOkCancelInfo

        /// <summary>
        /// Returns whatever DialogResult the OkCancel form closes with, so callers compare it
        /// against DialogResult.OK.
        /// </summary>
        public static DialogResult ShowOkCancelInfo(string title, string message)
        {
            return ShowMessage(MessageFormStyle.OkCancel, title, message);
        }

        public static DialogResult ShowOkCancelInfo(IWin32Window owner, string title, string message)
        {
            return ShowMessage(owner, MessageFormStyle.OkCancel, title, message);
        }

        public static DialogResult ShowOkCancelInfo(IWin32Window owner, string title, string message, out bool doNotShowAgainFlag)
        {
            return ShowMessage(owner, MessageFormStyle.OkCancel, title, message, out doNotShowAgainFlag);
        }

        #endregion

        #region ShowQuestion

        public static DialogResult ShowYNCQuestion(string title, string message)
        {
            return ShowMessage(MessageFormStyle.YesNoCancelQuestion, title, message);
        }

        public static DialogResult ShowYNCQuestion(IWin32Window owner, string title, string message)
        {
            return ShowMessage(owner, MessageFormStyle.YesNoCancelQuestion, title, message);
        }

        public static DialogResult ShowYNQuestion(string title, string message)
        {
            return ShowMessage(MessageFormStyle.YesNoQuestion, title, message);
        }

        public static DialogResult ShowYNQuestion(IWin32Window owner, string title, string message)
        {
            return ShowMessage(owner, MessageFormStyle.YesNoQuestion, title, message);
        }

        /// <summary>
        /// Builds the form directly instead of going through ShowMessage, because
        /// SetNoButtonAsDefault must be set before ShowDialog. When selectNoAsDefault is false, the
        /// form keeps its own default button.
        /// </summary>
        public static DialogResult ShowYNQuestion(IWin32Window owner, string title, string message, bool selectNoAsDefault)
        {
            using (MessageForm form = new MessageForm(MessageFormStyle.YesNoQuestion, title, message))
            {
                if (selectNoAsDefault)
                    form.SetNoButtonAsDefault = true;

                return form.ShowDialog(owner);
            }
        }

        #endregion

        #region ShowMessage

        private static DialogResult ShowMessage(MessageFormStyle style, string title, string message)
        {
            using (MessageForm form = new MessageForm(style, title, message))
            {
                return form.ShowDialog(null);
            }
        }

        private static DialogResult ShowMessage(IWin32Window owner, MessageFormStyle style, string title, string message)
        {
            using (MessageForm form = new MessageForm(style, title, message))
            {
                return form.ShowDialog(owner);
            }
        }

        /// <summary>
        /// Passing true to the form constructor pairs with reading DoNotShowAgainFlag here, after
        /// ShowDialog returns and before the using block disposes the form.
        /// </summary>
        private static DialogResult ShowMessage(IWin32Window owner, MessageFormStyle style, string title, string message, out bool doNotShowAgainFlag)
        {
            using (MessageForm form = new MessageForm(style, title, message, true))
            {
                DialogResult rslt = form.ShowDialog(owner);
                doNotShowAgainFlag = form.DoNotShowAgainFlag;
                return rslt;
            }
        }

        // ShowMessage - (Mainmessage + ErrorDetails) in the MessageForm ToTopRichTextBox
        private static string PrepareMessage(string message, string errorDetail)
        {
            // Example: message "Save failed" with errorDetail "disk full" gives "Save failed", two
            // newlines, the ErrorDetails resource text, a space and "disk full". Empty detail
            // returns message unchanged, even when message is null.
            string coupleMessage = message;

            if (!string.IsNullOrEmpty(errorDetail))
            {
                StringBuilder sb = new StringBuilder();
                sb.Append(message);
                sb.Append('\n');
                sb.Append('\n');
                sb.Append(Resources.PlantToolsCommon.ErrorDetails);
                sb.Append(' ');
                sb.Append(errorDetail);
                coupleMessage = sb.ToString();
            }
            return coupleMessage;
        }
        #endregion
    }
}
