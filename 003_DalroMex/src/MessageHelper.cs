using System;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon;
using DalroMex;



using DalroMex;


namespace DalroMex
{
    /// <summary>
    /// Shows messages titled with the application name.
    /// </summary>
    static class MessageHelper
    {
        public static void ShowError(Exception ex)
        {
            UserMessage.ShowError(Properties.Settings.Default.ApplicationName, ex);
        }

        public static void ShowError(string message, Exception ex)
        {
            UserMessage.ShowError(Properties.Settings.Default.ApplicationName, message, ex);
        }

        public static void ShowError(string message)
        {
            UserMessage.ShowError(Properties.Settings.Default.ApplicationName, message);
        }

        public static void ShowInfo(string message)
        {
            UserMessage.ShowInfo(Properties.Settings.Default.ApplicationName, message);
        }

        public static void ShowWarning(string message)
        {
            UserMessage.ShowWarning(Properties.Settings.Default.ApplicationName, message);
        }

        /// <summary>
        /// Yes/No/Cancel question; the caller checks for Cancel as well as Yes and No.
        /// </summary>
        public static DialogResult ShowYNCQuestion(string message)
        {
            return UserMessage.ShowYNCQuestion(Properties.Settings.Default.ApplicationName, message);
        }

        public static DialogResult ShowYNQuestion(string message)
        {
            return UserMessage.ShowYNQuestion(Properties.Settings.Default.ApplicationName, message);
        }
    }
}
