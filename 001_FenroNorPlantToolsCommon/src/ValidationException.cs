using System;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Thrown when user input fails a check; the message is meant to be shown to the user.
    /// </summary>
    [Serializable]
    public class ValidationException : Exception
    {
        public ValidationException(string message)
            : base(message)
        {
        }
    }
}
