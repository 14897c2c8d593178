using System;
using System.Windows.Forms;

namespace SOLNENIA
{
    /// <summary>
    /// Tells that the window gives no width to adjust the heating's length to; its check box stops
    /// the message for the rest of the session (Data.CheckBox_hideDialog).
    /// </summary>
    public class WindowHasNoWidth : Form
    {
        private readonly CheckBox checkBox_hideDialog;

        public WindowHasNoWidth()
        {
            Text = Resources.VelvaTro.WindowConfigTitle;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ClientSize = new System.Drawing.Size(360, 120);
            var label = new Label { Text = Resources.VelvaTro.WindowHasNoWidthInfo, Left = 12, Top = 12, Width = 336, Height = 40 };
            checkBox_hideDialog = new CheckBox { Text = Resources.VelvaTro.DontShowDialog, Left = 12, Top = 58, Width = 240 };
            var button_OK = new Button { Text = "OK", DialogResult = DialogResult.OK, Left = 273, Top = 85, Width = 75 };
            Controls.AddRange(new Control[] { label, checkBox_hideDialog, button_OK });
            AcceptButton = button_OK;
            FormClosed += (s, e) => Data.CheckBox_hideDialog = checkBox_hideDialog.Checked;
        }
    }
}
