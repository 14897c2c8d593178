/*
 * Writes single-line log entries to files in a subfolder of the machine's Common Documents folder.
 * It does so by briefly pointing Console.Out at a StreamWriter on the file.
 */
using System;
using System.IO;

namespace OpeningsTransfer
{
    //
    // Writes log messages to files in the common documents folder.
    //
    internal class CAx_Util
    {
        /// <summary>
        /// Overwrites the log with a single "test log" line. FileMode.Create fails if the RALDERIO
        /// folder under Common Documents does not exist.
        /// </summary>
        public static void ResetFile(string fileName)
        {
            using (FileStream fs = new FileStream(Path.Combine(
                Environment.GetFolderPath(
                    Environment.SpecialFolder.CommonDocuments),
                "RALDERIO\\" + fileName), FileMode.Create))
            {
                // Console.Out is swapped for the file writer and restored right after the write,
                // so later console output goes back to its earlier target.
                TextWriter oldOut = Console.Out;
                using (StreamWriter writer = new StreamWriter(fs))
                {
                    Console.SetOut(writer);
                    Console.WriteLine("test log");
                    Console.SetOut(oldOut);
                }
            }
        }

        /// <summary>
        /// fMode decides the outcome: FileMode.Append adds a line, while FileMode.Create replaces
        /// the file. Each line starts with the current time in the current culture's general
        /// date-time format, followed by the message.
        /// </summary>
        public static void WriteMessage2File(string fileName, FileMode fMode,
            string message)
        {
            try
            {
                using (FileStream fs = new FileStream(Path.Combine(
                    Environment.GetFolderPath(
                        Environment.SpecialFolder.CommonDocuments),
                    "RALDERIO\\" + fileName), fMode))
                {
                    TextWriter oldOut = Console.Out;
                    using (StreamWriter writer = new StreamWriter(fs))
                    {
                        Console.SetOut(writer);
                        Console.WriteLine($"{DateTime.Now:G}: {message}");
                        Console.SetOut(oldOut);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
