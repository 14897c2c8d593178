using System;
using FenroNor.Swp.Resources;

namespace FenroNor.Swp
{
    /// <summary>Encapsulates an activation code.</summary>
    public class ActivationCode
    {
        /// <summary>The delimiter.</summary>
        private const char DELIM = ';';

        /// <summary>The activation ID.</summary>
        private int m_activationId;

        /// <summary>Constructs an instance using a provided activation code.</summary>
        /// <param name="activationCode">The activation code.</param>
        public ActivationCode(string activationCode)
        {
            // validate argument
            if (string.IsNullOrEmpty(activationCode))
            {
                // Null and empty strings are rejected before parsing. A whitespace-only string
                // passes this check and fails in the parse below.
                throw new ArgumentException(Resources.Swp.Msg_NullOrEmptyParameter, "activationCode");
            }

            // Accepts an optional sign and surrounding whitespace. Non-digits and values outside
            // the Int32 range fail here, so "007" is stored as 7 and "99999999999" is rejected.
            if (!int.TryParse(activationCode, out m_activationId))
            {
                throw new ArgumentException(Resources.Swp.Msg_InvalidArgument, "activationCode");
            }
        }

        /// <summary>Constructs an instance using a provided activation ID.</summary>
        /// <param name="id">The activation ID.</param>
        public ActivationCode(int id)
        {
            // keep the activation ID
            m_activationId = id;
        }

        /// <summary>Retrieves the activation code as string.</summary>
        /// <returns>The activation code as string.</returns>
        public string GetAsString()
        {
            // Produces no leading zeros, so a code built from "007" returns "7".
            string activationCode = m_activationId.ToString();

            return activationCode;
        }

        /// <summary>Gets the activation ID.</summary>
        public int ActivationID
        {
            get
            { 
                return m_activationId;
            }
        }
    } 
}
