using System;
using System.Collections.ObjectModel;
using System.Runtime.Serialization;


using DalroMex.Resources;


using System.Net.NetworkInformation;
using System.Security.Principal;
namespace DalroMex
{
    /// <summary>
    /// Describes one failed field: user text, optional debug text and field name.
    /// </summary>
    public class ValidationExceptionInfo
    {
        string m_userErrorMessage;
        string m_debugMessage;
        string m_fieldName;

        public ValidationExceptionInfo(string fieldName, string userMessage)
        {
            m_fieldName = fieldName;
            m_userErrorMessage = userMessage;
        }

        /// <summary>
        /// The two-argument constructor leaves DebugMessage null.
        /// </summary>
        public ValidationExceptionInfo(string fieldName, string userMessage, string debugMessage)
        {
            m_fieldName = fieldName;
            m_userErrorMessage = userMessage;
            m_debugMessage = debugMessage;
        }

        public string UserErrorMessage {
            get { return m_userErrorMessage; }
            set { m_userErrorMessage = value; }
        }

        public string DebugMessage {
            get { return m_debugMessage; }
            set { m_debugMessage = value; }
        }

        public string FieldName {
            get { return m_fieldName; }
            set { m_fieldName = value; }
        }
    }

    public class ValidationExceptionInfoCollection : System.Collections.ObjectModel.Collection<ValidationExceptionInfo>
    {

    }

    /// <summary>
    /// Collected infos and ErrorType are not written by the serialization constructor, so they are
    /// empty or default after deserialization.
    /// </summary>
    [Serializable]
    public class ValidationException : Exception
    {

        readonly ErrorType m_errorType;
        /// <summary>
        /// Created with the exception and read-only, so the collection is never null and callers
        /// add through AddValidationExceptionInfo.
        /// </summary>
        readonly ValidationExceptionInfoCollection m_validationInfos = new ValidationExceptionInfoCollection();

        public ValidationException()
        {
        }

        public ValidationException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Constructors without an ErrorType leave it at the enum's default value.
        /// </summary>
        public ValidationException(ErrorType errorType)
        {
            m_errorType = errorType;
        }

        public ValidationException(ErrorType errorType, string message)
            : base(message)
        {
            m_errorType = errorType;
        }

        public ValidationException(string message, Exception inner)
            : base(message, inner)
        {
        }

        protected ValidationException(
          SerializationInfo info,
          StreamingContext context)
            : base(info, context) { }

        public void AddValidationExceptionInfo(ValidationExceptionInfo valInfo)
        {
            m_validationInfos.Add(valInfo);
        }

        public ValidationExceptionInfoCollection ValidationExceptionInfos {
            get { return m_validationInfos; }
        }

        public ErrorType ErrorType {
            get { return m_errorType; }
        }
    }
}
