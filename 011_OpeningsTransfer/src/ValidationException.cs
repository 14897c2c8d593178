/*
 * Carries validation failures as an exception: each ValidationExceptionInfo names a failing field
 * with a message for the user and an optional debug message, and a ValidationException holds an
 * ErrorType plus a collection of these infos. Validating code can create the exception, append one
 * info per failing field through AddValidationExceptionInfo and throw it, and a catcher can read
 * ErrorType and ValidationExceptionInfos to report each field.
 */
using System;
using System.Collections.ObjectModel;
using System.Runtime.Serialization;
using DalroMex;

namespace OpeningsTransfer
{
    /// <summary>
    /// Class to handle Validation Fails
    /// </summary>
    public class ValidationExceptionInfo
    {
        // Our Message to the User TaskDialog
        private string m_userErrorMessage;

        // Our Message for internal debugging
        private string m_debugMessage;

        // Field that fails the validation
        private string m_fieldName;

        /// <summary>
        /// Info about messages and Fields/Dropdowns that fails the validation
        /// </summary>
        /// <param name="fieldName"></param>
        /// <param name="userMessage"></param>
        public ValidationExceptionInfo(string fieldName, string userMessage)
        {
            // This overload leaves the debug message null.
            m_fieldName = fieldName;
            m_userErrorMessage = userMessage;
        }

        /// <summary>
        /// Overloading to include debugMessage
        /// </summary>
        /// <param name="fieldName"></param>
        /// <param name="userMessage"></param>
        /// <param name="debugMessage"></param>
        public ValidationExceptionInfo(string fieldName, string userMessage, string debugMessage)
        {
            m_fieldName = fieldName;
            m_userErrorMessage = userMessage;
            m_debugMessage = debugMessage;
        }

        /// <summary>
        /// All three values have setters, so an info can still be changed after it has been built
        /// and added.
        /// </summary>
        public string UserErrorMessage
        {
            get { return m_userErrorMessage; }
            set { m_userErrorMessage = value; }
        }

        public string DebugMessage
        {
            get { return m_debugMessage; }
            set { m_debugMessage = value; }
        }

        public string FieldName
        {
            get { return m_fieldName; }
            set { m_fieldName = value; }
        }
    }

    public class ValidationExceptionInfoCollection : Collection<ValidationExceptionInfo>
    {
        public ValidationExceptionInfoCollection() { }
    }

    [Serializable()]
    public class ValidationException : Exception
    {
        /// <summary>
        /// Set only by the two constructors that take an ErrorType; every other constructor leaves
        /// it at the enum's default value.
        /// </summary>
        private readonly ErrorType m_errorType;
        /// <summary>
        /// Initialized here rather than in a constructor, so every constructor starts with an empty
        /// collection and ValidationExceptionInfos is never null.
        /// </summary>
        private readonly ValidationExceptionInfoCollection m_validationInfos = new ValidationExceptionInfoCollection();


        public ValidationException() { }
        public ValidationException(string message) : base(message) { }

        public ValidationException(ErrorType errorType)
        {
            m_errorType = errorType;
        }

        public ValidationException(ErrorType errorType, string message) : base(message)
        {
            m_errorType = errorType;
        }

        public ValidationException(string message, Exception inner) : base(message, inner) { }

        protected ValidationException(SerializationInfo info, StreamingContext context) : base(info, context) { }

        public void AddValidationExceptionInfo(ValidationExceptionInfo valInfo)
        {
            // Appends in call order with no duplicate check, so the same info or field can appear
            // more than once.
            m_validationInfos.Add(valInfo);
        }

        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
        }

        public ValidationExceptionInfoCollection ValidationExceptionInfos
        {
            // Returns this exception's own collection rather than a copy, so callers can read it
            // or add to it directly.
            get { return m_validationInfos; }
        }

        public ErrorType ErrorType
        {
            get { return m_errorType; }
        }

    }
}
