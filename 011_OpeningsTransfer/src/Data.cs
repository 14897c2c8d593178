/*
 * Holds shared static values: a settable culture, a logger for this class, and the folder
 * containing the assembly that defines App, found once on first use.
 */
using System.IO;
using System.Reflection;
using System.Windows;

using log4net;
using log4net.Config;
using System.Globalization;

namespace OpeningsTransfer
{
    public class Data
    {
        public static CultureInfo Language { get; set; }
        private static readonly ILog log = LogManager.GetLogger(typeof(Data));
        private static readonly string AddInPath = typeof(App).Assembly.Location;
        private static readonly string AddinDirectory = Path.GetDirectoryName(AddInPath);
    }
}
