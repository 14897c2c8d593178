namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Find and replace information used when editing grid
    /// </summary>
    public class FindReplaceInfo
    {
        private string m_findString;
        private string m_replaceString;
        /// <summary>
        /// Bit flags: 1 is MatchCase, 2 is UsingWildcards and 4 is SearchAllFields. The setters
        /// leave other bits untouched.
        /// </summary>
        private int m_options;

        /// <summary>
        /// ReplaceString stays null until it is set.
        /// </summary>
        public FindReplaceInfo(string findString, int options)
        {
            m_findString = findString;
            m_options = options;
        }

        public FindReplaceInfo()
        {
        }

        /// <summary>
        /// Gets or sets the find string.
        /// </summary>
        /// <value>The find string.</value>
        public string FindString
        {
            get { return m_findString; }
            set { m_findString = value; }
        }

        /// <summary>
        /// Gets or sets the replace string.
        /// </summary>
        /// <value>The replace string.</value>
        public string ReplaceString
        {
            get { return m_replaceString; }
            set { m_replaceString = value; }
        }

        /// <summary>
        /// Gets or sets the options.
        /// </summary>
        /// <value>The options.</value>
        public int Options
        {
            get { return m_options; }
            set { m_options = value; }
        }

        /// <summary>
        /// Whether to use case sensitive.
        /// </summary>
        public bool MatchCase
        {
            // Example: options 5 means MatchCase and SearchAllFields are on and UsingWildcards is
            // off.
            get { return (m_options & (int)FindOption.MatchCase) != 0; }
            set
            {
                if (value)
                {
                    m_options |= (int)FindOption.MatchCase;
                }
                else
                {
                    // Only bit 1 is cleared. The other option bits keep their values.
                    m_options &= ~(int)FindOption.MatchCase;
                }
            }
        }

        /// <summary>
        /// Whether using wild cards when finding and replacing.
        /// </summary>
        public bool UsingWildcards
        {
            get { return (m_options & (int)FindOption.UsingWildcards) != 0; }
            set
            {
                if (value)
                {
                    m_options |= (int)FindOption.UsingWildcards;
                }
                else
                {
                    m_options &= ~(int)FindOption.UsingWildcards;
                }
            }
        }

        /// <summary>
        /// Whether search all fields when finding and replacing.
        /// </summary>
        public bool SearchAllFields
        {
            get { return (m_options & (int)FindOption.SearchAllFields) != 0; }
            set
            {
                if (value)
                {
                    m_options |= (int)FindOption.SearchAllFields;
                }
                else
                {
                    m_options &= ~(int)FindOption.SearchAllFields;
                }
            }
        }
    }    
}
