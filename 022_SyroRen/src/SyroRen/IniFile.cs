using System;
using System.IO;
using System.Text;
using System.Reflection;
using System.Runtime.InteropServices;

namespace SyroRen 
{
	public class IniFile
	{
		/// <summary>
		/// Absolute path of the INI file used by both Windows profile calls.
		/// </summary>
		public string path;

		[DllImport("kernel32", EntryPoint="WritePrivateProfileString", SetLastError = true)]
		static extern long WritePrivateProfileString(string section,string key,
			string val,string filePath);

		[DllImport("kernel32", EntryPoint="GetPrivateProfileString")]
		static extern int GetPrivateProfileString(string section,string key,
			string def,StringBuilder retVal, int size, string filePath);

		/// <summary>
		/// INIFile-Constructor.
		/// 
		/// PATH: Full path to INI-File. 
		/// </summary>
		/// <param name="INIPath"></param>
		public IniFile(string INIPath)
		{
            string folderName = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

            // A relative name is resolved against the add-in folder; Path.Combine returns an
            // absolute INIPath unchanged.
            path = Path.Combine(folderName,INIPath);
		}

		/// <summary>
		/// Writes (String-)Value at Section[Key] to INI-File 
		/// </summary>
		/// <param name="Section"></param>
		/// <param name="Key"></param>
		/// <param name="Value"></param>
		public void IniWriteValue(string Section, string Key, string Value) 
		{
			// A zero return signals failure.
			if (WritePrivateProfileString(Section, Key, Value, this.path) == 0)
				throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
		}

		/// <summary>
		/// Reads (String-)Value at Section[Key] from INI-File 
		/// </summary>
		/// <param name="Section"></param>
		/// <param name="Key"></param>
		/// <returns></returns>
		public string IniReadValue(string Section, string Key)
		{
			// Values longer than 254 characters are cut off; a missing key or file gives an empty
			// string.
			StringBuilder temp = new StringBuilder(255);
			GetPrivateProfileString(Section, Key, "", temp, 255, this.path);
			return temp.ToString();
		}
	}
} // namespace
