/*
 * Builds a task-dialog-style form in code from plain arguments. A top-down FlowLayoutPanel
 * receives, in this order, an optional icon with a bold main instruction, content text, radio
 * buttons, task buttons, a details toggle, a verification box, a footer and a row of standard
 * buttons; each part appears only when its argument is non-empty. After ShowDialog, callers read
 * the outcome through RadioButtonIndex, TaskButtonIndex and VerificationCheckBoxChecked, alongside
 * the form's DialogResult. Buttons are named after their DialogResult so MessageForm can find them
 * later. AddButton keeps an existing AcceptButton, which lets a default task button stay the Enter
 * target.
 */
using System;
using System.Drawing;
using System.Media;
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Task-dialog-like form behind GenericDialog: icon, main instruction, content, radio buttons,
    /// task buttons ('|'-separated), expandable details, verification box, footer and standard
    /// buttons. A task button closes the form with OK.
    /// </summary>
    public class GenericDialogForm : Form
    {
        private readonly FlowLayoutPanel m_body;
        private readonly CheckBox m_verificationCheckBox;
        /// <summary>
        /// Maximum width for text labels and task buttons, derived from the requested form width.
        /// </summary>
        private readonly int m_textWidth;

        public GenericDialogForm(string title, string mainInstruction, string content, GenericDialogButtons buttons,
            GenericDialogIcons mainIcon, string expandedInfo, string footer = null, GenericDialogIcons footerIcon = GenericDialogIcons.None,
            string verificationText = null, string taskButtons = null, int defTaskIdx = 0, string radioButtons = null, int defRadioIdx = 0,
            bool useToolWindowOnXP = GenericDialog.c_UseToolWindowOnXP_Default, int formWidth = GenericDialog.c_FormWidth_Default,
            bool playSystemSounds = false, Image formImage = null)
        {
            Text = title;
            FormBorderStyle = useToolWindowOnXP ? FormBorderStyle.FixedToolWindow : FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            // The form sizes itself around the body panel, so its final width comes from the
            // widest child rather than from formWidth directly.
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            // With a formWidth of 500, content labels wrap at 420. The main instruction beside its
            // icon wraps at 380, and the footer beside its small icon wraps at 396.
            m_textWidth = formWidth - 80;
            // -1 stays the answer when the dialog has no task or radio buttons.
            TaskButtonIndex = -1;
            RadioButtonIndex = -1;

            m_body = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, WrapContents = false, AutoSize = true, Padding = new Padding(10) };
            Controls.Add(m_body);

            // A caller-supplied image replaces the system icon for mainIcon.
            Image icon = formImage ?? GetSysIcon(mainIcon);
            if (icon != null || !String.IsNullOrEmpty(mainInstruction))
            {
                FlowLayoutPanel header = new FlowLayoutPanel { AutoSize = true, WrapContents = false };
                if (icon != null)
                    header.Controls.Add(new PictureBox { Image = icon, Size = new Size(32, 32), SizeMode = PictureBoxSizeMode.Zoom });
                if (!String.IsNullOrEmpty(mainInstruction))
                    header.Controls.Add(NewLabel(mainInstruction, m_textWidth - 40, new Font(Font.FontFamily, 12f, FontStyle.Bold)));
                m_body.Controls.Add(header);
            }
            if (!String.IsNullOrEmpty(content))
                m_body.Controls.Add(NewLabel(content, m_textWidth, Font));

            if (!String.IsNullOrEmpty(radioButtons))
            {
                string[] texts = radioButtons.Split('|');
                // Set before the loop so the reported index matches the initially checked button
                // even if the user never changes it.
                RadioButtonIndex = defRadioIdx;
                for (int i = 0; i < texts.Length; i++)
                {
                    // A per-iteration copy is needed because the for variable is shared by all
                    // iterations. A lambda capturing i would read texts.Length once the loop ends.
                    int index = i;
                    RadioButton radio = new RadioButton { Text = texts[i], AutoSize = true, Checked = i == defRadioIdx };
                    // CheckedChanged fires both for the button being cleared and for the one being
                    // checked, and only the checked one updates the index. All radios share
                    // m_body, so Windows Forms keeps just one of them checked.
                    radio.CheckedChanged += (s, e) => { if (radio.Checked) RadioButtonIndex = index; };
                    m_body.Controls.Add(radio);
                }
            }

            if (!String.IsNullOrEmpty(taskButtons))
            {
                string[] texts = taskButtons.Split('|');
                // Holds defTaskIdx until a task button is clicked, so closing the form by other
                // means still reports the default index.
                TaskButtonIndex = defTaskIdx;
                for (int i = 0; i < texts.Length; i++)
                {
                    int index = i;
                    Button task = new Button { Text = texts[i], Name = "TaskBtn" + i, AutoSize = true, MinimumSize = new Size(m_textWidth, 30), TextAlign = ContentAlignment.MiddleLeft };
                    // Setting DialogResult on a modal form closes it, so every task button ends
                    // the dialog with OK and its own index.
                    task.Click += (s, e) => { TaskButtonIndex = index; DialogResult = DialogResult.OK; };
                    m_body.Controls.Add(task);
                    // When defTaskIdx matches no task button, AcceptButton stays unset here and
                    // the first standard button becomes the default instead.
                    if (i == defTaskIdx)
                        AcceptButton = task;
                }
            }

            if (!String.IsNullOrEmpty(expandedInfo))
            {
                Button detailsBtn = new Button { Text = Resources.PlantToolsCommon.ShowDetails, Name = "DetailsBtn", AutoSize = true };
                TextBox detailsTextBox = new TextBox { Text = expandedInfo, Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical, Size = new Size(m_textWidth, 150), Visible = false };
                // Toggles the details box and the button caption together; the auto-sized form
                // grows or shrinks with the box's visibility.
                detailsBtn.Click += (s, e) =>
                {
                    detailsTextBox.Visible = !detailsTextBox.Visible;
                    detailsBtn.Text = detailsTextBox.Visible ? Resources.PlantToolsCommon.HideDetails : Resources.PlantToolsCommon.ShowDetails;
                };
                m_body.Controls.Add(detailsBtn);
                m_body.Controls.Add(detailsTextBox);
            }

            if (!String.IsNullOrEmpty(verificationText))
            {
                // Left null when there is no verification text, and VerificationCheckBoxChecked
                // then reports false.
                m_verificationCheckBox = new CheckBox { Text = verificationText, AutoSize = true };
                m_body.Controls.Add(m_verificationCheckBox);
            }

            if (!String.IsNullOrEmpty(footer))
            {
                FlowLayoutPanel footerPanel = new FlowLayoutPanel { AutoSize = true, WrapContents = false };
                Image footerImage = GetSysIcon(footerIcon);
                if (footerImage != null)
                    footerPanel.Controls.Add(new PictureBox { Image = footerImage, Size = new Size(16, 16), SizeMode = PictureBoxSizeMode.Zoom });
                footerPanel.Controls.Add(NewLabel(footer, m_textWidth - 24, Font));
                m_body.Controls.Add(footerPanel);
            }

            // Added last, so the standard buttons sit below all other parts.
            FlowLayoutPanel buttonPanel = new FlowLayoutPanel { AutoSize = true, WrapContents = false };
            m_body.Controls.Add(buttonPanel);
            switch (buttons)
            {
                case GenericDialogButtons.YesNo:
                    AddButton(buttonPanel, Resources.PlantToolsCommon.YesBtn, DialogResult.Yes);
                    AddButton(buttonPanel, Resources.PlantToolsCommon.NoBtn, DialogResult.No);
                    break;
                case GenericDialogButtons.YesNoCancel:
                    AddButton(buttonPanel, Resources.PlantToolsCommon.YesBtn, DialogResult.Yes);
                    AddButton(buttonPanel, Resources.PlantToolsCommon.NoBtn, DialogResult.No);
                    AddButton(buttonPanel, Resources.PlantToolsCommon.CancelBtn, DialogResult.Cancel);
                    break;
                case GenericDialogButtons.OKCancel:
                    AddButton(buttonPanel, Resources.PlantToolsCommon.OKBtn, DialogResult.OK);
                    AddButton(buttonPanel, Resources.PlantToolsCommon.CancelBtn, DialogResult.Cancel);
                    break;
                case GenericDialogButtons.OK:
                    AddButton(buttonPanel, Resources.PlantToolsCommon.OKBtn, DialogResult.OK);
                    break;
                // The Close button reports Cancel, so AddButton also makes it answer the Escape
                // key.
                case GenericDialogButtons.Close:
                    AddButton(buttonPanel, Resources.PlantToolsCommon.CloseBtn, DialogResult.Cancel);
                    break;
                case GenericDialogButtons.Cancel:
                    AddButton(buttonPanel, Resources.PlantToolsCommon.CancelBtn, DialogResult.Cancel);
                    break;
            }

            // The sound plays when the form is first shown, not at construction. It follows
            // mainIcon even when formImage overrides the picture.
            if (playSystemSounds)
                Shown += (s, e) => PlaySound(mainIcon);
        }

        /// <summary>Index of the checked radio button, or -1 when the dialog has none.</summary>
        public int RadioButtonIndex { get; private set; }

        /// <summary>Index of the clicked (or else the default) task button, or -1 when the dialog has none.</summary>
        public int TaskButtonIndex { get; private set; }

        public bool VerificationCheckBoxChecked
        {
            get { return m_verificationCheckBox != null && m_verificationCheckBox.Checked; }
        }

        /// <summary>
        /// The library's system icon image for the given kind; an exception shows the error icon
        /// and None gives null.
        /// </summary>
        public static Image GetSysIcon(GenericDialogIcons icon)
        {
            switch (icon)
            {
                case GenericDialogIcons.Information: return Resources.PlantToolsCommon.SysIcon_Information_256x256;
                case GenericDialogIcons.Question: return Resources.PlantToolsCommon.SysIcon_Question_256x256;
                case GenericDialogIcons.Warning: return Resources.PlantToolsCommon.SysIcon_Warning_256x256;
                case GenericDialogIcons.Error:
                case GenericDialogIcons.Exception: return Resources.PlantToolsCommon.SysIcon_Error_256x256;
                default: return null;
            }
        }

        private static Label NewLabel(string text, int width, Font font)
        {
            return new Label { Text = text, AutoSize = true, MaximumSize = new Size(width, 0), Font = font };
        }

        /// <summary>
        /// The first button is the default; a Cancel button also answers the Escape key.
        /// </summary>
        private void AddButton(FlowLayoutPanel panel, string text, DialogResult result)
        {
            // The name becomes, for example, "NoBtn" from the enum name of the DialogResult;
            // MessageForm.SetNoButtonAsDefault searches for that name.
            Button button = new Button { Text = text, Name = result + "Btn", DialogResult = result, AutoSize = true };
            panel.Controls.Add(button);
            // Keeps a default already chosen, such as a task button; only when none exists does
            // the first standard button become the default.
            if (AcceptButton == null)
                AcceptButton = button;
            if (result == DialogResult.Cancel)
                CancelButton = button;
        }

        private static void PlaySound(GenericDialogIcons icon)
        {
            // Silent for None and any other kind, since no case matches them.
            switch (icon)
            {
                case GenericDialogIcons.Information: SystemSounds.Asterisk.Play(); break;
                case GenericDialogIcons.Question: SystemSounds.Question.Play(); break;
                case GenericDialogIcons.Warning: SystemSounds.Exclamation.Play(); break;
                case GenericDialogIcons.Error:
                case GenericDialogIcons.Exception: SystemSounds.Hand.Play(); break;
            }
        }
    }
}
