/*
 * Wraps a user name fixed at construction, and exposes one process-wide instance built lazily from
 * the login name.
 */
using System;

namespace FenroNor.PlantToolsCommon
{
    public class User
    {
        #region Static fields

        private static User s_user;

        #endregion

        #region Fields

        private readonly string m_name;

        #endregion

        public User(string name)
        {
            m_name = name;
        }

        #region Properties

        public string Name
        {
            get
            {
                return m_name;
            }
        }

        public static User CurrentUser
        {
            get
            {
                // Built on the first read from Environment.UserName and then reused, so that first
                // read fixes the name for the rest of the process.
                if (s_user == null)
                {
                    s_user = new User(Environment.UserName);
                }

                return s_user;
            }
        }

        #endregion
    }
}
