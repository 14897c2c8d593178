/*
 * Checks and normalises up to five command-line arguments, then passes them to InitializeLicense.
 * It returns 0 on success and a negative code otherwise.
 */
using System;
using System.IO;

namespace RALDERIO.PostInstall
{
    class Program
    {
        static int Main(string[] args)
        {            
            try
            {
                if (args.Length < 2)
                    return -1;

                string _productFilePath = args[0];
                string _ObjectManagerFilePath = args[1];

                if (string.IsNullOrEmpty(_ObjectManagerFilePath))
                    return -2;

                // A path whose second character is the volume separator, as in C:\x, is kept. Any
                // other path, such as a\b, becomes SystemDirectory + "/a\b".
                if (!(_ObjectManagerFilePath.Length > 1 && _ObjectManagerFilePath[1].Equals(Path.VolumeSeparatorChar)))
                    _ObjectManagerFilePath = Environment.SystemDirectory + "/" + _ObjectManagerFilePath;

                string _languageForInitializeLicense = null;
                if (args.Length > 2 && !string.IsNullOrEmpty(args[2]))
                    _languageForInitializeLicense = args[2];

                // Stays 30 when the fourth argument is missing or empty. A non-numeric value
                // returns -3.
                int _keepOnTopTimerValue = 30;
                if (args.Length > 3 && !string.IsNullOrEmpty(args[3]) && !int.TryParse(args[3], out _keepOnTopTimerValue))
                    return -3;

                // Stays false when the fifth argument is missing or empty. Text that is not "true"
                // or "false" returns -4.
                bool _activeLicense = false;
                if (args.Length > 4 && !string.IsNullOrEmpty(args[4]) && !Boolean.TryParse(args[4], out _activeLicense))
                    return -4;

                FenroNor.Swp.LicenseManager.InitializeLicense(_productFilePath, _ObjectManagerFilePath,
                    _languageForInitializeLicense, _keepOnTopTimerValue, _activeLicense);

                return 0;
            }
            catch (Exception)
            {
                // Any exception, including one from InitializeLicense, returns -1, the same code
                // as too few arguments.
                return -1;
            }
        }
    }
}
