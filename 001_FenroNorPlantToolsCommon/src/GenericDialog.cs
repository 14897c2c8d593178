using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Class to encapsulate and provide easy access to showing a generic dialog form with all the bells and whistles
    /// </summary>
    public static class GenericDialog
    {
        #region Generic Dialog Options and Settings
        /// <summary>
        /// Default 'Owner' window for generic dialog box forms
        /// </summary>
        public const IWin32Window c_Owner_Default = null;
        /// <summary>
        /// Default 'Title' for any dialog form generic. This sets the window caption
        /// </summary>
        public const string c_Title_Default = null;
        /// <summary>
        /// Instruction text string to be displayed prominantly at the top of the dialog form.
        /// This should just be a heading and not lengthy as to whats being asked
        /// </summary>
        public const string c_MainInstruction_Default = null;
        /// <summary>
        /// WHAT this dialog is stating or asking, in plain and simple text
        /// </summary>
        public const string c_Content_Default = null;
        /// <summary>
        /// Standard buttons on the bottom of the dialog form. Do not use to show Yes/No, etc. 
        /// Is for standard stuff like OK, Cancel, Abort, etc.
        /// </summary>
        public const GenericDialogButtons c_Buttons_Default = GenericDialogButtons.None;
        /// <summary>
        /// Main Icon to display on the dialog
        /// </summary>
        public const GenericDialogIcons c_MainIcon_Default = GenericDialogIcons.None;
        /// <summary>
        /// Expanded Information Toggle Text - normally about or more information
        /// </summary>
        public const string c_ExpandedInfo_Default = null;
        /// <summary>
        /// Footer text to show at the bottom of the box - gray text on the bottom left
        /// </summary>
        public const string c_Footer_Default = null;
        /// <summary>
        /// Icon to show along with the footer text
        /// </summary>
        public const GenericDialogIcons c_FooterIcon_Default = GenericDialogIcons.None;
        /// <summary>
        /// Verification Check box text
        /// </summary>
        public const string c_VerificationText_Default = null;
        /// <summary>
        /// Buttons to show along the bottom of the form. Uses "|" to separate each button
        /// </summary>
        public const string c_TaskButtons_Default = null;
        /// <summary>
        /// Default index task button
        /// </summary>
        public const int c_DefaultTaskButtonIndex_Default = 0;
        /// <summary>
        /// Radiobutton instructions or informational text to show underneath the normal 'Content' text
        /// </summary>
        public const string c_RadioButtons_Default = null;
        /// <summary>
        /// Default index for the radio button list
        /// </summary>
        public const int c_DefaultRadioButtonIndex_Default = 0;
        /// <summary>
        /// Show the form as a tool window if windows 7 or higher
        /// </summary>
        public const bool c_UseToolWindowOnXP_Default = true;
        /// <summary>
        /// Default width of the form
        /// </summary>
        public const int c_FormWidth_Default = 550;
        /// <summary>
        /// If set to true will also play the system sounds based on the dialog icon type shown
        /// </summary>
        public const bool c_PlaySystemSounds_Default = false;
        /// <summary>
        /// Use a Plant Tools specific icon to show the form
        /// </summary>
        public const Icon c_FormIcon_Default = null;
        /// <summary>
        /// An image - will show this image on the upper left corner of the dialog stuff. Is 100x100
        /// </summary>
        public const Image c_FormIconImage_Default = null;
        /// <summary>
        /// An image path - will show this image on the upper left corner of the dialog stuff. Is 100x100
        /// </summary>
        public const string c_FormIconPath_Default = null;
        /// <summary>
        /// Whether or not to show the cancel button on the form - including the close 'x' button if not using 
        /// a tool window border style.
        /// </summary>
        public const bool c_ShowCancelButton = false;

        /// <summary>
        /// Default setting for 'use verification' flag
        /// </summary>
        public const bool c_useVerificationFlag = false;

        #endregion

        #region Properties
        /// <summary>
        /// Shared results of the most recent dialog. Each Show method overwrites only the values
        /// its own dialog produces. ShowMessageBox and the error, info, warning and question
        /// methods set just VerificationChecked, so RadioButtonResult and TaskButtonResult keep
        /// whatever an earlier radio or task dialog left, or -1 if none has run yet. Read them
        /// straight after the call that set them.
        /// </summary>
        public static Boolean VerificationChecked = false;
        /// <summary>
        /// Set from the form after every radio dialog, even one closed with Cancel. It can
        /// therefore hold an index while ShowRadioBox itself returned -1. Check the return value,
        /// not this field, to know whether a choice was confirmed.
        /// </summary>
        public static Int32 RadioButtonResult = -1;
        /// <summary>
        /// Same rule as RadioButtonResult. It is written after every task dialog whatever the
        /// DialogResult, so it may differ from the -1 that ShowTaskBox returns on a close other
        /// than OK.
        /// </summary>
        public static Int32 TaskButtonResult = -1;
        private static Int32 m_formWidth = c_FormWidth_Default;
        private static Boolean m_useToolWindowStyle = c_UseToolWindowOnXP_Default;
        private static Boolean m_playSystemSounds = c_PlaySystemSounds_Default;
        /// <summary>
        /// Caption used whenever a caller passes a null or empty title. The braces are part of the
        /// text, so it appears on screen exactly like this until OverallTitle is assigned.
        /// </summary>
        private static String m_overallTitle = "{Plant Tools Application Name}";
        private static Image m_imageFormImage = null;

        /// <summary>
        /// Read at show time by every method except ShowGenericDialog, which takes width, tool
        /// window style, sounds and image as its own parameters. No range check is made here, so
        /// zero or negative values reach the form as given.
        /// </summary>
        public static Int32 FormWidth { get { return m_formWidth; } set { m_formWidth = value; } }
        public static Boolean UseToolWindowStyle { get { return m_useToolWindowStyle; } set { m_useToolWindowStyle = value; } }
        public static Boolean PlaySystemSounds { get { return m_playSystemSounds; } set { m_playSystemSounds = value; } }
        public static String OverallTitle { get { return m_overallTitle; } set { m_overallTitle = value; } }
        /// <summary>
        /// The same Image instance is handed to every form shown afterwards. Nothing in this class
        /// copies or disposes it.
        /// </summary>
        public static Image FormImage { get { return m_imageFormImage; } set { m_imageFormImage = value; } }
        #endregion

        #region Helper methods
        /// <summary>
        /// Delegates to the form's static method, so callers can get an icon image without creating
        /// a form.
        /// </summary>
        public static System.Drawing.Image GetSysIcon(GenericDialogIcons mainIcon)
        { return FenroNor.PlantToolsCommon.GenericDialogForm.GetSysIcon(mainIcon); }
        #endregion

        #region Doessomething Public Events
        /// <summary>
        /// These are plain static delegate fields, not events. Assigning one replaces any handler
        /// set before, and it is attached to every dialog shown afterwards until set back to null.
        /// Use += to combine handlers.
        /// </summary>
        public static EventHandler OnGenericDialogFormShown = null;
        public static FormClosedEventHandler OnGenericDialogFormClosed = null;
        #endregion

        /// <summary>
        /// Read from the resources on each access. It is used as the checkbox text whenever
        /// useVerificationFlag is true.
        /// </summary>
        public static string DefaultVerificationText
        {
            get { return FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.VerificationText; }
        }
        #region Main ShowGenericDialog methods

        #region Show ShowGenericDialog ENTRY POINT

        /// <summary>
        /// Shows the generic dialog and returns after it has been closed
        /// </summary>
        /// <returns>Returns the 'DialogResult' enum that is normally returned from standard and default dialogsForms</returns>
        public static DialogResult ShowGenericDialog(
            IWin32Window owner = c_Owner_Default,
            string title = c_Title_Default,
            string mainInstruction = c_MainInstruction_Default,
            string content = c_Content_Default,
            GenericDialogButtons buttons = c_Buttons_Default,
            GenericDialogIcons mainIcon = c_MainIcon_Default,
            string expandedInfo = c_ExpandedInfo_Default,
            string footer = c_Footer_Default,
            GenericDialogIcons footerIcon = c_FooterIcon_Default,
            string verificationText = c_VerificationText_Default,
            string taskButtons = c_TaskButtons_Default,
            int defaultTaskButtonIndex = c_DefaultTaskButtonIndex_Default,
            string radioButtons = c_RadioButtons_Default,
            int defaultRadioButtonIndex = c_DefaultRadioButtonIndex_Default, 
            bool useToolWindowOnXP = c_UseToolWindowOnXP_Default,
            int formWidth = c_FormWidth_Default,
            bool playSystemSounds = c_PlaySystemSounds_Default,
            System.Drawing.Image formImage = c_FormIconImage_Default)
        {
            DialogResult result;
            // This entry point takes width, tool window style, sounds and image only from its own
            // parameters, with the c_..._Default constants as defaults. FormWidth,
            // UseToolWindowStyle, PlaySystemSounds and FormImage therefore have no effect here. An
            // empty title still falls back to OverallTitle.
            using (GenericDialogForm form = new GenericDialogForm(String.IsNullOrEmpty(title) ? OverallTitle : title, mainInstruction, content,
                buttons, mainIcon, expandedInfo, footer, footerIcon, verificationText, taskButtons, defaultTaskButtonIndex, 
                radioButtons, defaultRadioButtonIndex, useToolWindowOnXP, formWidth, playSystemSounds, formImage))
            {
                // Handlers go onto each new form before ShowDialog so the Shown event is caught.
                // The form is disposed at the end of the using block, so nothing needs to detach
                // them.
                if (OnGenericDialogFormShown != null)
                { form.Shown += OnGenericDialogFormShown; }
                if (OnGenericDialogFormClosed != null)
                { form.FormClosed += OnGenericDialogFormClosed; }
                // Unlike the other methods, a null owner is passed straight to ShowDialog instead
                // of branching to the parameterless overload.
                result = form.ShowDialog(owner);

                // The results are read inside the using block: after ShowDialog has returned, and
                // before the form is disposed. A modally shown form is hidden rather than disposed
                // on close, so its properties are still readable here. This is the only method
                // that sets all three shared results.
                RadioButtonResult = form.RadioButtonIndex;
                TaskButtonResult = form.TaskButtonIndex;
                VerificationChecked = form.VerificationCheckBoxChecked;
            }
            return result;
        }
        #endregion

        /// <summary>
        /// Returns the dialog results plus whether or not the 'Do not show me again' flag was set
        /// True = the flag was set
        /// False = The flag was not set.
        /// </summary>
        /// <param name="mainInstruction"></param>
        /// <param name="content"></param>
        /// <param name="buttons"></param>
        /// <param name="mainIcon"></param>
        /// <param name="expandedInfo"></param>
        /// <param name="footer"></param>
        /// <param name="footerIcon"></param>
        /// <param name="useVerificationFlag">Is this available option enabled.</param>
        public static DoNotShowAgainFlagDialogResult ShowMessageBox(
            IWin32Window owner = c_Owner_Default,
            string title = c_Title_Default,
            string mainInstruction = c_MainInstruction_Default,
            string content = c_Content_Default,
            GenericDialogButtons buttons = c_Buttons_Default,
            GenericDialogIcons mainIcon = c_MainIcon_Default,
            string expandedInfo = c_ExpandedInfo_Default,
            string footer = c_Footer_Default,
            GenericDialogIcons footerIcon = c_FooterIcon_Default,
            bool useVerificationFlag = c_useVerificationFlag)
        {
            DialogResult result;
            using (GenericDialogForm form = new GenericDialogForm(String.IsNullOrEmpty(title) ? OverallTitle : title, mainInstruction, content, 
                buttons, mainIcon, expandedInfo, footer, footerIcon,
                useVerificationFlag ? DefaultVerificationText : null,
                null, 0, null, 0, UseToolWindowStyle, FormWidth, PlaySystemSounds, m_imageFormImage))
            {
                if (OnGenericDialogFormShown != null)
                { form.Shown += OnGenericDialogFormShown; }
                if (OnGenericDialogFormClosed != null)
                { form.FormClosed += OnGenericDialogFormClosed; }
                if (owner == null)
                {
                    result = form.ShowDialog();
                }
                else
                {
                    result = form.ShowDialog(owner);
                }
                // Only VerificationChecked is updated here. RadioButtonResult and TaskButtonResult
                // keep their earlier values.
                VerificationChecked = form.VerificationCheckBoxChecked;
            }
            // The returned flag is the value just stored in VerificationChecked, so the shared
            // field and the result agree until the next dialog.
            return new DoNotShowAgainFlagDialogResult(result, VerificationChecked);
        }

        /// <summary>
        /// Calls the ShowMessageBox method returning the dialog results plus whether or not the 'Do not show me again' flag was set
        /// True = the flag was set
        /// False = The flag was not set.
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowMessageBox(IWin32Window owner, string mainInstruction, string content,
            GenericDialogButtons buttons, GenericDialogIcons mainIcon, string expandedInfo, string footer, GenericDialogIcons footerIcon,
            bool useVerificationFlag)
        {
            // A null title makes the greater method fall back to OverallTitle.
            return GenericDialog.ShowMessageBox(owner, null, mainInstruction, content, buttons, mainIcon, expandedInfo, footer, footerIcon, useVerificationFlag);
        }

        /// <summary>
        /// Calls the ShowMessageBox method returning the dialog results plus whether or not the 'Do not show me again' flag was set
        /// True = the flag was set
        /// False = The flag was not set.
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowMessageBox(string mainInstruction, string content,
            GenericDialogButtons buttons, GenericDialogIcons mainIcon, string expandedInfo, string footer, GenericDialogIcons footerIcon,
            bool useVerificationFlag)
        {
            // With null first and a GenericDialogButtons in fourth place, this resolves to the
            // owner overload above, not to the one with a title parameter.
            return GenericDialog.ShowMessageBox( null, mainInstruction, content, buttons, mainIcon, expandedInfo, footer, footerIcon, useVerificationFlag);
        }

        /// <summary>
        /// Calls the greater method
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowMessageBox(IWin32Window owner, string mainInstruction, string content,
            GenericDialogButtons buttons, GenericDialogIcons mainIcon, bool useVerificationFlag)
        {
            // No expanded information, footer or footer icon is shown.
            return GenericDialog.ShowMessageBox(owner, mainInstruction, content, buttons, mainIcon, null, null, GenericDialogIcons.None, useVerificationFlag);
        }
        /// <summary>
        /// Calls the greater method using an assumed owner of 'null'
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowMessageBox(string mainInstruction, string content,
            GenericDialogButtons buttons, GenericDialogIcons mainIcon, bool useVerificationFlag)
        {
            return GenericDialog.ShowMessageBox(null, mainInstruction, content, buttons, mainIcon, useVerificationFlag);
        }

        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowMessageBox(IWin32Window owner, string mainInstruction, string content,
            GenericDialogButtons buttons, GenericDialogIcons mainIcon, string expandedInfo, string footer, GenericDialogIcons footerIcon)
        {
            // The verification checkbox is never offered here, and only the DialogResult is passed
            // back. The shared VerificationChecked is still overwritten.
            return GenericDialog.ShowMessageBox(owner, mainInstruction, content, buttons, mainIcon, expandedInfo, footer, footerIcon, false).DlgResult;
        }
        
        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowMessageBox(string mainInstruction, string content,
            GenericDialogButtons buttons, GenericDialogIcons mainIcon, string expandedInfo, string footer, GenericDialogIcons footerIcon)
        {
            // Binds to the DialogResult overload that takes an owner. The call has eight arguments
            // and the last is a GenericDialogIcons, which cannot go to a bool.
            return GenericDialog.ShowMessageBox(null, mainInstruction, content, buttons, mainIcon, expandedInfo, footer, footerIcon);
        }


        /// <summary>
        /// Ugly, trying to not break existing code. 
        /// Just call yourself a wacker or wackette if you this method.
        /// </summary>
        public static DialogResult ShowMessageBox(IWin32Window owner, string mainInstruction, string content,
            GenericDialogButtons buttons, GenericDialogIcons mainIcon)
        {
            return GenericDialog.ShowMessageBox(owner, mainInstruction, content, buttons, mainIcon, null, null, GenericDialogIcons.None);
        }
        /// <summary>
        /// Ugly, trying to not break existing code. 
        /// Just call yourself a wacker or wackette if you this method.
        /// </summary>
        public static DialogResult ShowMessageBox(string mainInstruction, string content,
            GenericDialogButtons buttons, GenericDialogIcons mainIcon)
        {
            return GenericDialog.ShowMessageBox(null, mainInstruction, content, buttons, mainIcon, null, null, GenericDialogIcons.None);
        }
        
        /// <summary>
        /// Returns an integer index of the selected radio button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static int ShowRadioBox(
            IWin32Window owner = c_Owner_Default,
            string title = c_Title_Default,
            string mainInstruction = c_MainInstruction_Default,
            string content = c_Content_Default,
            GenericDialogIcons mainIcon = c_MainIcon_Default,
            string expandedInfo = c_ExpandedInfo_Default,
            string footer = c_Footer_Default,
            GenericDialogIcons footerIcon = c_FooterIcon_Default,
            bool useVerificationFlag = c_useVerificationFlag,
            string radioButtons = c_RadioButtons_Default,
            int defaultRadioButtonIndex = c_DefaultRadioButtonIndex_Default)
        {
            DialogResult result;
            // Radio dialogs always get OK and Cancel as standard buttons and no task buttons.
            using (GenericDialogForm form = new GenericDialogForm(String.IsNullOrEmpty(title) ? OverallTitle : title, mainInstruction, content,
                GenericDialogButtons.OKCancel, mainIcon, expandedInfo, footer, footerIcon, useVerificationFlag ? DefaultVerificationText : null, null, 0,
                radioButtons, defaultRadioButtonIndex, UseToolWindowStyle, FormWidth, PlaySystemSounds, m_imageFormImage))
            {
                if (OnGenericDialogFormShown != null)
                { form.Shown += OnGenericDialogFormShown; }
                if (OnGenericDialogFormClosed != null)
                { form.FormClosed += OnGenericDialogFormClosed; }
                if (owner == null)
                {
                    result = form.ShowDialog();
                }
                else
                {
                    result = form.ShowDialog(owner);
                }
                VerificationChecked = form.VerificationCheckBoxChecked;
                RadioButtonResult = form.RadioButtonIndex;
            }
            // Only an OK close returns the chosen index. Cancel or any other result gives -1, so
            // an index of -1 reported by the form looks the same as a cancel.
            if (result == System.Windows.Forms.DialogResult.OK)
            { return RadioButtonResult; }
            else
            { return -1; }
        }

        /// <summary>
        /// Returns an integer index of the selected radio button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static Int32 ShowRadioBox(IWin32Window owner, string mainInstruction, string content,
            GenericDialogIcons mainIcon, string expandedInfo, string footer, GenericDialogIcons footerIcon, bool useVerificationFlag,
            string radioButtons,int defaultRadioButtonIndex)
        {
            return GenericDialog.ShowRadioBox(owner, null, mainInstruction, content, mainIcon, expandedInfo, footer, footerIcon, useVerificationFlag, radioButtons, defaultRadioButtonIndex);
        }

        /// <summary>
        /// Returns an integer index of the selected radio button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static Int32 ShowRadioBox(string mainInstruction, string content,
            GenericDialogIcons mainIcon, string expandedInfo, string footer, GenericDialogIcons footerIcon, bool useVerificationFlag,
            string radioButtons, int defaultRadioButtonIndex)
        {
            return GenericDialog.ShowRadioBox(null, mainInstruction, content, mainIcon, expandedInfo, footer, footerIcon, useVerificationFlag, radioButtons, defaultRadioButtonIndex);
        }

        /// <summary>
        /// Returns an integer index of the selected radio button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static Int32 ShowRadioBox(IWin32Window owner, string mainInstruction, string content,
            GenericDialogIcons mainIcon, string expandedInfo, string footer, GenericDialogIcons footerIcon, bool useVerificationFlag, string radioButtons)
        {
            // The default radio index is fixed at 0.
            return GenericDialog.ShowRadioBox(owner, mainInstruction, content, mainIcon, expandedInfo, footer, footerIcon, useVerificationFlag, radioButtons, 0);
        }

        /// <summary>
        /// Returns an integer index of the selected radio button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static Int32 ShowRadioBox(string mainInstruction, string content,
            GenericDialogIcons mainIcon, string expandedInfo, string footer, GenericDialogIcons footerIcon, bool useVerificationFlag,
            string radioButtons)
        {
            return GenericDialog.ShowRadioBox(mainInstruction, content, mainIcon, expandedInfo, footer, footerIcon, useVerificationFlag, radioButtons, 0);
        }

        /// <summary>
        /// Returns an integer index of the selected radio button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static Int32 ShowRadioBox(IWin32Window owner, string mainInstruction, string content, string radioButtons, int defaultRadioButtonIndex)
        {
            // The short overloads fix the Question icon, show no expanded information or footer,
            // and never offer the verification checkbox.
            return GenericDialog.ShowRadioBox(owner, null, mainInstruction, content, GenericDialogIcons.Question, null, null, GenericDialogIcons.None, false, radioButtons, defaultRadioButtonIndex);
        }


        /// <summary>
        /// Returns an integer index of the selected radio button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static Int32 ShowRadioBox(string mainInstruction, string content, string radioButtons, int defaultRadioButtonIndex)
        {
            return GenericDialog.ShowRadioBox(null, null, mainInstruction, content, GenericDialogIcons.Question, null, null, GenericDialogIcons.None, false, radioButtons, defaultRadioButtonIndex);
        }
        
        /// <summary>
        /// Returns an integer index of the selected radio button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static Int32 ShowRadioBox(IWin32Window owner, string mainInstruction, string content, string radioButtons)
        {
            // With the last argument left out, this binds to the main method, which uses
            // c_DefaultRadioButtonIndex_Default (0) as the default radio index.
            return GenericDialog.ShowRadioBox(owner, null, mainInstruction, content, GenericDialogIcons.Question, null, null, GenericDialogIcons.None, false, radioButtons);
        }

        /// <summary>
        /// Returns an integer index of the selected radio button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static Int32 ShowRadioBox(string mainInstruction, string content, string radioButtons)
        {
            // Same as above with a null owner, so the parameterless ShowDialog is used.
            return GenericDialog.ShowRadioBox(null, null, mainInstruction, content, GenericDialogIcons.Question, null, null, GenericDialogIcons.None, false, radioButtons);
        }

        /// <summary>
        /// Returns an integer index of the selected button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static Int32 ShowTaskBox(
            IWin32Window owner = c_Owner_Default,
            string title = c_Title_Default,
            string mainInstruction = c_MainInstruction_Default,
            string content = c_Content_Default,
            GenericDialogIcons mainIcon = c_MainIcon_Default,
            string expandedInfo = c_ExpandedInfo_Default,
            string footer = c_Footer_Default,
            GenericDialogIcons footerIcon = c_FooterIcon_Default,
            bool useVerificationFlag = c_useVerificationFlag, 
            string taskButtons = c_TaskButtons_Default,
            int defaultTaskButtonIndex = c_DefaultTaskButtonIndex_Default,
            bool showCancelButton = c_ShowCancelButton)
        {
            DialogResult result;
            // When showCancelButton is false, no standard buttons are requested, leaving only the
            // task buttons.
            GenericDialogButtons buttonsDefined = (showCancelButton ? GenericDialogButtons.Cancel : GenericDialogButtons.None);
            // taskButtons is one string, which c_TaskButtons_Default describes as separated by
            // '|'. No radio buttons are passed here.
            using (GenericDialogForm form = new GenericDialogForm(String.IsNullOrEmpty(title) ? OverallTitle : title, mainInstruction, content,
                buttonsDefined, mainIcon, expandedInfo, footer, footerIcon, 
                useVerificationFlag? DefaultVerificationText : null ,
                taskButtons, defaultTaskButtonIndex, null, 0,
                UseToolWindowStyle, FormWidth, PlaySystemSounds, m_imageFormImage))
            {
                if (OnGenericDialogFormShown != null)
                { form.Shown += OnGenericDialogFormShown; }
                if (OnGenericDialogFormClosed != null)
                { form.FormClosed += OnGenericDialogFormClosed; }
                if (owner == null)
                {
                    result = form.ShowDialog();
                }
                else
                {
                    result = form.ShowDialog(owner);
                }
                VerificationChecked = form.VerificationCheckBoxChecked;
                TaskButtonResult = form.TaskButtonIndex;
            }
            // A task button choice counts only when the form reports OK. Any other result returns
            // -1, while TaskButtonResult still holds the form's index.
            if (result == System.Windows.Forms.DialogResult.OK)
            { return TaskButtonResult; }
            else
            { return -1; }
        }
        /// <summary>
        /// Returns an integer index of the selected button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static int ShowTaskBox(IWin32Window owner, string mainInstruction, string content,
            GenericDialogIcons mainIcon, string expandedInfo, string footer, GenericDialogIcons footerIcon, bool useVerificationFlag,
            string taskButtons, int defaultTaskButtonIndex, bool showCancelButton)
        {
            return GenericDialog.ShowTaskBox(owner, null, mainInstruction, content, mainIcon, expandedInfo, footer, footerIcon, useVerificationFlag,
                taskButtons, defaultTaskButtonIndex, showCancelButton);
        }
        /// <summary>
        /// This call will assume an owner of null
        /// Returns an integer index of the selected button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static int ShowTaskBox(string mainInstruction, string content,
            GenericDialogIcons mainIcon, string expandedInfo, string footer, GenericDialogIcons footerIcon, bool useVerificationFlag, 
            string taskButtons, int defaultTaskButtonIndex, bool showCancelButton)
        {
            return GenericDialog.ShowTaskBox(null, mainInstruction, content, mainIcon, expandedInfo, footer, footerIcon, useVerificationFlag,
                taskButtons, defaultTaskButtonIndex, showCancelButton);
        }

        /// <summary>
        /// This is an earlier depth call to the 'ShowTaskBox' that assumes a default index for the task button(s) which in 99% instances is going to be 0
        /// Returns an integer index of the selected button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static int ShowTaskBox(IWin32Window owner, string mainInstruction, string content,
            GenericDialogIcons mainIcon, string expandedInfo, string footer, GenericDialogIcons footerIcon, bool useVerificationFlag,
            string taskButtons, bool showCancelButton)
        {
            // The default task button index is fixed at 0.
            return GenericDialog.ShowTaskBox(owner, mainInstruction, content, mainIcon, expandedInfo, footer, footerIcon, useVerificationFlag,
                taskButtons, 0, showCancelButton);
        }
        /// <summary>
        /// This is an earlier depth call of 'ShowTaskBox' that assumes a default index for the task button(s) which in 99% instances is going to be 0
        /// Returns an integer index of the selected button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static int ShowTaskBox(string mainInstruction, string content,
            GenericDialogIcons mainIcon, string expandedInfo, string footer, GenericDialogIcons footerIcon, bool useVerificationFlag, 
            string taskButtons, bool showCancelButton)
        {
            return GenericDialog.ShowTaskBox(null, mainInstruction, content, mainIcon, expandedInfo, footer, footerIcon, useVerificationFlag,
                taskButtons, showCancelButton);
        }

        /// <summary>
        /// Returns an integer index of the selected button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static int ShowTaskBox(IWin32Window owner, string mainInstruction, string content, string taskButtons, 
            int defaultTaskButtonIndex, bool showCancelButton)
        {
            // The Question icon is fixed, and the verification checkbox is never offered.
            return GenericDialog.ShowTaskBox(owner, null, mainInstruction, content, GenericDialogIcons.Question, null, null, GenericDialogIcons.None, false,
                taskButtons, defaultTaskButtonIndex, showCancelButton);
        }
        /// <summary>
        /// This call will assume an owner of null
        /// Returns an integer index of the selected button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static int ShowTaskBox(string mainInstruction, string content, string taskButtons,
            int defaultTaskButtonIndex, bool showCancelButton)
        {
            return GenericDialog.ShowTaskBox(null, null, mainInstruction, content, GenericDialogIcons.Question, null, null, GenericDialogIcons.None, false,
                taskButtons, defaultTaskButtonIndex, showCancelButton);
        }

        /// <summary>
        /// This call will assume a default task button index of 0
        /// Returns an integer index of the selected button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static int ShowTaskBox(IWin32Window owner, string mainInstruction, string content,
            string taskButtons, bool showCancelButton)
        {
            return GenericDialog.ShowTaskBox(owner, null, mainInstruction, content, GenericDialogIcons.Question, null, null, GenericDialogIcons.None, false,
                taskButtons, 0, showCancelButton);
        }
        /// <summary>
        /// This call will assume an owner of null and an assumed default task button index of 0
        /// Returns an integer index of the selected button selected.
        /// If -1, the dialog was closed but not selected.
        /// </summary>
        public static int ShowTaskBox(string mainInstruction, string content,
            string taskButtons, bool showCancelButton)
        {
            return GenericDialog.ShowTaskBox(null, null, mainInstruction, content, GenericDialogIcons.Question, null, null, GenericDialogIcons.None, false,
                taskButtons, 0, showCancelButton);
        }

        #endregion


        #region Standard Message Boxes (Error, info, warning)

        /// <summary>
        /// Shows the exception generic dialog and returns after it has been closed
        /// This will take the passed exception and do the 'ExceptionTraceHelper' to automatically
        /// fill in the 'main exception text' and the 'detailed exception information'
        /// </summary>
        internal static DialogResult ShowExceptionMessageError(IWin32Window owner = c_Owner_Default,
            string title = c_Title_Default, string mainInstruction = c_MainInstruction_Default, 
            string content = c_Content_Default, Exception exception = null)
        {
            // The helper is built from the exception exactly as passed, null included. Its main
            // message and its full text feed the content and the expanded section below.
            ExceptionTraceHelper helper = new ExceptionTraceHelper(exception);

            DialogResult result;
            // Content falls back to the exception's main message only when it is null or empty. A
            // caller's content replaces that message, but the full helper text still goes into the
            // expanded information. The OK button and Exception icon are fixed, and no
            // verification text is passed.
            using (GenericDialogForm form = new GenericDialogForm(String.IsNullOrEmpty(title) ? OverallTitle : title, 
                mainInstruction, String.IsNullOrEmpty(content) ? helper.GetMainExceptionMessage() : content,
                 GenericDialogButtons.OK, GenericDialogIcons.Exception, helper.ToString(), null, GenericDialogIcons.None,
                null, null, 0, null, 0, UseToolWindowStyle, FormWidth, PlaySystemSounds, m_imageFormImage))
            {
                if (OnGenericDialogFormShown != null)
                { form.Shown += OnGenericDialogFormShown; }
                if (OnGenericDialogFormClosed != null)
                { form.FormClosed += OnGenericDialogFormClosed; }
                if (owner == null)
                { result = form.ShowDialog(); }
                else
                { result = form.ShowDialog(owner); }
                // VerificationChecked is overwritten even though this dialog is given no
                // verification text.
                VerificationChecked = form.VerificationCheckBoxChecked;
            }
            // Only the plain DialogResult is returned. The verification state is available only
            // through the shared field.
            return result;
        }

        /// <summary>
        /// All parameters are optional here, as they are in the flag-returning ShowError below. A
        /// call must therefore pass enough arguments, such as an Exception or a bool, to single out
        /// one of them. The order here is mainInstruction, then content.
        /// </summary>
        public static DialogResult ShowError(IWin32Window owner = c_Owner_Default,
            string title = c_Title_Default, string mainInstruction = c_MainInstruction_Default, 
            string content = c_Content_Default, Exception exception = null)
        {
            return GenericDialog.ShowExceptionMessageError(owner, title, mainInstruction, content, exception);
        }

        /// <summary>
        /// Four arguments with an Exception last bind here, not to the flag-returning ShowError,
        /// whose last parameter is a bool.
        /// </summary>
        public static DialogResult ShowError(IWin32Window owner, string mainInstruction, 
            string content, Exception exception)
        {
            return GenericDialog.ShowExceptionMessageError(owner, null, mainInstruction, content, exception);
        }

        public static DialogResult ShowError(string mainInstruction, string content, Exception exception)
        {
            return GenericDialog.ShowExceptionMessageError(null, null, mainInstruction, content, exception);
        }
        
        /// <summary>
        /// A call of the form (owner, text, exception) binds here rather than to the overload that
        /// adds an optional bool, because this one needs no default filled in. The text then
        /// becomes the main instruction, and the content falls back to the exception's main
        /// message.
        /// </summary>
        public static DialogResult ShowError(IWin32Window owner, string mainInstruction, Exception exception)
        {
            return GenericDialog.ShowExceptionMessageError(owner, null, mainInstruction, null, exception);
        }

        /// <summary>
        /// Argument order decides the role of the text. (exception, text) makes it the main
        /// instruction, while (text, exception) below makes it the content.
        /// </summary>
        public static DialogResult ShowError(Exception exception, string mainInstruction)
        {
            return GenericDialog.ShowExceptionMessageError(null, null, mainInstruction, null, exception);
        }

        /// <summary>
        /// Reached only when the bool is passed explicitly (see the three-argument overload above).
        /// The text is always treated as content, and the main instruction is always null.
        /// </summary>
        public static DialogResult ShowError(IWin32Window owner, string content, Exception exception, bool noMainInstraction = true)
        {
            return GenericDialog.ShowExceptionMessageError(owner, null, null, content, exception);
        }

        public static DialogResult ShowError(string content, Exception exception)
        {
            return GenericDialog.ShowExceptionMessageError(null, null, null, content, exception);
        }

        public static DialogResult ShowError( IWin32Window owner, Exception exception)
        {
            return GenericDialog.ShowExceptionMessageError(owner, null, null, null, exception);
        }

        public static DialogResult ShowError( Exception exception)
        {
            return GenericDialog.ShowExceptionMessageError(null, null, null, null, exception);
        }

        /// <summary>
        /// Parameter order here is content before mainInstruction, the reverse of the exception
        /// ShowError above. The shorter overloads below rely on this order when they pass (content,
        /// mainInstruction), so keep them in step if either signature changes.
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowError( IWin32Window owner = c_Owner_Default,
            string title = c_Title_Default, string content = c_Content_Default, string mainInstruction = c_MainInstruction_Default,
            bool useVerificationFlag = c_useVerificationFlag)
        {
            DialogResult result;
            string details = null;
            // See if we have a supressed detail thing here
            if (String.IsNullOrEmpty(content) == false) //  check to see if the line is stupidly empty
            {
                // Content of the form "main|details" is split in two. The first piece is shown as
                // content and the second as expanded information. For example, "Save failed|File
                // is read-only" gives content "Save failed" and details "File is read-only".
                // Pieces after a second '|' are not shown, "|x" gives empty content with details
                // "x", and text without '|' leaves details null.
                string[] splitArray = content.Split(new char[] {'|'});
                if (splitArray.Length > 1)
                {
                    content = splitArray[0];
                    details = splitArray[1];
                }
            }

            // The Error icon and OK button are fixed. Details go into the expanded-information
            // slot, and no footer is shown.
            using (GenericDialogForm form = new GenericDialogForm(String.IsNullOrEmpty(title) ? OverallTitle : title, mainInstruction, content,
                GenericDialogButtons.OK, GenericDialogIcons.Error, details, null, GenericDialogIcons.None,
                useVerificationFlag ? DefaultVerificationText : null, 
                null, 0, null, 0, UseToolWindowStyle, FormWidth, PlaySystemSounds, m_imageFormImage))
            {
                if (OnGenericDialogFormShown != null)
                { form.Shown += OnGenericDialogFormShown; }
                if (OnGenericDialogFormClosed != null)
                { form.FormClosed += OnGenericDialogFormClosed; }
                if (owner == null)
                { result = form.ShowDialog(); }
                else
                { result = form.ShowDialog(owner); }
                VerificationChecked = form.VerificationCheckBoxChecked;
            }
            return new DoNotShowAgainFlagDialogResult(result, VerificationChecked);
        }
        /// <summary>
        /// The swapped order (content, then mainInstruction) matches the main method's parameter
        /// order, not this signature's.
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowError( IWin32Window owner, string mainInstruction, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowError(owner, null, content, mainInstruction, useVerificationFlag);
        }
        public static DoNotShowAgainFlagDialogResult ShowError(string mainInstruction, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowError(null, null, content, mainInstruction, useVerificationFlag);
        }
        /// <summary>
        /// The single text goes to content, so it can still carry a '|' split into details.
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowError(IWin32Window owner, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowError(owner, null, content, null, useVerificationFlag);
        }
        public static DoNotShowAgainFlagDialogResult ShowError(string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowError(null, null, content, null, useVerificationFlag);
        }

        /// <summary>
        /// Three-argument calls with an owner land here even though the optional-parameter
        /// overloads could also take them, because this one needs no defaults filled in. The
        /// verification checkbox is never offered.
        /// </summary>
        public static DialogResult ShowError(IWin32Window owner, string mainInstruction, string content)
        {
            return GenericDialog.ShowError(owner, mainInstruction, content, false).DlgResult;
        }
        /// <summary>
        /// A null first argument still binds to the owner overload above. The (string, string,
        /// Exception) overload cannot take a string as its third argument.
        /// </summary>
        public static DialogResult ShowError(string mainInstruction, string content)
        {
            return ShowError(null, mainInstruction, content);
        }
        public static DialogResult ShowError(IWin32Window owner, string content)
        {
            return ShowError(owner, null, content);
        }
        public static DialogResult ShowError(string content)
        {
            return ShowError(null, null, content);
        }



        /// <summary>
        /// As in the flag-returning ShowError, content comes before mainInstruction. Info dialogs
        /// get the Close standard button rather than OK.
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowInfo(
            IWin32Window owner = c_Owner_Default,
            string title = c_Title_Default,
            string content = c_Content_Default,
            string mainInstruction = c_MainInstruction_Default,
            bool useVerificationFlag = c_useVerificationFlag)
        {
            DialogResult result;
            string details = null;
            // See if we have a supressed detail thing here
            if (String.IsNullOrEmpty(content) == false) //  check to see if the line is stupidly empty
            {
                // Same '|' split as ShowError: the first piece is the content and the second the
                // expanded information.
                string[] splitArray = content.Split(new char[] { '|' });
                if (splitArray.Length > 1)
                {
                    content = splitArray[0];
                    details = splitArray[1];
                }
            }

            using (GenericDialogForm form = new GenericDialogForm(String.IsNullOrEmpty(title) ? OverallTitle : title, mainInstruction, content,
                GenericDialogButtons.Close, GenericDialogIcons.Information, details, null, GenericDialogIcons.None,
                useVerificationFlag ? DefaultVerificationText : null, 
                null, 0, null, 0, UseToolWindowStyle, FormWidth, PlaySystemSounds, m_imageFormImage))
            {
                if (OnGenericDialogFormShown != null)
                { form.Shown += OnGenericDialogFormShown; }
                if (OnGenericDialogFormClosed != null)
                { form.FormClosed += OnGenericDialogFormClosed; }
                if (owner == null)
                { result = form.ShowDialog(); }
                else
                { result = form.ShowDialog(owner); }
                VerificationChecked = form.VerificationCheckBoxChecked;
            }
            return new DoNotShowAgainFlagDialogResult(result, VerificationChecked);

        }
        /// <summary>
        /// The order swaps to (content, mainInstruction) to match the main ShowInfo.
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowInfo(IWin32Window owner, string mainInstruction, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowInfo(owner, null, content, mainInstruction, useVerificationFlag);
        }
        
        public static DoNotShowAgainFlagDialogResult ShowInfo( string mainInstruction, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowInfo(null, null, content, mainInstruction, useVerificationFlag);
        }
        public static DoNotShowAgainFlagDialogResult ShowInfo(IWin32Window owner, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowInfo(owner, null, content, null, useVerificationFlag);
        }
        public static DoNotShowAgainFlagDialogResult ShowInfo(string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowInfo(null, null, content, null, useVerificationFlag);
        }

        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowInfo(IWin32Window owner, string mainInstruction, string content)
        {
            // Binds to the (owner, mainInstruction, content, bool) overload with the flag off, and
            // keeps only the DialogResult.
            return GenericDialog.ShowInfo(owner, mainInstruction, content, false).DlgResult;
        }
        
        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowInfo(string mainInstruction, string content)
        {
            // A null owner still binds to the (owner, mainInstruction, content) overload above.
            // The (string, string, bool) overload cannot take a string as its third argument.
            return GenericDialog.ShowInfo(null, mainInstruction, content);
        }
        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowInfo(IWin32Window owner, string content)
        {
            return GenericDialog.ShowInfo(owner, null, content);
        }
        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowInfo(string content)
        {
            return GenericDialog.ShowInfo(null, null, content);
        }




        /// <summary>
        /// Content comes before mainInstruction here too. The Warning icon and OK button are fixed.
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowWarning(
            IWin32Window owner = c_Owner_Default,
            string title = c_Title_Default,
            string content = c_Content_Default,
            string mainInstruction = c_MainInstruction_Default,
            bool useVerificationFlag = c_useVerificationFlag)
        {
            DialogResult result;
            string details = null;
            // See if we have a supressed detail thing here
            if (String.IsNullOrEmpty(content) == false) //  check to see if the line is stupidly empty
            {
                // Same '|' split into content and expanded information as ShowError.
                string[] splitArray = content.Split(new char[] { '|' });
                if (splitArray.Length > 1)
                {
                    content = splitArray[0];
                    details = splitArray[1];
                }
            }

            using (GenericDialogForm form = new GenericDialogForm(String.IsNullOrEmpty(title) ? OverallTitle : title, mainInstruction, content,
                GenericDialogButtons.OK, GenericDialogIcons.Warning, details, null, GenericDialogIcons.None,
                useVerificationFlag ? DefaultVerificationText : null, 
                null, 0, null, 0, UseToolWindowStyle, FormWidth, PlaySystemSounds, m_imageFormImage))
            {
                if (OnGenericDialogFormShown != null)
                { form.Shown += OnGenericDialogFormShown; }
                if (OnGenericDialogFormClosed != null)
                { form.FormClosed += OnGenericDialogFormClosed; }
                if (owner == null)
                { result = form.ShowDialog(); }
                else
                { result = form.ShowDialog(owner); }
                VerificationChecked = form.VerificationCheckBoxChecked;
            }
            return new DoNotShowAgainFlagDialogResult(result, VerificationChecked);
        }
        public static DoNotShowAgainFlagDialogResult ShowWarning(IWin32Window owner, string mainInstruction, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowWarning(owner, null, content, mainInstruction, useVerificationFlag);
        }
        public static DoNotShowAgainFlagDialogResult ShowWarning( string mainInstruction, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowWarning(null, null, content, mainInstruction, useVerificationFlag);
        }
        public static DoNotShowAgainFlagDialogResult ShowWarning(IWin32Window owner, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowWarning(owner, null, content, null, useVerificationFlag);
        }
        public static DoNotShowAgainFlagDialogResult ShowWarning(string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowWarning(null, null, content, null, useVerificationFlag);
        }

        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowWarning(IWin32Window owner, string mainInstruction, string content)
        {
            return GenericDialog.ShowWarning(owner, mainInstruction, content, false).DlgResult;
        }
        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowWarning(string mainInstruction, string content)
        {
            return GenericDialog.ShowWarning(null, mainInstruction, content);
        }
        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowWarning(IWin32Window owner, string content)
        {
            return GenericDialog.ShowWarning(owner, null, content);
        }
        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowWarning(string content)
        {
            return GenericDialog.ShowWarning(null, null, content);
        }

        #endregion

        #region YesNo, YesNoCancel, and OkCancel standard messagebox type ones

        /// <summary>
        /// Content comes before mainInstruction here too. The Question icon with OK and Cancel is
        /// fixed, so callers compare DlgResult with DialogResult.OK.
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowOkCancelInfo(
            IWin32Window owner = c_Owner_Default,
            string title = c_Title_Default,
            string content = c_Content_Default,
            string mainInstruction = c_MainInstruction_Default,
            bool useVerificationFlag = c_useVerificationFlag)
        {
            DialogResult result;
            string details = null;
            // See if we have a supressed detail thing here
            if (String.IsNullOrEmpty(content) == false) //  check to see if the line is stupidly empty
            {
                // Same '|' split into content and expanded information as ShowError.
                string[] splitArray = content.Split(new char[] { '|' });
                if (splitArray.Length > 1)
                {
                    content = splitArray[0];
                    details = splitArray[1];
                }
            }

            using (GenericDialogForm form = new GenericDialogForm(String.IsNullOrEmpty(title) ? OverallTitle : title, mainInstruction, content,
                GenericDialogButtons.OKCancel, GenericDialogIcons.Question, details, null, GenericDialogIcons.None,
                useVerificationFlag ? DefaultVerificationText : null, 
                null, 0, null, 0, UseToolWindowStyle, FormWidth, PlaySystemSounds, m_imageFormImage))
            {
                if (OnGenericDialogFormShown != null)
                { form.Shown += OnGenericDialogFormShown; }
                if (OnGenericDialogFormClosed != null)
                { form.FormClosed += OnGenericDialogFormClosed; }
                if (owner == null)
                { result = form.ShowDialog(); }
                else
                { result = form.ShowDialog(owner); }
                VerificationChecked = form.VerificationCheckBoxChecked;
            }
            return new DoNotShowAgainFlagDialogResult(result, VerificationChecked);

        }
        public static DoNotShowAgainFlagDialogResult ShowOkCancelInfo(IWin32Window owner, string mainInstruction, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowOkCancelInfo(owner, null, content, mainInstruction, useVerificationFlag);
        }

        public static DoNotShowAgainFlagDialogResult ShowOkCancelInfo(string mainInstruction, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowOkCancelInfo(null, null, content, mainInstruction, useVerificationFlag);
        }
        public static DoNotShowAgainFlagDialogResult ShowOkCancelInfo(IWin32Window owner, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowOkCancelInfo(owner, null, content, null, useVerificationFlag);
        }
        public static DoNotShowAgainFlagDialogResult ShowOkCancelInfo(string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowOkCancelInfo(null, null, content, null, useVerificationFlag);
        }

        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowOkCancelInfo(IWin32Window owner, string mainInstruction, string content)
        {
            return GenericDialog.ShowOkCancelInfo(owner, mainInstruction, content, false).DlgResult;
        }

        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowOkCancelInfo(string mainInstruction, string content)
        {
            return GenericDialog.ShowOkCancelInfo(null, mainInstruction, content);
        }

        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowOkCancelInfo(IWin32Window owner, string content)
        {
            return GenericDialog.ShowOkCancelInfo(owner, null, content);
        }

        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowOkCancelInfo(string content)
        {
            return GenericDialog.ShowOkCancelInfo(null, null, content);
        }

        /// <summary>
        /// Content comes before mainInstruction here too. The Question icon with Yes, No and Cancel
        /// is fixed.
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowYNCQuestion(
            IWin32Window owner = c_Owner_Default,
            string title = c_Title_Default,
            string content = c_Content_Default,
            string mainInstruction = c_MainInstruction_Default,
            bool useVerificationFlag = c_useVerificationFlag)
        {
            DialogResult result;
            string details = null;
            // See if we have a supressed detail thing here
            if (String.IsNullOrEmpty(content) == false) //  check to see if the line is stupidly empty
            {
                string[] splitArray = content.Split(new char[] { '|' });
                if (splitArray.Length > 1)
                {
                    content = splitArray[0];
                    details = splitArray[1];
                }
            }

            using (GenericDialogForm form = new GenericDialogForm(String.IsNullOrEmpty(title) ? OverallTitle : title, mainInstruction, content,
                GenericDialogButtons.YesNoCancel, GenericDialogIcons.Question, details, null, GenericDialogIcons.None,
                useVerificationFlag ? DefaultVerificationText : null, 
                null, 0, null, 0, UseToolWindowStyle, FormWidth, PlaySystemSounds, m_imageFormImage))
            {
                if (OnGenericDialogFormShown != null)
                { form.Shown += OnGenericDialogFormShown; }
                if (OnGenericDialogFormClosed != null)
                { form.FormClosed += OnGenericDialogFormClosed; }
                if (owner == null)
                { result = form.ShowDialog(); }
                else
                { result = form.ShowDialog(owner); }
                VerificationChecked = form.VerificationCheckBoxChecked;
            }
            return new DoNotShowAgainFlagDialogResult(result, VerificationChecked);

        }
        public static DoNotShowAgainFlagDialogResult ShowYNCQuestion(IWin32Window owner, string mainInstruction, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowYNCQuestion(owner, null, content, mainInstruction, useVerificationFlag);
        }

        public static DoNotShowAgainFlagDialogResult ShowYNCQuestion(string mainInstruction, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowYNCQuestion(null, null, content, mainInstruction, useVerificationFlag);
        }
        public static DoNotShowAgainFlagDialogResult ShowYNCQuestion(IWin32Window owner, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowYNCQuestion(owner, null, content, null, useVerificationFlag);
        }
        public static DoNotShowAgainFlagDialogResult ShowYNCQuestion(string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowYNCQuestion(null, null, content, null, useVerificationFlag);
        }

        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowYNCQuestion(IWin32Window owner, string mainInstruction, string content)
        {
            return GenericDialog.ShowYNCQuestion(owner, mainInstruction, content, false).DlgResult;
        }
        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowYNCQuestion(string mainInstruction, string content)
        {
            return GenericDialog.ShowYNCQuestion(null, mainInstruction, content);
        }

        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowYNCQuestion(IWin32Window owner, string content)
        {
            return GenericDialog.ShowYNCQuestion(owner, null, content);
        }
        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowYNCQuestion(string content)
        {
            return GenericDialog.ShowYNCQuestion(null, null, content);
        }

        /// <summary>
        /// Returns the dialog results plus whether or not the 'Do not show me again' flag was set
        /// True = the flag was set
        /// False = The flag was not set.
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowYNQuestion(
            IWin32Window owner = c_Owner_Default,
            string title = c_Title_Default,
            string content = c_Content_Default,
            string mainInstruction = c_MainInstruction_Default,
            bool useVerificationFlag = c_useVerificationFlag)
        {
            DialogResult result;
            string details = null;
            // See if we have a supressed detail thing here
            if (String.IsNullOrEmpty(content) == false) //  check to see if the line is stupidly empty
            {
                string[] splitArray = content.Split(new char[] { '|' });
                if (splitArray.Length > 1)
                {
                    content = splitArray[0];
                    details = splitArray[1];
                }
            }

            // The Question icon with Yes and No is fixed. Details from the '|' split go into the
            // expanded information.
            using (GenericDialogForm form = new GenericDialogForm(String.IsNullOrEmpty(title) ? OverallTitle : title, mainInstruction, content,
                GenericDialogButtons.YesNo, GenericDialogIcons.Question, details, null, GenericDialogIcons.None,
                useVerificationFlag ? DefaultVerificationText : null, 
                null, 0, null, 0, UseToolWindowStyle, FormWidth, PlaySystemSounds, m_imageFormImage))
            {
                if (OnGenericDialogFormShown != null)
                { form.Shown += OnGenericDialogFormShown; }
                if (OnGenericDialogFormClosed != null)
                { form.FormClosed += OnGenericDialogFormClosed; }
                if (owner == null)
                { result = form.ShowDialog(); }
                else
                { result = form.ShowDialog(owner); }
                VerificationChecked = form.VerificationCheckBoxChecked;
            }
            return new DoNotShowAgainFlagDialogResult(result, VerificationChecked);

        }
        /// <summary>
        /// Returns the dialog results plus whether or not the 'Do not show me again' flag was set
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowYNQuestion(IWin32Window owner, string mainInstruction, string content, bool useVerificationFlag)
        {
            // The order swaps to (content, mainInstruction) to match the main ShowYNQuestion.
            return GenericDialog.ShowYNQuestion(owner, null, content, mainInstruction, useVerificationFlag);
        }
        /// <summary>
        /// Returns the dialog results plus whether or not the 'Do not show me again' flag was set
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowYNQuestion(string mainInstruction, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowYNQuestion(null, null, content, mainInstruction, useVerificationFlag);
        }
        /// <summary>
        /// Returns the dialog results plus whether or not the 'Do not show me again' flag was set
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowYNQuestion(IWin32Window owner, string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowYNQuestion(owner, null, content, null, useVerificationFlag);
        }
        /// <summary>
        /// Returns the dialog results plus whether or not the 'Do not show me again' flag was set
        /// </summary>
        public static DoNotShowAgainFlagDialogResult ShowYNQuestion(string content, bool useVerificationFlag)
        {
            return GenericDialog.ShowYNQuestion(null, null, content, null, useVerificationFlag);
        }

        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowYNQuestion(IWin32Window owner, string mainInstruction, string content)
        {
            return GenericDialog.ShowYNQuestion(owner, mainInstruction, content, false).DlgResult;
        }
        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowYNQuestion(string mainInstruction, string content)
        {
            return GenericDialog.ShowYNQuestion(null, mainInstruction, content);
        }

        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowYNQuestion(IWin32Window owner, string content)
        {
            return GenericDialog.ShowYNQuestion(owner, null, content);
        }
        /// <summary>
        /// This one is for compatability with regular messageBox lingering calls. I know there is at least 
        /// one in the PME routines somewhere that sends this and is expecting a normal DialogResult to be returned
        /// just like a standard messagebox.
        /// </summary>
        public static DialogResult ShowYNQuestion(string content)
        {
            return GenericDialog.ShowYNQuestion(null, null, content);
        }
        #endregion

    }

}
