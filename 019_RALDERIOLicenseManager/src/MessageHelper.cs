/*
 * Shows error, information, warning and question dialogs through the shared UserMessage helper,
 * always passing the application name from the resources as the caption. Each method forwards
 * directly to the matching UserMessage call; the owner overloads pass a parent window through, and
 * the question methods return the DialogResult the user chose.
 */
using System;
using System.Windows.Forms;
using RALDERIO.LicenseManager.Resources;

namespace RALDERIO.LicenseManager
{
    static class MessageHelper
    {
        public static void ShowError(Exception ex)
        {
            FenroNor.PlantToolsCommon.UserMessage.ShowError(Resources.Resources.ApplicationName, ex);
        }

        public static void ShowError(string message)
        {
            FenroNor.PlantToolsCommon.UserMessage.ShowError(Resources.Resources.ApplicationName, message);
        }

        /// <summary>
        /// The owner window is passed through so the dialog is parented to it rather than opened
        /// without an owner.
        /// </summary>
        public static void ShowError(IWin32Window owner, Exception ex)
        {
            FenroNor.PlantToolsCommon.UserMessage.ShowError(owner, Resources.Resources.ApplicationName, ex);
        }

        public static void ShowInfo(string message)
        {
            FenroNor.PlantToolsCommon.UserMessage.ShowInfo(Resources.Resources.ApplicationName, message);
        }

        public static void ShowInfo(IWin32Window owner, string message)
        {
            FenroNor.PlantToolsCommon.UserMessage.ShowInfo(owner, Resources.Resources.ApplicationName, message);
        }

        /// <summary>
        /// message is a composite format string, so ShowInfoFormat("Activated {0}", "SN1") shows
        /// "Activated SN1"; a malformed placeholder makes String.Format throw FormatException
        /// before any dialog appears.
        /// </summary>
        public static void ShowInfoFormat(string message, object arg0)
        {
            string text = String.Format(message, arg0);
            FenroNor.PlantToolsCommon.UserMessage.ShowInfo(Resources.Resources.ApplicationName, text);
        }

        public static void ShowWarning(string message)
        {
            FenroNor.PlantToolsCommon.UserMessage.ShowWarning(Resources.Resources.ApplicationName, message);
        }

        /// <summary>
        /// Returns the button the user pressed so the caller can branch on it.
        /// </summary>
        public static DialogResult ShowYNCQuestion(string message)
        {
            return FenroNor.PlantToolsCommon.UserMessage.ShowYNCQuestion(Resources.Resources.ApplicationName, message);
        }

        public static DialogResult ShowYNQuestion(string message)
        {
            return FenroNor.PlantToolsCommon.UserMessage.ShowYNQuestion(Resources.Resources.ApplicationName, message);
        }
    }
}
