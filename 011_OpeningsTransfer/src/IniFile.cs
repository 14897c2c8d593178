/*
 * Reads and writes key values in an INI file through the Windows private-profile API.
 * NativeMethods declares the two kernel32 imports, and IniFile wraps each of them. IniFile
 * resolves its file path next to the running assembly and turns a failed write into a
 * Win32Exception that carries the last Win32 error.
 */
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

namespace OpeningsTransfer
{
    public class NativeMethods
    {
        [DllImport("kernel32", CharSet = CharSet.Unicode, SetLastError = true)]
        internal static extern int WritePrivateProfileString(string section, string key, string val, string filePath);

        [DllImport("kernel32", CharSet = CharSet.Unicode)]
        internal static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);
    }

    public class IniFile : NativeMethods
    {
        public string path;

        public IniFile(string INIPath)
        {
            string str = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // An absolute INIPath is kept as given, because Path.Combine drops the assembly folder
            // in that case.
            this.path = Path.Combine(str, INIPath);
        }

        public void IniWriteValue(string Section, string Key, string Value)
        {
            // A zero return signals failure.
            int num = WritePrivateProfileString(Section, Key, Value, this.path);
            if (num == 0)
                throw new Win32Exception(Marshal.GetLastWin32Error());
        }

        public string IniReadValue(string Section, string Key)
        {
            StringBuilder retVal = new StringBuilder(255);
            // A missing section or key yields the empty default, and a longer value is cut to the
            // 254 characters that fit the buffer beside its terminator.
            int num = GetPrivateProfileString(Section, Key, "", retVal, 255, this.path);

            return retVal.ToString();
        }
    }
}
