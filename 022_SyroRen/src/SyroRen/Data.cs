/*
 * Holds shared static state: a logger, the location and folder of the assembly that contains App,
 * and a settable culture for other code to read.
 */
using System.IO;
using System.Reflection;
using System.Globalization;

using log4net;

namespace SyroRen
{
    public class Data
    {
        // Logging
        private static readonly ILog log = LogManager.GetLogger(typeof(Data));

        private static readonly string AddInPath = typeof(App).Assembly.Location;
        private static readonly string AddinDirectory = Path.GetDirectoryName(AddInPath);

        /// <summary>
        ///     Outputvariable
        /// </summary>
        public static CultureInfo Language { get; set; }

    }  // Data
} // namespace
