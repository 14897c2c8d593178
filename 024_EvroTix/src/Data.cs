/*
 * Holds the UI culture chosen at startup, which commands apply to their own thread, and writes
 * text into the status bar of a given window through Win32 calls.
 */
using System;
using Autodesk.Revit.UI;
using System.Windows;
using System.Reflection;
using System.IO;
using Autodesk.Revit.DB;
using Autodesk.Revit.ApplicationServices;
using System.Runtime.InteropServices;

namespace EvroTix
{
  public class Data
  {
    private static String AddInPath = typeof(App).Assembly.Location;
    private static String AddinDirectory = Path.GetDirectoryName(AddInPath);

    private const double METERS_IN_FEET = 0.3048;
    public static System.Globalization.CultureInfo Language { get; set; }

    [DllImport("user32.dll", EntryPoint = "SetWindowText", SetLastError = true, CharSet = CharSet.Auto)]
    static extern int SetWindowText(IntPtr hWnd, string lpString);

    [DllImport("user32.dll", EntryPoint = "FindWindowEx", SetLastError = true)]
    private static extern IntPtr FindWindowEx(IntPtr hwndParent, IntPtr hwndChildAfter, string lpszClass, string lpszWindow);

    public static void SetStatusText(IntPtr mainWindow, string text)
    {
      // Searches only the direct children of mainWindow for the common-controls status bar class.
      // If none is found, nothing is written.
      IntPtr status_window = FindWindowEx(mainWindow, IntPtr.Zero, "msctls_statusbar32", null);

      if (status_window != IntPtr.Zero)
      {
        SetWindowText(status_window, text);
      }
    }
  }
}
