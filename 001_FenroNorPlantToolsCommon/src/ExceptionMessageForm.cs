using System;
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Displays an exception in a message box.
    /// </summary>
    public class ExceptionMessageForm : IDisposable
    {
        /// <summary>
        /// Created once in the constructor and reused by every ShowDialog call.
        /// </summary>
        private readonly GenericDialogForm _genericDialogForm;

        /// <summary>
        /// Initialize a new instance of the ExceptionMessageForm class.
        /// </summary>
        /// <param name="exception">Exception that need to be displayed.</param>
        /// <param name="mainInstruction">The overall instructions or main heading for the message dialog.</param>
        public ExceptionMessageForm(Exception exception, string mainInstruction = null)
            : this(null, null, exception, mainInstruction)
        {
        }

        /// <summary>
        /// Initialize a new instance of the ExceptionMessageForm class.
        /// </summary>
        /// <param name="title">The title bar caption to display.</param>
        /// <param name="exception">Exception that need to be displayed.</param>
        /// <param name="mainInstruction">The overall instructions or main heading for the message dialog.</param>
        public ExceptionMessageForm(string title, Exception exception, string mainInstruction = null)
            : this(title, null, exception, mainInstruction)
        {
        }

        /// <summary>
        /// Initialize a new instance of the ExceptionMessageForm class.
        /// </summary>
        /// <param name="title">The title bar caption to display.</param>
        /// <param name="message">The content text to display in the dialog.</param>
        /// <param name="exception">Exception that need to be displayed.</param>
        /// <param name="mainInstruction">The overall instructions or main heading for the message dialog.</param>
        public ExceptionMessageForm(string title, string message, Exception exception, string mainInstruction = null)
        {
            // The trace helper supplies both the fallback message and the full exception chain
            // shown as details.
            ExceptionTraceHelper traceHelper = new ExceptionTraceHelper(exception);
            _genericDialogForm = new GenericDialogForm(
                title,
                mainInstruction,
                String.IsNullOrEmpty(message) ? traceHelper.GetMainExceptionMessage() : message,
                GenericDialogButtons.OK,
                GenericDialogIcons.Exception,
                traceHelper.ToString());
        }

        /// <summary>
        /// Implemented explicitly, so Dispose is reachable only through a using block or a cast to
        /// IDisposable.
        /// </summary>
        void IDisposable.Dispose()
        {
            if (_genericDialogForm != null)
            {
                _genericDialogForm.Dispose();
            }
        }

        /// <summary>
        /// Each call shows the same underlying form, so calling it again after disposal fails.
        /// </summary>
        public DialogResult ShowDialog()
        {
            return _genericDialogForm.ShowDialog();
        }

        public DialogResult ShowDialog(IWin32Window owner)
        {
            return _genericDialogForm.ShowDialog(owner);
        }
    }
}
