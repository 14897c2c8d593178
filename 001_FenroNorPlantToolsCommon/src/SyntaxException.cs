using System;
using System.Runtime.Serialization;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Provide new exceptions for Syntax errors
    /// </summary>
    [Serializable]
    public class SyntaxException : Exception
    {
        /// <summary>
        /// Creates a new instance of SyntaxException class.
        /// </summary>
        public SyntaxException()
        { }

        /// <summary>
        /// Creates a new instance of SyntaxException class.
        /// </summary>
        /// <param name="message">The message raised with the exception.</param>
        public SyntaxException(String message)
            : base(message)
        { }

        /// <summary>
        /// Creates a new instance of SyntaxException class.
        /// </summary>
        /// <param name="message">The message raised with the exception.</param>
        /// <param name="inner">The inner exception.</param>
        public SyntaxException(String message, Exception inner)
            : base(message, inner)
        { }

        /// <summary>
        /// Creates a new instance of SyntaxException class.
        /// </summary>
        /// <param name="info">
        /// The SerializationInfo that holds the serialized object data about the 
        /// exception being thrown.
        /// </param>
        /// <param name="context">
        /// The StreamingContext that  contains contextual information about the source or destination.</param>
        protected SyntaxException(
            SerializationInfo info,
            StreamingContext context)
            : base(info, context)
        { }
    }
}
