/*
 * Reads and writes string values in an INI file through the Win32 private profile functions. The
 * file path is fixed once at construction, relative to the folder that holds the running assembly.
 */
namespace DalroMex
{
    using System.IO;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Text;

    public class IniFile
    {
        public string path;

        [DllImport("kernel32")]
        private static extern long WritePrivateProfileString(string section, string key, string val, string filePath);

        [DllImport("kernel32")]
        private static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);

        public IniFile(string INIPath)
        {
            string directoryName = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // Path.Combine keeps an absolute INIPath unchanged.
            path = Path.Combine(directoryName, INIPath);
        }

        public void IniWriteValue(string Section, string Key, string Value)
        {
            IniFile.WritePrivateProfileString(Section, Key, Value, path);
        }

        public string IniReadValue(string Section, string Key)
        {
            StringBuilder stringBuilder = new StringBuilder(255);
            // A missing key yields the empty default. Longer values are cut to fit the
            // 255-character buffer, terminator included.
            GetPrivateProfileString(Section, Key, "", stringBuilder, 255, path);
            return stringBuilder.ToString();
        }
    }
}
