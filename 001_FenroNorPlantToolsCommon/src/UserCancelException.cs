/*
 * Exception with the usual four constructors, the protected one rebuilding it from serialization
 * data; it adds no members of its own, so only its type sets it apart.
 */
using System;
using System.Runtime.Serialization;

namespace FenroNor.PlantToolsCommon
{
    [Serializable]
    public class UserCancelException : Exception
    {
        public UserCancelException()
        { }

        public UserCancelException(String message)
            : base(message)
        { }

        public UserCancelException(String message, Exception inner)
            : base(message, inner)
        { }

        protected UserCancelException(
            SerializationInfo info,
            StreamingContext context)
            : base(info, context)
        { }
    }
}
