using System;
using System.Text;
using System.Management;
using Microsoft.Win32;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace DalroMex
{
    public class GetInfo
    {
        [DllImport("kernel32")]
        static extern long WritePrivateProfileString(string section,
        string key, string val, string filePath);

        [DllImport("kernel32")]
        static extern int GetPrivateProfileString(string section,
                 string key, string def, StringBuilder retVal,
            int size, string filePath);

        /// <summary>
        /// Builds an identifier from the volume serial of the given drive, defaulting to drive C
        /// when the letter is null or empty.
        /// </summary>
        public static string GetVolumeSerial(string strDriveLetter)
        {
            if (strDriveLetter == "" || strDriveLetter == null)
                strDriveLetter = "C";
            // The WMI path needs the colon, so "C" becomes the device id "C:".
            ManagementObject disk =
              new ManagementObject(@"win32_logicaldisk.deviceid=""" + strDriveLetter + @":""");
            string strSerialNumber = string.Empty;
            disk.Get();
            char[] hexarr = disk["VolumeSerialNumber"].ToString().ToCharArray();
            long num = 0;
            int j = 0;
            // Only hex digit characters count; separators such as '-' are skipped and do not
            // advance the digit weight.
            foreach (char ch in hexarr)
            {
                if ((ch >= '0' && ch <= '9') || ((ch >= 'a' && ch <= 'f') ||
                    (ch >= 'A' && ch <= 'F')))
                {
                    int k;
                    if (int.TryParse(ch.ToString(), System.Globalization.NumberStyles.HexNumber,
                        null, out k))
                    {
                        Console.Write("{0} ", k);
                    }
                    // Digits are weighted from the left, the first character being 16^0, so "1A"
                    // gives 1*1 + 10*16 = 161, not 26.
                    num += (long)(k * Math.Pow(16, j++));
                }
            }
            // The result is the fixed prefix "127-" followed by the first eight decimal digits of
            // the summed value.
            return string.Format("127-{0}", num.ToString().Substring(0, 8));
        }

        /// <summary>
        /// Builds an identifier from the MAC address of the first IP-enabled adapter, or returns an
        /// empty string when the conversion throws.
        /// </summary>
        public static string GetMACAddress()
        {
            ManagementClass mc = new ManagementClass("Win32_NetworkAdapterConfiguration");
            ManagementObjectCollection moc = mc.GetInstances();
            String MACAddress = String.Empty;
            // Every adapter object is disposed, including those after the first match, so the loop
            // runs to the end.
            foreach (ManagementObject mo in moc)
            {
                if (MACAddress == String.Empty)  // only return MAC Address from first card
                {
                    if ((bool)mo["IPEnabled"] == true) MACAddress = mo["MacAddress"].ToString();
                }
                mo.Dispose();
            }

            try
            {
                char[] hexarr = MACAddress.ToCharArray();
                long num = 0;
                int j = 0;
                foreach (char ch in hexarr)
                {
                    if ((ch >= '0' && ch <= '9') || ((ch >= 'a' && ch <= 'f') ||
                        (ch >= 'A' && ch <= 'F')))
                    {
                        int k;
                        if (int.TryParse(ch.ToString(), System.Globalization.NumberStyles.HexNumber,
                            null, out k))
                        {
                            Console.WriteLine(k);
                        }
                        // Same left-first hex weighting as in GetVolumeSerial.
                        num += (long)(k * Math.Pow(16, j++));
                    }
                }
                // The first eleven decimal digits are kept and a dash is put after the third,
                // giving "ddd-dddddddd".
                MACAddress = num.ToString().Substring(0, 11).Insert(3, "-");
            }
            catch
            {
                MACAddress = "";
            }
            return MACAddress;
        }

        /// <summary>
        /// Returns the ProcessorId of the first processor WMI reports, or an empty string when
        /// there is none.
        /// </summary>
        public static string GetCPUId()
        {
            string cpuInfo = string.Empty;
            String temp = string.Empty;
            ManagementClass mc = new ManagementClass("Win32_Processor");
            foreach (ManagementObject mo in mc.GetInstances())
            {
                if (cpuInfo == string.Empty)
                {// only return cpuInfo from first CPU
                    cpuInfo = mo.Properties["ProcessorId"].Value.ToString();
                }
            }
            return cpuInfo;
        }

        /// <summary>
        /// Reads the SerialNumber value under the fixed Revit MEP 2012 key in HKLM, defaulting to
        /// "" when the value is absent.
        /// </summary>
        public static string GetRegSerNumber()
        {
            RegistryKey localMachine = Registry.LocalMachine;
            string strKey = "SOFTWARE\\Autodesk\\Revit\\Autodesk Revit MEP 2012";
            return (string)(localMachine.OpenSubKey(strKey).GetValue("SerialNumber", ""));
        }

        /// <summary>
        /// Reads SerialNumber from the [LicenseConfig] section of a fixed ini path; the Win32 call
        /// yields the default "" when the file or key is missing, and the buffer limits the value
        /// to 255 characters.
        /// </summary>
        public static string GetIniSerNumber()
        {
            StringBuilder retVal = new StringBuilder(255);
            GetPrivateProfileString("LicenseConfig", "SerialNumber", "", retVal, 255, "C:\\ProgramData\\Autodesk\\RME 2012\\LicConfig.ini");
            return retVal.ToString();
        }
    }
}
