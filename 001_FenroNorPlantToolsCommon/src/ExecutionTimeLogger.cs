using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using log4net;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Logs how long a using block took, with the calling member's name and the given arguments,
    /// when it took at least minMilliseconds.
    /// </summary>
    public class ExecutionTimeLogger : IDisposable
    {
        private readonly ILog m_log;
        private readonly int m_minMilliseconds;
        private readonly string m_arguments;
        private readonly string m_memberName;
        private readonly Stopwatch m_stopwatch = Stopwatch.StartNew();

        public ExecutionTimeLogger(ILog log, int minMilliseconds, string arguments, [CallerMemberName] string memberName = "")
        {
            m_log = log;
            m_minMilliseconds = minMilliseconds;
            m_arguments = arguments;
            m_memberName = memberName;
            m_log.DebugFormat("[{0}({1})] started", m_memberName, m_arguments);
        }

        public void Dispose()
        {
            m_stopwatch.Stop();
            if (m_stopwatch.ElapsedMilliseconds >= m_minMilliseconds)
                m_log.DebugFormat("[{0}({1})] took {2} ms", m_memberName, m_arguments, m_stopwatch.ElapsedMilliseconds);
        }
    }
}
