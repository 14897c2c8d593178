/*
 * Builds a connection data source string from a settable database file path.
 */
using System.Windows.Forms;
using System.Windows.Controls;

namespace OpeningsTransfer
{
    internal class Config
    {
        public static string DataSource => $"data source={DatabaseFile}";
        public static string DatabaseFile = "";

    }
}
