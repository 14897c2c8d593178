/*
 * Validation error types. ValidationExceptionInfo pairs a field name with a user message and an
 * optional debug message. ValidationException carries an ErrorType plus a collection of such
 * entries, which a thrower fills through AddValidationExceptionInfo.
 */
namespace LanvaRen
{
    using System;
    using System.Collections.ObjectModel;

    public class ValidationExceptionInfo
    {
        private string m_userErrorMessage;
        private string m_debugMessage;
        private string m_fieldName;

        /// <summary>
        /// DebugMessage stays null with this constructor.
        /// </summary>
        public ValidationExceptionInfo(string fieldName, string userMessage)
        {
            m_fieldName = fieldName;
            m_userErrorMessage = userMessage;
        }

        public ValidationExceptionInfo(
            string fieldName,
            string userMessage,
            string debugMessage)
        {
            m_fieldName = fieldName;
            m_userErrorMessage = userMessage;
            m_debugMessage = debugMessage;
        }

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
    { }

    [Serializable()]
    public class ValidationException : Exception
    {
        private readonly ErrorType m_errorType;

        /// <summary>
        /// Created with every instance, so ValidationExceptionInfos is never null. The getter
        /// returns the live collection, so callers can add or remove entries through it as well.
        /// </summary>
        private readonly ValidationExceptionInfoCollection m_validationInfos =
                                                  new ValidationExceptionInfoCollection();
        /// <summary>
        /// Constructors that take no ErrorType leave it at the enum's default value.
        /// </summary>
        public ValidationException() : base() { }

        public ValidationException(string message) : base(message) { }

        public ValidationException(ErrorType errorType)
        {
            m_errorType = errorType;
        }

        public ValidationException(
          ErrorType errorType,
          string message) : base(message)
        {
            m_errorType = errorType;
        }

        public ValidationException(string message, Exception inner)
            : base(message, inner) { }

        /// <summary>
        /// Only the base Exception data is restored here. The error type and the info entries are
        /// not read, so a deserialized instance has the default ErrorType and an empty collection.
        /// </summary>
        protected ValidationException(
          System.Runtime.Serialization.SerializationInfo info,
          System.Runtime.Serialization.StreamingContext context)
            : base(info, context) { }


        public void AddValidationExceptionInfo(ValidationExceptionInfo valInfo)
        {
            m_validationInfos.Add(valInfo);
        }

        public ValidationExceptionInfoCollection ValidationExceptionInfos
        {
            get { return m_validationInfos; }
        }

        public ErrorType ErrorType
        {
            get { return m_errorType; }
         }
    }
}
