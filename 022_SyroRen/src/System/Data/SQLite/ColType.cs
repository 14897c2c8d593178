using System;
using System.Data.Common;

#pragma warning disable

namespace System.Data.SQLite
{
    /// <summary>
    /// Represents the storage column type
    /// </summary>
    public enum ColType
    {
        /// <summary>
        /// Strings and individual chars
        /// </summary>
        TEXT,

        /// <summary>
        /// DateTime object
        /// </summary>
        DATETIME,

        /// <summary>
        /// Long object
        /// </summary>
        INTEGER,

        /// <summary>
        /// Int object
        /// </summary>
        INT,

        /// <summary>
        /// Decimal object
        /// </summary>
        DECIMAL,

        /// <summary>
        /// Double object
        /// </summary>
        DOUBLE,

        /// <summary>
        /// True or False
        /// </summary>
        BOOL,

        /// <summary>
        /// Array of bytes
        /// </summary>
        BLOB
    }
}
