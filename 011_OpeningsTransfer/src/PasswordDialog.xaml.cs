/*
 * Code-behind for a WPF dialog that either stores a new password hash or checks typed passwords
 * against hashes kept in the SQLite database at App.ThisApp.FileName. The caller sets
 * WriteOpenings and SetPassword before the window loads. WriteOpenings chooses the TGA (true) or
 * ACA (false) flavour, and SetPassword chooses storing (true) or verifying (false). The
 * constructor disables every input, and PasswdDialog_Loaded then enables the boxes that fit the
 * mode. Button_OK_Click does the database work for that same mode and sets DialogResult only on
 * success. The key-up handler enables OK once a box holds enough characters.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Forms;
using System.Windows.Markup;

using Autodesk.Revit.UI;
using Autodesk.Revit.DB;

namespace OpeningsTransfer
{
	/// <summary>
	/// Interaction logic for PasswordDialog.xaml
	/// </summary>
	public partial class PasswordDialog : Window
	{
		#region SanitaryMepConnector_Variables
		/// <summary>
		/// Full path of the assembly that contains App; the next field derives its folder from it.
		/// </summary>
		static string m_addInPath = typeof(App).Assembly.Location;
        static private string m_addinDirectory = System.IO.Path.GetDirectoryName(m_addInPath);
        #endregion

        #region Properties
        /// <summary>
        /// True selects the TGA password flow and false selects the ACA one; it must be set before
        /// the Loaded event, because PasswdDialog_Loaded and Button_OK_Click both branch on it.
        /// </summary>
        public bool WriteOpenings { get; set; }
        /// <summary>
        /// True means the OK button writes a new hash into Members, and false means it verifies the
        /// typed passwords against stored hashes.
        /// </summary>
        public bool SetPassword { get; set; }
        #endregion

        #region Constructor(s)
        public PasswordDialog()
		{
			// InitializeComponent must run first so that the named controls used below exist.
			this.InitializeComponent();
            
            this.textBox_Message.Text = string.Empty;
            // All inputs and OK start disabled; PasswdDialog_Loaded enables the ones that fit the
            // mode, and the key-up handler enables OK.
            this.textBox_PasswortACA.IsEnabled = false;
            this.PasswortBox_ACA.IsEnabled = false;
            this.textBox_PasswortTGA.IsEnabled = false;
            this.PasswortBox_TGA.IsEnabled = false;
            this.button_OK.IsEnabled = false;

            this.Title = "Passwort setzen";
            
            try
			{
				this.PasswortBox_TGA.AddHandler(System.Windows.UIElement.LostKeyboardFocusEvent, new KeyboardFocusChangedEventHandler(PasswortBox_LostFocus));
                // The final true (handledEventsToo) makes the handler run even when another
                // handler has already marked the key-up as handled.
                this.PasswortBox_TGA.AddHandler(System.Windows.UIElement.PreviewKeyUpEvent, new System.Windows.Input.KeyEventHandler(PasswortBox_KeyUp), true);

                this.PasswortBox_ACA.AddHandler(System.Windows.UIElement.LostKeyboardFocusEvent, new KeyboardFocusChangedEventHandler(PasswortBox_LostFocus));
                this.PasswortBox_ACA.AddHandler(System.Windows.UIElement.PreviewKeyUpEvent, new System.Windows.Input.KeyEventHandler(PasswortBox_KeyUp), true);
            }
            catch (Exception ex)
			{
				// Wiring failures are only traced, so the dialog still opens, but the OK button
				// would then never become enabled by typing.
				System.Diagnostics.Trace.WriteLine(ex.Message); 
				System.Diagnostics.Trace.WriteLine(ex.StackTrace); 
				System.Diagnostics.Trace.Flush();
			}
        }
        #endregion

        #region MEP-Passwort_setzen-Button

        /// <summary>
        /// Stores or verifies a password for the mode set by WriteOpenings and SetPassword; it
        /// reaches DialogResult = true only if no branch returned early and no exception was
        /// caught.
        /// </summary>
        private void Button_OK_Click(object sender, RoutedEventArgs e)
		{
            try
            {
                // A missing database file is treated the same as a failed check and shows the
                // generic failure message.
                if (File.Exists(App.ThisApp.FileName))
                {
                    try
                    {
                        // Opens an SQLite version 3 connection with UTF-8 text and connection
                        // pooling of up to 100 connections; the using blocks dispose the command
                        // and the connection on every return path.
                        using (SQLiteConnection connection = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
                        {
                            using (SQLiteCommand command = new SQLiteCommand(connection))
                            {
                                connection.Open();

                                if (WriteOpenings == true)
                                {
                                    if (SetPassword == true)
                                    {
                                        // The TGA box's password is hashed and stored as Base64
                                        // text under the fixed user name TGA_User.
                                        PasswordHash hash = new PasswordHash(this.PasswortBox_TGA.Password);

                                        // INSERT OR REPLACE makes SQLite delete any row that
                                        // violates a uniqueness constraint before inserting, so
                                        // setting the password again can overwrite the earlier
                                        // entry instead of failing.
                                        command.CommandText = "INSERT OR REPLACE INTO Members (UserName, Password) VALUES( 'TGA_User', @password )";

                                        string passwordStr = Convert.ToBase64String(hash.ToArray());

                                        command.Prepare();
                                        command.Parameters.Add("@password", DbType.String);
                                        command.Parameters["@password"].Value = passwordStr;

                                        command.ExecuteNonQuery();
                                    }
                                    else
                                    {
                                        SQLiteHelper sqlDB = new SQLiteHelper(command);

                                        string sql = string.Format("SELECT * FROM Members");
                                        DataTable userTable = sqlDB.Select(sql);

                                        // Builds a lookup of Members rows keyed by the string in
                                        // column index 1. Two rows with the same key make
                                        // ToDictionary throw, and the outer catch turns that into
                                        // the generic failure message.
                                        var dict = userTable.AsEnumerable().ToDictionary<DataRow, string, object>(row => row.Field<string>(1),
                                                                                                                  row => row);
                                        if (userTable != null && dict.Any())
                                        {
                                            // If no TGA_User row exists, the indexer throws
                                            // KeyNotFoundException, and the outer catch reports it
                                            // as a failed check.
                                            string passwortHash = ((DataRow)dict["TGA_User"])["Password"].ToString();
                                            string passWort = this.PasswortBox_TGA.Password;

                                            const string masterPasswortHash = "PLACEHOLDERxMASTERxPASSWORDxHASHxBASE64xVALUExxx";

                                            // A password that matches the master hash skips both
                                            // stored-hash checks, so the method falls through to
                                            // DialogResult = true.
                                            if (passWort != null && !new PasswordHash(Convert.FromBase64String(masterPasswortHash)).Verify(passWort))
                                            {
                                                // Rebuilds the stored hash from its Base64 text,
                                                // which reverses the ToBase64String used when the
                                                // password was set.
                                                var TGA_pw = new PasswordHash(Convert.FromBase64String(passwortHash));

                                                bool pwCheckTGA = TGA_pw.Verify(passWort);

                                                if (pwCheckTGA == false)
                                                {
                                                    this.textBox_Message.Foreground = new SolidColorBrush(System.Windows.Media.Colors.Red);
                                                    this.textBox_Message.Text = "Es wurde kein gültiges TGA_Passwort eingegeben.";
                                                    this.PasswortBox_TGA.Focus();
                                                    return;
                                                }

                                                //restliche Prüfung nur für ACA-Mitpassungssitzung nötig
                                                //wenn keine Proxy-ACA User aktiv, braucht kein ACA-Passwort eingegeben werden
                                                sql = string.Format("SELECT * FROM UserLog WHERE NOT Is_TgaUser");
                                                // An ACA password is required only when UserLog
                                                // holds rows that are not TGA users; this is the
                                                // same condition PasswdDialog_Loaded uses to enable
                                                // the ACA box.
                                                DataTable opUserTable = sqlDB.Select(sql);
                                                var dt = opUserTable.AsEnumerable().ToList<DataRow>();

                                                if (opUserTable != null && dt.Any())
                                                {
                                                    // Looks up ACA_User only at this point, so a missing
                                                    // ACA row fails only when non-TGA users are present.
                                                    passwortHash = ((DataRow)dict["ACA_User"])["Password"].ToString();
                                                    passWort = this.PasswortBox_ACA.Password;

                                                    if (passWort != null)
                                                    {
                                                        var ACA_pw = new PasswordHash(Convert.FromBase64String(passwortHash));

                                                        bool pwCheckACA = ACA_pw.Verify(passWort);

                                                        if (pwCheckACA == false)
                                                        {
                                                            this.textBox_Message.Foreground = new SolidColorBrush(System.Windows.Media.Colors.Red);
                                                            this.textBox_Message.Text = "Es wurde kein gültiges ACA Passwort eingegeben.";
                                                            this.PasswortBox_ACA.Focus();
                                                            // Each failed check returns before DialogResult is
                                                            // set, so the dialog stays open for another attempt.
                                                            return;
                                                        }
                                                    }
                                                }
                                            }

                                        }

                                    } // if (this.SetPassword == true)
                                }
                                else // if (this.WriteOpenings == false)
                                {
                                    // ACA-Passwort

                                    if (SetPassword == true)
                                    {
                                        // Same storing path as the TGA branch, but it hashes the
                                        // ACA box and writes the row for ACA_User.
                                        PasswordHash hash = new PasswordHash(this.PasswortBox_ACA.Password);

                                        command.CommandText = "INSERT OR REPLACE INTO Members (UserName, Password) VALUES( 'ACA_User', @password )";

                                        string passwordStr = Convert.ToBase64String(hash.ToArray());

                                        command.Prepare();
                                        command.Parameters.Add("@password", DbType.String);
                                        command.Parameters["@password"].Value = passwordStr;

                                        command.ExecuteNonQuery();
                                    }
                                    else
                                    {
                                        // Verification in ACA mode follows the same steps as the
                                        // TGA mode: first the TGA password (unless it matches the
                                        // master hash), then the ACA password when non-TGA users
                                        // are logged.
                                        SQLiteHelper sqlDB = new SQLiteHelper(command);

                                        string sql = string.Format("SELECT * FROM Members");
                                        DataTable userTable = sqlDB.Select(sql);

                                        var dict = userTable.AsEnumerable().ToDictionary<DataRow, string, object>(row => row.Field<string>(1),
                                                                                                                  row => row);
                                        if (userTable != null && dict.Any())
                                        {
                                            string passwortHash = ((DataRow)dict["TGA_User"])["Password"].ToString();
                                            string passWort = this.PasswortBox_TGA.Password;

                                            const string masterPasswortHash = "PLACEHOLDERxMASTERxPASSWORDxHASHxBASE64xVALUExxx";

                                            if (!new PasswordHash(Convert.FromBase64String(masterPasswortHash)).Verify(passWort) && passWort != null)
                                            {
                                                var TGA_pw = new PasswordHash(Convert.FromBase64String(passwortHash));

                                                bool pwCheckTGA = TGA_pw.Verify(passWort);

                                                if (pwCheckTGA == false)
                                                {
                                                    this.textBox_Message.Foreground = new SolidColorBrush(System.Windows.Media.Colors.Red);
                                                    this.textBox_Message.Text = "Es wurde kein gültiges TGA_Passwort eingegeben.";
                                                    this.PasswortBox_TGA.Focus();
                                                    return;
                                                }

                                                //restliche Prüfung nur für ACA-Mitpassungssitzung nötig
                                                //wenn keine Proxy-ACA User aktiv, braucht kein ACA-Passwort eingegeben werden
                                                sql = string.Format("SELECT * FROM UserLog WHERE NOT Is_TgaUser");
                                                DataTable opUserTable = sqlDB.Select(sql);
                                                var dt = opUserTable.AsEnumerable().ToList<DataRow>();

                                                if (opUserTable != null && dt.Any())
                                                {
                                                    passwortHash = ((DataRow)dict["ACA_User"])["Password"].ToString();
                                                    passWort = this.PasswortBox_ACA.Password;

                                                    if (passWort != null)
                                                    {
                                                        var ACA_pw = new PasswordHash(Convert.FromBase64String(passwortHash));

                                                        bool pwCheckACA = ACA_pw.Verify(passWort);

                                                        if (pwCheckACA == false)
                                                        {
                                                            this.textBox_Message.Foreground = new SolidColorBrush(System.Windows.Media.Colors.Red);
                                                            this.textBox_Message.Text = "Es wurde kein gültiges ACA Passwort eingegeben.";
                                                            return;
                                                        }
                                                    }
                                                }
                                            }

                                        }


                                    } // if (this.SetPassword == false)
                                }
                            }
                        }

                    }
                    catch (SQLiteException sqliteEx)
                    {
                        // Database errors are traced and reported as a failed check, and the
                        // dialog stays open.
                        System.Diagnostics.Trace.WriteLine(sqliteEx.Message);
                        System.Diagnostics.Trace.WriteLine(sqliteEx.StackTrace);
                        System.Diagnostics.Trace.Flush();

                        ShowVerificationFailed();
                        return;
                    }
                }
                else
                {
                    ShowVerificationFailed();
                    return;
                }
            }
            catch (Exception ex)
            {
                // Catches everything else, including missing dictionary keys, duplicate keys and
                // bad Base64 text, and shows the generic failure message.
                System.Diagnostics.Trace.WriteLine(ex.Message);
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Flush();

                ShowVerificationFailed();
                return;
            }

            // Setting DialogResult on a window shown with ShowDialog closes it and returns true to
            // the caller.
            this.DialogResult = true;
        }

        /// <summary>
        /// Shows the red generic failure text and puts focus back on the TGA box.
        /// </summary>
        private void ShowVerificationFailed()
        {
            this.textBox_Message.Foreground = new SolidColorBrush(System.Windows.Media.Colors.Red);
            this.textBox_Message.Text = "Die Passwortprüfung konnte nicht durchgeführt werden.";
            this.PasswortBox_TGA.Focus();
        }

        #endregion

        #region PasswortBox Handlers

        /// <summary>
        /// Enables OK once the box holds more than five characters, so "abc12" leaves OK disabled
        /// and "abc123" enables it. Later edits never disable it again.
        /// </summary>
        private void PasswortBox_KeyUp(object sender, System.Windows.Input.KeyEventArgs e)
        {
            if (sender.GetType() == typeof(PasswordBox))
            {
                // Return is ignored here, and an empty box returns early without touching the
                // button.
                if (e.Key != Key.Return)
                {
                    PasswordBox passwordBox = (PasswordBox)sender;

                    if (string.IsNullOrEmpty(passwordBox.Password))
                    {
                        return;
                    }

                    try
                    {
                        if (passwordBox.Password.Count() > 5) this.button_OK.IsEnabled = true;

                        // Marks the key event handled only after the length check has run.
                        e.Handled = true;
                    }
                    catch (Exception ex)
                    {
                        System.Diagnostics.Trace.WriteLine(ex.Message);
                        System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                        System.Diagnostics.Trace.Flush();
                    }
                }
            }
        }

        /// <summary>
        /// Marks the lost-focus event handled only when the box is non-empty; empty boxes let the
        /// event continue.
        /// </summary>
        private static void PasswortBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (sender.GetType() == typeof(PasswordBox))
            {
                if (string.IsNullOrEmpty(((PasswordBox)sender).Password))
                {
                    return;
                }

                try
                {
                    e.Handled = true;
                }
                catch (Exception ex)
                {
                    System.Diagnostics.Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
                    System.Diagnostics.Trace.Indent();
                    System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                    System.Diagnostics.Trace.Unindent();
                    System.Diagnostics.Trace.Flush();
                }
            }
        }
        #endregion

        /// <summary>
        /// Creates a Revit transaction on doc and, when asked, sets its failure-handling options so
        /// that pending failures are cleared after a rollback; the caller must start and commit it.
        /// </summary>
        private static Transaction MakeTransaction(Document doc, string name, bool useFailureHandlingOpts)
		{
			Transaction t = new Transaction(doc, name);
			
			if (useFailureHandlingOpts)
			{
				FailureHandlingOptions opts = t.GetFailureHandlingOptions();
				opts.SetClearAfterRollback(true);
				t.SetFailureHandlingOptions(opts);
			}
			return t;
		}
        #region Window_LoadedAndRendered_Methodes

        private void Window_ContentRendered(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Enables inputs and sets the prompt for the mode chosen by WriteOpenings and SetPassword.
        /// Setting either flag after this has run leaves the controls out of step with
        /// Button_OK_Click.
        /// </summary>
        private void PasswdDialog_Loaded(object sender, RoutedEventArgs e)
        {
            if (this.WriteOpenings == true)
            {
                this.textBox_Message.Foreground = new SolidColorBrush(System.Windows.Media.Colors.Black);
                this.textBox_PasswortTGA.IsEnabled = true;
                this.PasswortBox_TGA.IsEnabled = true;
                this.textBox_PasswortACA.IsEnabled = false;
                this.PasswortBox_ACA.IsEnabled = false;

                // TGA setting mode needs only the TGA box, so focus goes there and no database
                // access happens.
                if (this.SetPassword == true)
                {
                    this.textBox_Message.Text = "TGA-Passwort setzen";
                    this.PasswortBox_TGA.Focus();
                }
                else if (this.SetPassword == false)
                {
                    using (SQLiteConnection connection = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
                    {
                        using (SQLiteCommand command = new SQLiteCommand(connection))
                        {
                            connection.Open();

                            try
                            {
                                SQLiteHelper sqlDB = new SQLiteHelper(command);

                                // Non-TGA rows in UserLog decide whether the ACA box is needed as
                                // well, for example one such row enables it and zero rows keep it
                                // disabled.
                                string sql = string.Format("SELECT * FROM UserLog WHERE NOT Is_TgaUser");
                                DataTable opUserTable = sqlDB.Select(sql);
                                var dt = opUserTable.AsEnumerable().ToList<DataRow>();

                                if (opUserTable != null && dt.Any())
                                {
                                    this.textBox_PasswortACA.IsEnabled = true;
                                    this.PasswortBox_ACA.IsEnabled = true;
                                    this.textBox_Message.Text = "TGA und ACA Passwort eingeben";
                                }
                                else
                                {
                                    this.textBox_Message.Text = "TGA Passwort eingeben";
                                }

                                this.PasswortBox_TGA.Focus();
                            }
                            catch (SQLiteException sqliteEx)
                            {
                                // On a database error the message text stays empty and only the
                                // TGA box remains enabled.
                                System.Diagnostics.Trace.WriteLine(sqliteEx.Message);
                                System.Diagnostics.Trace.WriteLine(sqliteEx.StackTrace);
                                System.Diagnostics.Trace.Flush();
                            }
                        }
                    }
                }
            
            }
            else // if (this.WriteOpenings == false)
            {
                // ACA verification mode enables the TGA box and, like the TGA mode, adds the ACA
                // box only when non-TGA users are logged.
                if (this.SetPassword == false)
                {
                    using (SQLiteConnection connection = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
                    {
                        this.textBox_PasswortTGA.IsEnabled = true;
                        this.PasswortBox_TGA.IsEnabled = true;

                        using (SQLiteCommand command = new SQLiteCommand(connection))
                        {
                            connection.Open();

                            try
                            {
                                SQLiteHelper sqlDB = new SQLiteHelper(command);

                                string sql = string.Format("SELECT * FROM UserLog WHERE NOT Is_TgaUser");
                                DataTable opUserTable = sqlDB.Select(sql);
                                var dt = opUserTable.AsEnumerable().ToList<DataRow>();

                                if (opUserTable != null && dt.Any())
                                {
                                    this.textBox_PasswortACA.IsEnabled = true;
                                    this.PasswortBox_ACA.IsEnabled = true;
                                    this.textBox_Message.Text = "TGA und ACA Passwort eingeben";
                                }
                                else
                                {
                                    this.textBox_Message.Text = "TGA Passwort eingeben";
                                }

                                this.PasswortBox_TGA.Focus();
                            }
                            catch (SQLiteException sqliteEx)
                            {
                                System.Diagnostics.Trace.WriteLine(sqliteEx.Message);
                                System.Diagnostics.Trace.WriteLine(sqliteEx.StackTrace);
                                System.Diagnostics.Trace.Flush();
                            }
                        }
                    }
                }
                else // if (this.SetPassword == true)
                {
                    // ACA setting mode disables the TGA inputs and needs only the ACA box.
                    this.textBox_Message.Text = "ACA-Passwort setzen";
                    this.textBox_PasswortTGA.IsEnabled = false;
                    this.PasswortBox_TGA.IsEnabled = false;
                    this.textBox_PasswortACA.IsEnabled = true;
                    this.PasswortBox_ACA.IsEnabled = true;
                    this.PasswortBox_ACA.Focus();
                }
            }
        }
        #endregion

        #region tabItem_Passwort_aendern
        private void PasswortChangeButton_Click(object sender, RoutedEventArgs e)
        {

        }
        #endregion

        private void TabControl_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }
	}
}
