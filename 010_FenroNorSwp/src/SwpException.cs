using System;

namespace FenroNor.Swp
{
    /// <summary>
    /// Error raised by the licensing, activation and update functions; its message is shown to the user.
    /// </summary>
    [Serializable]
    public class SwpException : Exception
    {
        public SwpException(string message)
            : base(message)
        {
        }

        public SwpException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
