/*
 * Builds a readable text report of an exception and its chain of inner exceptions, and separately
 * joins the messages of a chain. ToString walks the chain from the wrapped exception, writing
 * type, message and stack trace for each level through AppendException, then caches the text so
 * later calls return it unchanged. The walk stops at the end of the chain, at an exception that is
 * its own inner exception, or at the depth limit.
 */
using System;
using System.Text;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Provides helper functions to describe an Exception.
    /// </summary>
    public class ExceptionTraceHelper
    {
        private readonly Exception m_exception;
        /// <summary>
        /// Cached result of ToString; null until the first call.
        /// </summary>
        private string m_exceptionDetail;
        /// <summary>
        /// When true, reaching the depth limit ends the trace silently instead of appending the
        /// abort note.
        /// </summary>
        private bool m_userChoosedDepth;

        private const int MaxInnerExceptionDepth = 100;
        private int m_currentMaxInnerExceptionDepth = MaxInnerExceptionDepth;

        public ExceptionTraceHelper(Exception exception)
        {
            m_exception = exception;
        }

        public ExceptionTraceHelper(Exception exception, int maxInnerExceptionDepth)
        {
            m_userChoosedDepth = true;
            m_exception = exception;
            // Counts levels including the outer exception: 1 reports only m_exception, and 2 adds
            // its first inner exception. Zero or a negative value still reports the outer one,
            // because the limit is checked only after the first append.
            m_currentMaxInnerExceptionDepth = maxInnerExceptionDepth;
        }

        public string GetMainExceptionMessage()
        {
            if (string.IsNullOrEmpty(m_exception.Message))
            {
                return "<Empty>";
            }

            return m_exception.Message;
        }

        public override string ToString()
        {
            if (m_exceptionDetail != null)
            {
                return m_exceptionDetail;
            }

            int depth = 0;
            StringBuilder exceptionTraceBuilder = new StringBuilder();
            Exception exception = m_exception;
            while (exception != null)
            {
                if (depth > 0)
                {
                    exceptionTraceBuilder.AppendLine();
                    exceptionTraceBuilder.AppendLine();
                    exceptionTraceBuilder.AppendLine("Inner exception:");
                }

                AppendException(exception, exceptionTraceBuilder);

                // Catches only an exception that directly references itself; a longer cycle such
                // as A to B to A is ended by the depth limit instead.
                if (exception == exception.InnerException)
                {
                    exceptionTraceBuilder.AppendLine();
                    exceptionTraceBuilder.Append("Circular reference found. Exception trace aborted.");
                    break;
                }

                exception = exception.InnerException;
                depth++;

                // With the default limit of 100, the note is added after 100 levels have been
                // written.
                if (depth >= m_currentMaxInnerExceptionDepth)
                {
                    if (!m_userChoosedDepth)
                    {
                        exceptionTraceBuilder.AppendLine();
                        exceptionTraceBuilder.AppendLine();
                        exceptionTraceBuilder.Append("Maximum depth reached. Exception trace aborted.");
                    }

                    // Leave loop
                    exception = null;
                }
            }

            m_exceptionDetail = exceptionTraceBuilder.ToString();
            return m_exceptionDetail;
        }

        /// <summary>
        /// Concatenate Exception messages into a single string.
        /// </summary>
        /// <param name="exception">Exception starting point</param>
        /// <param name="separator">string to be inserted between messages</param>
        /// <param name="depth">depth of exceptions to be concatenated</param>
        /// <returns>Concatenated Exception messages</returns>
        public static string GetExceptionMessages(Exception exception, string separator, int depth)
        {
            StringBuilder messageBuilder = new StringBuilder();
            int existingDepth = 0;

            // A depth of 0 or less, or a null exception, yields an empty string.
            for (Exception ex = exception; existingDepth < depth && ex != null; existingDepth++, ex = ex.InnerException)
            {
                // Skips the separator when the text already ends with it: separator ". " with
                // "Failed. " and "Disk full" gives "Failed. Disk full".
                if (existingDepth > 0 && !messageBuilder.ToString().EndsWith(separator))
                {
                    messageBuilder.Append(separator);
                }
                messageBuilder.Append(ex.Message);
            }

            return messageBuilder.ToString();
        }

        private static void AppendException(Exception ex, StringBuilder sb)
        {
            sb.Append("Type: ");
            sb.Append(ex.GetType().ToString());

            sb.AppendLine();
            sb.Append("Message: ");
            if (string.IsNullOrEmpty(ex.Message))
            {
                sb.Append("<Empty>");
            }
            else
            {
                sb.Append(ex.Message);
            }

            sb.AppendLine();
            sb.Append("Stack trace: ");
            if (string.IsNullOrEmpty(ex.StackTrace))
            {
                sb.Append("<Empty>");
            }
            else
            {
                sb.AppendLine();
                sb.Append(ex.StackTrace);
            }
        }
    }
}
