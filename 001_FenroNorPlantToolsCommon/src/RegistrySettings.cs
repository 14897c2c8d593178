/*
 * Stores window layout for WinForms tools under HKEY_CURRENT_USER: form size, position and window
 * state, splitter distances, column widths of list views and grids, and single named values. Each
 * application gets its own subkey. Splitter, list view and grid values go into child keys beneath
 * the form's key, so one form alias groups all of its controls. Each Save method writes what its
 * matching Load method reads back, and each Load returns true only when stored data was found and
 * applied. Registry and cast errors in these pairs are caught and logged. Two further helpers read
 * values from a caller-supplied full key path.
 */
using Microsoft.Win32;
using System;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;
using log4net;

namespace FenroNor.PlantToolsCommon
{
    public static class RegistrySettings
    {
        /// <summary>
        /// Value names shared by each Save method and its Load counterpart; both sides must use the
        /// same name for a value to round-trip.
        /// </summary>
        const string Height = "Height";
        const string Width = "Width";
        const string LocationX = "LocationX";
        const string LocationY = "LocationY";
        const string WindowState = "WindowState";
        const string SplitterDistance = "SplitterDistance";
        const string SplitterTotalLength = "SplitterTotalLength";
        const string ColumnCount = "ColumnCount";

        /// <summary>
        /// Value names read by GetInstallationLanguage and CheckApplicationFirstStart from a full
        /// key path rather than from the per-application tree.
        /// </summary>
        const string RegFirstStart = "FirstStart";
        const string RegInstallationLanguage = "InstallationLanguage";

        private static readonly ILog Log = LogManager.GetLogger(typeof(RegistrySettings));

        /// <summary>
        /// Writes width, height, top-left location and window state into
        /// &lt;base&gt;\&lt;appName&gt;\&lt;formAlias&gt;, creating missing keys. The values come
        /// straight from Width, Height and Location, not from RestoreBounds. Any failure is only
        /// logged and never reaches the caller.
        /// </summary>
        public static void SaveFormSettings(string appName, string formAlias, Form form, string hkcuRelativeRegKey = @"Software\FenroNor\PlantTools\")
        {
            try
            {
                string s = hkcuRelativeRegKey;
                // Trimming slashes at both ends lets the base path be passed with or without a
                // trailing separator, so @"Software\...\PlantTools\" and appName "MyApp" give
                // @"Software\...\PlantTools\MyApp".
                s = s.Trim(new char[] { '\\', '/' });
                s = s + @"\" + appName;

                using (var rkAppKey = Registry.CurrentUser.CreateSubKey(s))
                if (rkAppKey != null)
                {
                    using (var rkFormKey = rkAppKey.CreateSubKey(formAlias))
                    if (rkFormKey != null)
                    {
                        rkFormKey.SetValue(Width, form.Width);
                        rkFormKey.SetValue(Height, form.Height);
                        rkFormKey.SetValue(LocationX, form.Location.X);
                        rkFormKey.SetValue(LocationY, form.Location.Y);
                        // The enum is passed as an object; LoadFormSettings expects it back as a
                        // string and parses it with the FormWindowState converter.
                        rkFormKey.SetValue(WindowState, form.WindowState);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Warn("[SaveFormSettings] - caught away ex", ex);
            }
        }

        /// <summary>
        /// Restores what SaveFormSettings wrote. OpenSubKey creates nothing, so a missing key just
        /// gives false. The result is true whenever all five values were found and parsed, even if
        /// location or size were then rejected.
        /// </summary>
        public static bool LoadFormSettings(string appName, string formAlias, Form form, string hkcuRelativeRegKey = @"Software\FenroNor\PlantTools\")
        {
            try
            {
                string s = hkcuRelativeRegKey;
                s = s.Trim(new char[] { '\\', '/' });
                s = s + @"\" + appName;

                using (RegistryKey rkAppKey = Registry.CurrentUser.OpenSubKey(s))
                if (rkAppKey != null)
                {
                    using (RegistryKey rkFormKey = rkAppKey.OpenSubKey(formAlias))
                    if (rkFormKey != null)
                    {
                        object widthObj = rkFormKey.GetValue(Width, null);
                        object heightObj = rkFormKey.GetValue(Height, null);
                        object locationXObj = rkFormKey.GetValue(LocationX, null);
                        object locationYObj = rkFormKey.GetValue(LocationY, null);
                        object windowStateObj = rkFormKey.GetValue(WindowState, null);
                        // A partly written key, for example one lacking LocationY, is treated like
                        // having no saved settings.
                        if (widthObj != null && heightObj != null && locationXObj != null && locationYObj != null && windowStateObj != null)
                        {
                            var cvt = TypeDescriptor.GetConverter(typeof(FormWindowState));

                            string windowStateStr = windowStateObj as string;
                            // A non-string or empty WindowState skips the state handling and goes
                            // straight to location and size.
                            if (!string.IsNullOrEmpty(windowStateStr))
                            {
                                // An unknown enum name makes ConvertFromString throw, which ends
                                // in the catch block and gives false.
                                FormWindowState windowState = (FormWindowState)cvt.ConvertFromString(windowStateStr);
                                switch (windowState)
                                {
                                    // A maximized form is only switched to Maximized; the stored
                                    // location and size are never applied.
                                    case FormWindowState.Maximized:
                                        {
                                            form.WindowState = windowState;
                                            return true;
                                        }

                                    // A saved minimized state is not restored: the form keeps its
                                    // current state and bounds, yet the call reports success.
                                    case FormWindowState.Minimized:
                                        return true;

                                    case FormWindowState.Normal:
                                        form.WindowState = windowState;
                                        break;

                                    default:
                                        break;
                                }
                            }

                            // These values must be DWORDs; anything else makes the int cast throw,
                            // which is caught and gives false.
                            Point location = new Point((int)locationXObj, (int)locationYObj);
                            Size size = new Size((int)widthObj, (int)heightObj);
                            // Only the top-left corner is tested. Example: a form saved at (2100,
                            // 50) on a monitor that is no longer attached lies on no screen, so
                            // the form keeps its default position and its size.
                            if (IsOnScreen(location))
                            {
                                form.Location = location;
                                // Size is restored only for resizable borders, so fixed dialogs
                                // keep their designed size, and a zero or negative stored
                                // dimension is ignored.
                                if (form.FormBorderStyle == FormBorderStyle.Sizable ||
                                    form.FormBorderStyle == FormBorderStyle.SizableToolWindow)
                                {
                                    if (size.Width > 0 && size.Height > 0)
                                    {
                                        form.Size = size;
                                    }
                                }
                            }

                            return true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Warn("[LoadFormSettings] - caught away ex", ex);
            }

            return false;
        }

        /// <summary>
        /// Writes the splitter distance and the container's extent along the split axis into a
        /// child key named splitterAlias under the form key, always under the fixed base path. For
        /// a vertical splitter the panels sit side by side, so the extent is Width; otherwise it is
        /// Height.
        /// </summary>
        public static void SaveSplitterSettings(string appName, string formAlias, string splitterAlias, SplitContainer splitter)
        {
            try
            {
                string s = @"Software\FenroNor\PlantTools\" + appName;
                using (var appKey = Registry.CurrentUser.CreateSubKey(s))
                using (var formKey = appKey.CreateSubKey(formAlias))
                using (var targetKey = formKey.CreateSubKey(splitterAlias))
                {
                    targetKey.SetValue(SplitterDistance, splitter.SplitterDistance);
                    if (splitter.Orientation == Orientation.Vertical)
                    {
                        targetKey.SetValue(SplitterTotalLength, splitter.Width);
                    }
                    else
                    {
                        targetKey.SetValue(SplitterTotalLength, splitter.Height);
                    }
                }
             }
            catch (Exception ex)
            {
                Log.Error("[SaveSplitterSettings] - caught away exception", ex);
            }
        }

        /// <summary>
        /// Restores the distance without comparing the container's current size to the stored one.
        /// </summary>
        public static bool LoadSplitterSettings(string appName, string formAlias, string splitterAlias, SplitContainer splitter)
        {
            return LoadSplitterSettings(appName, formAlias, splitterAlias, splitter, false);
        }

        /// <summary>
        /// The stored distance must be positive and smaller than the current extent along the split
        /// axis. With onlyIfLengthMatches set, the current extent must also equal the stored one
        /// exactly, so a distance is reused only for the layout it was saved in. Returns true only
        /// when SplitterDistance was assigned.
        /// </summary>
        public static bool LoadSplitterSettings(string appName, string formAlias, string splitterAlias, SplitContainer splitter, bool onlyIfLengthMatches)
        {
            try
            {
                string s = @"Software\FenroNor\PlantTools\" + appName;
                using (RegistryKey rootKey = Registry.CurrentUser.OpenSubKey(s))
                if (rootKey != null)
                {
                    using (RegistryKey formKey = rootKey.OpenSubKey(formAlias))
                    if (formKey != null)
                    {
                        using (RegistryKey splitterKey = formKey.OpenSubKey(splitterAlias))
                        if (splitterKey != null)
                        {
                            object sdObj = splitterKey.GetValue(SplitterDistance, null);
                            if (sdObj != null)
                            {
                                int sd = (int)sdObj;
                                // Example: a vertical container now 600 wide accepts a stored
                                // distance of 250 but rejects 700.
                                if (sd > 0)
                                {
                                    if (splitter.Orientation == Orientation.Vertical && sd < splitter.Width ||
                                        splitter.Orientation == Orientation.Horizontal && sd < splitter.Height)
                                    {
                                        if (onlyIfLengthMatches)
                                        {
                                            // A missing, non-positive or different stored length
                                            // leaves sizeFits false. Example: saved at width 800
                                            // and now 1024, so the method returns false without
                                            // touching the splitter.
                                            bool sizeFits = false;
                                            object stlObj = splitterKey.GetValue(SplitterTotalLength, null);
                                            if (stlObj != null)
                                            {
                                                int storedLength = (int)stlObj;
                                                if (storedLength > 0)
                                                {
                                                    if (splitter.Orientation == Orientation.Vertical)
                                                    {
                                                        sizeFits = splitter.Width == storedLength;
                                                    }
                                                    else
                                                    {
                                                        sizeFits = splitter.Height == storedLength;
                                                    }
                                                }
                                            }

                                            if (sizeFits == false)
                                            {
                                                return false;
                                            }
                                        }

                                        splitter.SplitterDistance = sd;
                                        return true;
                                    }
                                }

                                // Reached only when the stored distance is out of range; a missing
                                // key or value returns false silently, and a length mismatch
                                // returns earlier.
                                Log.Warn("[LoadSplitterSettings] - invalid values in registry");
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("[LoadSplitterSettings] - caught away exception", ex);
            }

            return false;
        }

        /// <summary>
        /// Stores the column count under ColumnCount and each width under a value named by its
        /// zero-based index ("0", "1", ...), in a child key named listViewAlias.
        /// </summary>
        public static void SaveListViewSettings(string appName, string formAlias, string listViewAlias, ListView listView)
        {
            try
            {
                string s = @"Software\FenroNor\PlantTools\" + appName;
                using (var appKey = Registry.CurrentUser.CreateSubKey(s))
                using (var formKey = appKey.CreateSubKey(formAlias))
                using (var targetKey = formKey.CreateSubKey(listViewAlias))
                {
                    targetKey.SetValue(ColumnCount, listView.Columns.Count);

                    for(int n = 0; n < listView.Columns.Count; n++)
                    {
                        ColumnHeader header = listView.Columns[n];
                        targetKey.SetValue(n.ToString(), header.Width);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("[SaveSplitterSettings] - caught away exception", ex);
            }
        }

        /// <summary>
        /// Widths are matched by column position, not header text. The stored count must be between
        /// one and the current column count. Example: three saved widths on a five-column list set
        /// columns 0 to 2 and leave 3 and 4 alone; six saved widths on that list apply nothing and
        /// give false.
        /// </summary>
        public static bool LoadListViewSettings(string appName, string formAlias, string listViewAlias, ListView listView)
        {
            try
            {
                string s = @"Software\FenroNor\PlantTools\" + appName;
                using (RegistryKey rootKey = Registry.CurrentUser.OpenSubKey(s))
                if (rootKey != null)
                {
                    using (RegistryKey formKey = rootKey.OpenSubKey(formAlias))
                    if (formKey != null)
                    {
                        using (RegistryKey listViewKey = formKey.OpenSubKey(listViewAlias))
                        if (listViewKey != null)
                        {
                            object columnCountObj = listViewKey.GetValue(ColumnCount, null);
                            if (columnCountObj != null)
                            {
                                int columnCount = (int)columnCountObj;
                                if (columnCount > 0 && columnCount <= listView.Columns.Count)
                                {
                                    for (int n = 0; n < columnCount; n++)
                                    {
                                        object widthObj = listViewKey.GetValue(n.ToString(), null);
                                        // A missing width skips just that column; the method still
                                        // returns true.
                                        if (widthObj != null)
                                        {
                                            int columnWidth = (int)widthObj;
                                            listView.Columns[n].Width = columnWidth;
                                        }
                                    }

                                    return true;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("[LoadListViewSettings] - caught away exception", ex);
            }

            return false;
        }

        /// <summary>
        /// Same layout as SaveListViewSettings, keyed by gridViewAlias; indices follow the Columns
        /// collection order, not DisplayIndex.
        /// </summary>
        public static void SaveDataGridViewSettings(string appName, string formAlias, string gridViewAlias, DataGridView dgv)
        {
            try
            {
                string s = @"Software\FenroNor\PlantTools\" + appName;
                using (var appKey = Registry.CurrentUser.CreateSubKey(s))
                using (var formKey = appKey.CreateSubKey(formAlias))
                using (var targetKey = formKey.CreateSubKey(gridViewAlias))
                {
                    targetKey.SetValue(ColumnCount, dgv.Columns.Count);

                    for (int n = 0; n < dgv.Columns.Count; n++)
                    {
                        DataGridViewColumn col = dgv.Columns[n];
                        targetKey.SetValue(n.ToString(), col.Width);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("[SaveSplitterSettings] - caught away exception", ex);
            }
        }

        /// <summary>
        /// Mirror of LoadListViewSettings for a DataGridView: a stored count of zero or above the
        /// grid's current column count applies nothing and gives false.
        /// </summary>
        public static bool LoadDataGridViewSettings(string appName, string formAlias, string dataGridViewAlias, DataGridView dgv)
        {
            try
            {
                string s = @"Software\FenroNor\PlantTools\" + appName;
                using (RegistryKey rootKey = Registry.CurrentUser.OpenSubKey(s))
                if (rootKey != null)
                {
                    using (RegistryKey formKey = rootKey.OpenSubKey(formAlias))
                    if (formKey != null)
                    {
                        using (RegistryKey dataGridViewKey = formKey.OpenSubKey(dataGridViewAlias))
                        if (dataGridViewKey != null)
                        {
                            object columnCountObj = dataGridViewKey.GetValue(ColumnCount, null);
                            if (columnCountObj != null)
                            {
                                int columnCount = (int)columnCountObj;
                                if (columnCount > 0 && columnCount <= dgv.Columns.Count)
                                {
                                    for (int n = 0; n < columnCount; n++)
                                    {
                                        object widthObj = dataGridViewKey.GetValue(n.ToString(), null);
                                        if (widthObj != null)
                                        {
                                            // A non-DWORD width makes this cast throw; widths
                                            // already set on earlier columns stay, and the result
                                            // is false.
                                            int columnWidth = (int)widthObj;
                                            dgv.Columns[n].Width = columnWidth;
                                        }
                                    }

                                    return true;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("[LoadListViewSettings] - caught away exception", ex);
            }

            return false;
        }

        /// <summary>
        /// Returns the raw value from the child key named key, or null when the key or value is
        /// missing or the read fails; callers must cast it to the type it was saved as.
        /// </summary>
        public static object LoadSetting(string appName, string key, string name)
        {
            try
            {
                string s = @"Software\FenroNor\PlantTools\" + appName;
                using (RegistryKey rootKey = Registry.CurrentUser.OpenSubKey(s))
                if (rootKey != null)
                {
                    using (RegistryKey targetKey = rootKey.OpenSubKey(key))
                    if (targetKey != null)
                    {
                        return targetKey.GetValue(name, null);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("[LoadSetting] - caught away exception", ex);
            }

            return null;
        }

        /// <summary>
        /// Creates both keys if needed; RegistryKey.SetValue infers the value kind from the runtime
        /// type, so an int is stored as a DWORD and LoadSetting returns it as an int.
        /// </summary>
        public static void SaveSetting(string appName, string key, string name, object value)
        {
            try
            {
                string s = @"Software\FenroNor\PlantTools\" + appName;
                using (var appKey = Registry.CurrentUser.CreateSubKey(s))
                using (var targetKey = appKey.CreateSubKey(key))
                {
                    targetKey.SetValue(name, value);
                }
            }
            catch (Exception ex)
            {
                Log.Error("[SaveSplitterSettings] - caught away exception", ex);
            }
        }

        /// <summary>
        /// registryKey must be a full path including the hive name, as Registry.GetValue requires.
        /// An InstallationLanguage value of exactly "en" or "de" decides. Anything else falls back
        /// to the operating system's installed UI culture: German when that is German, otherwise
        /// English. Unlike the methods above, this one has no try/catch.
        /// </summary>
        public static Language GetInstallationLanguage(string registryKey)
        {
            // GetValue gives null when the key is absent and the empty default when only the value
            // is absent; both end in the culture fallback.
            object objInstallLang = Registry.GetValue(registryKey, RegInstallationLanguage, string.Empty);
            string strInstallLang = "";
            if (objInstallLang != null)
            {
                // A non-string value such as a DWORD becomes null here and matches neither code.
                strInstallLang = objInstallLang as string;
            }

            Language lang;
            if (strInstallLang == "en")
            {
                lang = Language.English;
            }
            else if (strInstallLang == "de")
            {
                lang = Language.German;
            }
            else
            {
                if (System.Globalization.CultureInfo.InstalledUICulture.TwoLetterISOLanguageName == "de")
                {
                    lang = Language.German;
                }
                else
                {
                    lang = Language.English;
                }
            }

            return lang;
        }

        /// <summary>
        /// Treats FirstStart as a one-shot flag. When it holds 1, the method returns true and
        /// writes 0 back at once, so only the first call after the flag is set sees true. A missing
        /// key or value, or any other content, gives false and writes nothing. Registry errors are
        /// not caught and reach the caller.
        /// </summary>
        public static bool CheckApplicationFirstStart(string fullRegistryKeyPath)
        {
            bool isFirstStart = false;
            object regFirstStart = Registry.GetValue(fullRegistryKeyPath, RegFirstStart, null);
            if (regFirstStart != null)
            {
                // The reset keeps the value's kind. A string "1" is replaced by the string "0". A
                // DWORD 1 is read as a boxed int whose text parses to 1, and it is replaced by the
                // DWORD 0.
                if (regFirstStart.GetType() == typeof(string))
                {
                    if ((string)regFirstStart == "1")
                    {
                        isFirstStart = true;
                        Registry.SetValue(fullRegistryKeyPath, RegFirstStart, "0", RegistryValueKind.String);
                    }
                }
                else
                {
                    int tmpFirstStart;
                    if (int.TryParse(regFirstStart.ToString(), out tmpFirstStart))
                    {
                        if (tmpFirstStart == 1)
                        {
                            isFirstStart = true;
                            Registry.SetValue(fullRegistryKeyPath, RegFirstStart, 0, RegistryValueKind.DWord);
                        }
                    }
                }
            }

            return isFirstStart;
        }

        /// <summary>
        /// The working area excludes taskbars and docked toolbars, so a point under the taskbar
        /// counts as off screen.
        /// </summary>
        private static bool IsOnScreen(Point location)
        {
            Screen[] screens = Screen.AllScreens;
            foreach (Screen screen in screens)
            {
                if (screen.WorkingArea.Contains(location))
                {
                    return true;
                }
            }

            return false;
        }
    }
}
